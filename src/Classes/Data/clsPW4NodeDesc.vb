Namespace Classes.Data

    ''' <summary>
    ''' Plain holder for one node read from an XML element: its id, caption, parent and the ids of
    ''' its children, all as strings.
    ''' </summary>
    Friend Class clsPW4NodeDesc

        Public ReadOnly NodeXmlElement As System.Xml.XmlElement
        Public ReadOnly NodeId As String
        Public ParentNodeId As String = ""
        Public ReadOnly ParentChannelNodeId As String
        Public ReadOnly ChildrenChannelList As List(Of String)
        Public ReadOnly ChildrenList As List(Of String)
        Public ReadOnly NodeCaption As String
        Public ChannelName As String = ""

        Public Sub New(element As System.Xml.XmlElement, id As String, parentid As String, nodecaption As String)
            NodeXmlElement = element
            NodeId = id
            ParentChannelNodeId = parentid
            ' ParentNodeId starts equal to the fixed ParentChannelNodeId but stays writable, so it
            ' can later differ.
            ParentNodeId = parentid
            ' Both child lists start empty; nothing in this class fills them.
            ChildrenList = New List(Of String)
            ChildrenChannelList = New List(Of String)
            NodeCaption = nodecaption
        End Sub

    End Class

End Namespace
