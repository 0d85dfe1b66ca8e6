Imports System.ComponentModel

Namespace Classes.Data

    ''' <summary>
    ''' Holds one named value plus a lazily loaded dictionary of named child items, forming a tree.
    ''' When a database is attached, the children are fetched from it on first access; otherwise
    ''' they live only in memory. GetData and SetData turn the value into a text plus type tag and
    ''' back, and both leave the item marked unchanged.
    ''' </summary>
    Friend Class clsPersistentDataItem
        Inherits PWUtil5.clsBase
        Implements PWID.Interfaces.IPACTwarePersistentDataItem

        ''' <summary>
        ''' Stays Nothing until InitializeSubItems runs. Nothing means not yet loaded, whereas an
        ''' empty dictionary means loaded with no children.
        ''' </summary>
        Private m_Items As Dictionary(Of String, clsPersistentDataItem) = Nothing
        Private m_Name As String = ""
        Private m_ParentId As String = ""
        Private m_PWDOId As String = ""
        Private m_Value As Object = Nothing
        Private m_Changed As Boolean = False
        Private m_ObjectType As PWID.Enumerations.PACTwareEnumObjectTyp
        ''' <summary>
        ''' When set, InitializeSubItems asks this database for the children; when Nothing, the item
        ''' has no backing store and its children start empty.
        ''' </summary>
        Private m_PWDatabase As clsPWDatabase = Nothing
        Private m_SortPos As Integer

        ''' <summary>
        ''' Deep copy used by Clone. Names, ids and sort position are copied, and the value object
        ''' reference is shared rather than duplicated. The copy has no database and its changed
        ''' flag starts False.
        ''' </summary>
        Private Sub New(srcitem As clsPersistentDataItem)

            ' ************************************************
            ' settings of new dataitem
            ' ************************************************
            m_Name = srcitem.Name
            m_Value = srcitem.Value
            m_ParentId = srcitem.ParentId
            m_ObjectType = srcitem.ObjectType
            m_PWDOId = srcitem.PWDOId
            ' With no database the copy never reloads, so the children copied below are all it
            ' will ever have.
            m_PWDatabase = Nothing
            m_SortPos = srcitem.SortPos

            ' ************************************************
            ' initialize well - deeper recursive loop
            ' ************************************************
            srcitem.InitializeSubItems()
            ' The source must load its children first, otherwise an unloaded branch would be
            ' copied as empty; each child is copied by recursion, so the whole subtree is read
            ' from the source's database.
            m_Items = New Dictionary(Of String, clsPersistentDataItem)

            For Each woitem As clsPersistentDataItem In srcitem.Items
                m_Items.Add(woitem.Name, New clsPersistentDataItem(woitem))
            Next

        End Sub

        ''' <summary>
        ''' Builds an item with no children loaded yet. With a database, the first access to its
        ''' children loads them by lname; without one they start empty.
        ''' </summary>
        Friend Sub New(lname As String, lvalue As Object, lparentid As String,
                        lobjecttype As PWID.Enumerations.PACTwareEnumObjectTyp,
                        sortpos As Integer,
                        pwdoid As String,
                        pwdatabase As clsPWDatabase)
            MyBase.New()
            m_Name = lname
            m_Value = lvalue
            m_ParentId = lparentid
            m_ObjectType = lobjecttype
            m_PWDOId = pwdoid
            m_SortPos = sortpos
            m_PWDatabase = pwdatabase
        End Sub


        ''' <summary>
        ''' Disposes the whole subtree depth first while holding the dictionary's lock, then drops
        ''' value, children and database so the item cannot reload. Base Dispose receives the same
        ''' flag and its result is returned.
        ''' </summary>
        Protected Overrides Function Dispose(disposing As Boolean) As Boolean
            If disposing Then
                If m_Items IsNot Nothing Then
                    SyncLock m_Items
                        For Each wodataitem As clsPersistentDataItem In m_Items.Values
                            wodataitem.Dispose()
                        Next

                        m_Items.Clear()
                    End SyncLock
                End If
            End If

            ' *******************************************************************************
            ' set actual state
            ' *******************************************************************************
            m_Value = Nothing
            ' Cleared even when disposing is False, so a later child access builds an empty
            ' dictionary, since the database link is gone too.
            m_Items = Nothing
            m_PWDatabase = Nothing

            ' *******************************************************************************
            ' call baseobjects dispose function
            ' *******************************************************************************
            Return MyBase.Dispose(disposing)

        End Function

        ''' <summary>
        ''' Lazy loader behind every child accessor. It loads at most once, since later calls see
        ''' m_Items already set; ResetData sets it back to Nothing to force a fresh load. The lock
        ''' on Me matches the one in ResetData, so a load and a reset do not interleave.
        ''' </summary>
        Private Sub InitializeSubItems()
            SyncLock Me
                If m_Items Is Nothing Then
                    If m_PWDatabase Is Nothing Then
                        m_Items = New Dictionary(Of String, clsPersistentDataItem)
                    Else
                        ' Children are looked up by this item's Name, not by its PWDOId.
                        m_Items = m_PWDatabase.LoadSubNodes(m_Name)
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Accepts Nothing and the eight types listed below. The match is on the exact runtime
        ''' type, so a type derived from one of them is refused. These are the same types GetData
        ''' and SetData can convert.
        ''' </summary>
        Private Shared Function DatatypeSupported(value As Object) As Boolean

            ' Static local of a Shared function: one list shared by every item, built on the first
            ' check of a non-null value.
            Static SupportedTypes As List(Of Type) = Nothing
            Dim ergibt As Boolean = False

            ' *********************************************************************
            ' allow null as value
            ' *********************************************************************
            If value Is Nothing Then
                ergibt = True
            Else


                ' *********************************************************************
                ' lazy loading
                ' *********************************************************************
                If SupportedTypes Is Nothing Then
                    SupportedTypes = New List(Of Type)
                    SupportedTypes.Add(GetType(String))
                    SupportedTypes.Add(GetType(DateTime))
                    SupportedTypes.Add(GetType(Byte()))
                    SupportedTypes.Add(GetType(Int32))
                    SupportedTypes.Add(GetType(Int64))
                    SupportedTypes.Add(GetType(Boolean))
                    SupportedTypes.Add(GetType(Drawing.Icon))
                    SupportedTypes.Add(GetType(Drawing.Bitmap))
                End If

                ' *********************************************************************
                ' find datatype in supported types
                ' *********************************************************************
                For Each t As Type In SupportedTypes
                    ' Is on Type objects compares identity; for example, a boxed Int16 fails every
                    ' entry and yields False.
                    If value.GetType Is t Then
                        ergibt = True
                        Exit For
                    End If
                Next

            End If

            Return ergibt

        End Function

        ''' <summary>
        ''' Switching databases first discards the value and any loaded children, so the next child
        ''' access reloads from the new database instead of keeping old data.
        ''' </summary>
        Friend Sub SetPWDatabase(pwdatabase As clsPWDatabase)
            ResetData()
            Me.m_PWDatabase = pwdatabase
        End Sub

        ''' <summary>
        ''' Converts the value to text for storage and returns the matching type tag; for Nothing,
        ''' both text and tag come back Nothing. Numbers use ToString, DateTime and Boolean use the
        ''' invariant converter, and byte arrays use Base64. Icon and Bitmap become a
        ''' binary-formatted stream in Base64. Example: a Byte() {1, 2, 3} gives text AQID with tag
        ''' cByteArray.
        ''' </summary>
        Friend Function GetData(ByRef text As String) As Nullable(Of PWUtil5.Resources.enumPWDatatype)
            Dim datatype As Nullable(Of PWUtil5.Resources.enumPWDatatype)
            datatype = Nothing

            text = Nothing

            ' ******************************************************************
            ' serialize datatype
            ' ******************************************************************
            If m_Value IsNot Nothing Then
                Dim mdatatype As Type = m_Value.GetType

                If mdatatype Is GetType(String) Then
                    text = m_Value.ToString
                    datatype = PWUtil5.Resources.enumPWDatatype.cString

                ElseIf mdatatype Is GetType(DateTime) Then
                    ' The invariant form keeps the text readable by SetData whatever the current
                    ' culture is.
                    text = TypeDescriptor.GetConverter(mdatatype).ConvertToInvariantString(Value)
                    datatype = PWUtil5.Resources.enumPWDatatype.cDateTime

                ElseIf mdatatype Is GetType(Byte()) Then
                    text = Convert.ToBase64String(DirectCast(m_Value, Byte()))
                    datatype = PWUtil5.Resources.enumPWDatatype.cByteArray

                ElseIf mdatatype Is GetType(Int32) Then
                    text = m_Value.ToString
                    datatype = PWUtil5.Resources.enumPWDatatype.cInteger

                ElseIf mdatatype Is GetType(Int64) Then
                    text = m_Value.ToString
                    datatype = PWUtil5.Resources.enumPWDatatype.cBigInteger

                ElseIf mdatatype Is GetType(Boolean) Then
                    text = TypeDescriptor.GetConverter(mdatatype).ConvertToInvariantString(Value)
                    datatype = PWUtil5.Resources.enumPWDatatype.cBoolean

                ElseIf mdatatype Is GetType(Drawing.Icon) Then
                    Dim BinFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    Dim myStream As System.IO.MemoryStream = New System.IO.MemoryStream()

                    BinFormatter.Serialize(myStream, m_Value)
                    text = Convert.ToBase64String(myStream.ToArray)
                    datatype = PWUtil5.Resources.enumPWDatatype.cIcon

                ElseIf mdatatype Is GetType(Drawing.Bitmap) Then
                    Dim BinFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    Dim myStream As System.IO.MemoryStream = New System.IO.MemoryStream()

                    BinFormatter.Serialize(myStream, m_Value)
                    text = Convert.ToBase64String(myStream.ToArray)
                    datatype = PWUtil5.Resources.enumPWDatatype.cBitmap

                Else

                    ' Reachable when a value that bypassed the Value setter's type check, such as
                    ' one given to the constructor or AddItem, has another type.
                    Throw New PWID.Exceptions.PACTwareException("Serialize: Unsupported datatype " & mdatatype.ToString)

                End If

            End If

            ' *************************************************************************
            ' change status
            ' *************************************************************************
            m_Changed = False

            ' The changed flag was cleared above because the returned text now holds the current
            ' value, so the item counts as saved.
            Return datatype
        End Function

        ''' <summary>
        ''' Reverse of GetData: rebuilds the value from text and tag, bypassing the Value setter, so
        ''' no type check runs and no ChangedEvent fires. The item ends unchanged since it now
        ''' matches what was stored, and a missing tag gives Nothing. Example: text 42 with cInteger
        ''' gives a boxed Int32 42; text AQID with cByteArray gives bytes 1, 2, 3.
        ''' </summary>
        Friend Sub SetData(ByRef text As String, datatype As Nullable(Of PWUtil5.Resources.enumPWDatatype))
            ' ******************************************************************
            ' erststellung
            ' ******************************************************************
            If Not datatype.HasValue Then
                m_Value = Nothing

            Else

                ' ******************************************************************
                ' serialize datatype
                ' ******************************************************************
                Select Case datatype
                    Case PWUtil5.Resources.enumPWDatatype.cString
                        m_Value = text

                    Case PWUtil5.Resources.enumPWDatatype.cDateTime
                        ' Text the converter cannot parse makes it throw, and the exception leaves
                        ' the changed flag untouched.
                        m_Value = TypeDescriptor.GetConverter(GetType(DateTime)).ConvertFromInvariantString(text)

                    Case PWUtil5.Resources.enumPWDatatype.cByteArray
                        m_Value = Convert.FromBase64String(text)

                    Case PWUtil5.Resources.enumPWDatatype.cInteger
                        ' Convert.ToInt32 throws on text that is not a number or is out of Int32
                        ' range; larger values need the cBigInteger tag.
                        m_Value = Convert.ToInt32(text)

                    Case PWUtil5.Resources.enumPWDatatype.cBigInteger
                        m_Value = Convert.ToInt64(text)

                    Case PWUtil5.Resources.enumPWDatatype.cBoolean
                        m_Value = TypeDescriptor.GetConverter(GetType(Boolean)).ConvertFromInvariantString(text)

                    Case PWUtil5.Resources.enumPWDatatype.cIcon
                        Dim BinFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        Dim myStream As System.IO.MemoryStream = New System.IO.MemoryStream(Convert.FromBase64String(text))

                        ' The binder limits which type names the stream may create; any other name
                        ' throws a SerializationException.
                        BinFormatter.Binder = New clsDrawingBinder
                        m_Value = DirectCast(BinFormatter.Deserialize(myStream), Drawing.Icon)

                    Case PWUtil5.Resources.enumPWDatatype.cBitmap
                        Dim BinFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        Dim myStream As System.IO.MemoryStream = New System.IO.MemoryStream(Convert.FromBase64String(text))

                        BinFormatter.Binder = New clsDrawingBinder
                        m_Value = DirectCast(BinFormatter.Deserialize(myStream), Drawing.Bitmap)

                    Case Else

                        Throw New PWID.Exceptions.PACTwareException("Deserialize: Unsupported datatype " & datatype.ToString)

                End Select

            End If

            ' *************************************************************************
            ' change status
            ' *************************************************************************
            m_Changed = False
        End Sub

        ''' <summary>
        ''' Drops the value, the database link and the loaded children, disposing each child
        ''' subtree. With m_Items back to Nothing, the next child access runs InitializeSubItems
        ''' again against whatever database is then set.
        ''' </summary>
        Friend Sub ResetData()
            ' *************************************************************************
            ' remove database connection
            ' *************************************************************************
            m_Value = Nothing
            m_Changed = False
            m_PWDatabase = Nothing

            ' *************************************************************************
            ' clear up all data subitems, if already created
            ' *************************************************************************
            SyncLock Me
                If m_Items IsNot Nothing Then
                    For Each wodataitem As clsPersistentDataItem In m_Items.Values
                        wodataitem.Dispose()
                    Next

                    m_Items.Clear()
                    m_Items = Nothing
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Detaches this item and every already loaded descendant from the database while keeping
        ''' values and loaded children. A branch never loaded comes back empty on later access
        ''' because its database is gone, so calling LoadAllData first keeps the whole tree.
        ''' </summary>
        Friend Sub ResetDataObject()

            ' *************************************************************************
            ' remove database connection
            ' *************************************************************************
            m_PWDatabase = Nothing

            ' *************************************************************************
            ' subitems
            ' *************************************************************************
            If m_Items IsNot Nothing Then

                For Each wodataitem As clsPersistentDataItem In m_Items.Values
                    wodataitem.ResetDataObject()
                Next

            End If

        End Sub

        ''' <summary>
        ''' Forces the full subtree to load from the database, so it can then be used without one,
        ''' for example before ResetDataObject.
        ''' </summary>
        Friend Sub LoadAllData()

            InitializeSubItems()

            ' InitializeSubItems above guarantees m_Items is not Nothing here.
            For Each woitem In m_Items.Values
                LoadAllData(woitem)
            Next

        End Sub

        ''' <summary>
        ''' Recursion step: loads the given item's children, then walks into each one, so the call
        ''' depth grows with the depth of the tree.
        ''' </summary>
        Private Sub LoadAllData(item As clsPersistentDataItem)

            item.InitializeSubItems()

            For Each woitem As clsPersistentDataItem In item.Items
                LoadAllData(woitem)
            Next

        End Sub

        Public Property ParentId As String Implements PWID.Interfaces.IPACTwarePersistentDataItem.ParentId
            Get
                Return m_ParentId
            End Get
            Set(ByVal value As String)
                m_ParentId = value
            End Set
        End Property

        Public ReadOnly Property ObjectType As PWID.Enumerations.PACTwareEnumObjectTyp Implements PWID.Interfaces.IPACTwarePersistentDataItem.ObjectType
            Get
                Return m_ObjectType
            End Get
        End Property

        Public ReadOnly Property PWDOId As String Implements PWID.Interfaces.IPACTwarePersistentDataItem.PWDOId
            Get
                Return m_PWDOId
            End Get
        End Property

        Public Property SortPos As Integer Implements PWID.Interfaces.IPACTwarePersistentDataItem.SortPos
            Get
                Return m_SortPos
            End Get
            Set(ByVal value As Integer)
                m_SortPos = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the existing child when the name is present, ignoring initialvalue. Otherwise it
        ''' creates an in-memory child with this item's Name as parent id, object type
        ''' otNoDatabaseobject, sort position 0 and no database, so the child's own children start
        ''' empty. The initial value is stored directly, without the setter's type check, changed
        ''' flag or event.
        ''' </summary>
        Public Function AddItem(name As String, initialvalue As Object) As PWID.Interfaces.IPACTwarePersistentDataItem Implements PWID.Interfaces.IPACTwarePersistentDataItem.AddItem
            Dim ergibt As clsPersistentDataItem

            ergibt = Nothing

            ' *************************************************************************
            ' initialisieren
            ' *************************************************************************
            InitializeSubItems()

            ' Locking the dictionary makes the check-then-add a single step for callers that also
            ' lock it, such as GetItem and RemoveItem.
            SyncLock m_Items

                If m_Items.ContainsKey(name) Then
                    ergibt = m_Items.Item(name)
                Else
                    ergibt = New clsPersistentDataItem(name, initialvalue, m_Name, PWID.Enumerations.PACTwareEnumObjectTyp.otNoDatabaseobject, 0, "", Nothing)
                    m_Items.Add(name, ergibt)
                End If

            End SyncLock

            Return ergibt
        End Function

        ''' <summary>
        ''' Private, so reachable only through the interface. It is set by the Value setter and
        ''' cleared by GetData, SetData and ResetData.
        ''' </summary>
        Private ReadOnly Property Changed As Boolean Implements PWID.Interfaces.IPACTwarePersistentDataItem.Changed
            Get
                Return m_Changed
            End Get
        End Property

        ''' <summary>
        ''' Raised only from the Value setter, after the new value is stored.
        ''' </summary>
        Private Event ChangedEvent As EventHandler(Of PWID.EventArgs.PACTwareEventBaseArgs) Implements PWID.Interfaces.IPACTwarePersistentDataItem.ChangedEvent

        ''' <summary>
        ''' Deep copy of this item and its whole subtree, loading any unloaded children from the
        ''' database first; the copy is detached from the database.
        ''' </summary>
        Public Function Clone() As PWID.Interfaces.IPACTwarePersistentDataItem Implements PWID.Interfaces.IPACTwarePersistentDataItem.Clone
            Return New clsPersistentDataItem(Me)
        End Function

        ''' <summary>
        ''' Looks up a direct child only, loading children first. It returns Nothing instead of
        ''' creating a child when the name is absent.
        ''' </summary>
        Friend Function GetItem(name As String) As PWID.Interfaces.IPACTwarePersistentDataItem Implements PWID.Interfaces.IPACTwarePersistentDataItem.GetItem
            Dim ergibt As PWID.Interfaces.IPACTwarePersistentDataItem = Nothing

            ' *************************************************************************
            ' initialisieren
            ' *************************************************************************
            InitializeSubItems()

            SyncLock m_Items
                If m_Items.ContainsKey(name) Then
                    ergibt = m_Items.Item(name)
                Else
                    ergibt = Nothing
                End If
            End SyncLock

            Return ergibt
        End Function

        ''' <summary>
        ''' Returns a snapshot: the list is copied under the lock, so later adds or removals are not
        ''' seen by the returned collection, while the items in it are the live objects. Order
        ''' follows the dictionary's enumeration.
        ''' </summary>
        Friend ReadOnly Property Items As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Interfaces.IPACTwarePersistentDataItem) Implements PWID.Interfaces.IPACTwarePersistentDataItem.Items

            Get
                Dim ergibt As List(Of PWID.Interfaces.IPACTwarePersistentDataItem) = Nothing

                ' *************************************************************************
                ' initialization
                ' *************************************************************************
                InitializeSubItems()

                If m_Items IsNot Nothing Then

                    ' *************************************************************************
                    ' generate sync copy of all items
                    ' *************************************************************************
                    SyncLock m_Items

                        ergibt = New List(Of PWID.Interfaces.IPACTwarePersistentDataItem)

                        For Each wodataitem In m_Items.Values
                            ergibt.Add(wodataitem)
                        Next

                    End SyncLock

                End If

                Return ergibt.AsReadOnly
            End Get

        End Property

        Friend ReadOnly Property Name As String Implements PWID.Interfaces.IPACTwarePersistentDataItem.Name
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' Removes a direct child by name and reports whether it existed. The removed child is not
        ''' disposed and keeps its own subtree.
        ''' </summary>
        Private Function RemoveItem(name As String) As Boolean Implements PWID.Interfaces.IPACTwarePersistentDataItem.RemoveItem
            Dim ergibt As Boolean = False

            ' *************************************************************************
            ' initialization
            ' *************************************************************************
            InitializeSubItems()

            SyncLock m_Items
                If m_Items.ContainsKey(name) Then
                    m_Items.Remove(name)
                    ergibt = True
                End If
            End SyncLock

            Return ergibt

        End Function


        ''' <summary>
        ''' Setting stores the value, marks the item changed and raises ChangedEvent; reading never
        ''' loads anything.
        ''' </summary>
        Friend Property Value As Object Implements PWID.Interfaces.IPACTwarePersistentDataItem.Value

            Get
                Return m_Value
            End Get

            Set(ByVal Value As Object)

                ' **********************************************************************
                ' value changed ?
                ' **********************************************************************
                If m_Value Is Value Then
                    Return
                End If

                ' **********************************************************************
                ' check datatype
                ' **********************************************************************
                If Not DatatypeSupported(Value) Then
                    ' Value cannot be Nothing here, since DatatypeSupported accepts Nothing.
                    Throw New Exception("Datatype " & Value.GetType.ToString & " not supported by PACTware database.")
                End If

                ' ***************************************************************************
                ' Attributwert setzen
                ' ***************************************************************************
                m_Value = Value

                ' ***************************************************************************
                ' set changed status
                ' ***************************************************************************
                m_Changed = True

                ' ***************************************************************************
                ' ChangedEvent
                ' ***************************************************************************
                RaiseEvent ChangedEvent(Me, New PWID.EventArgs.PACTwareEventBaseArgs)

            End Set

        End Property

        ''' <summary>
        ''' Lets the binary formatter build only the drawing types that icon and bitmap data hold
        ''' </summary>
        Private Class clsDrawingBinder
            Inherits System.Runtime.Serialization.SerializationBinder

            ''' <summary>
            ''' Matches only by full type name and ignores assemblyName. The three accepted names
            ''' are Icon, Bitmap and Size; anything else throws, so the Deserialize call in SetData
            ''' fails.
            ''' </summary>
            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                For Each drawingtype As Type In {GetType(Drawing.Icon), GetType(Drawing.Bitmap), GetType(Drawing.Size)}
                    If typeName = drawingtype.FullName Then Return drawingtype
                Next
                Throw New System.Runtime.Serialization.SerializationException("Deserialize: Unsupported type " & typeName)
            End Function
        End Class

    End Class

End Namespace
