Option Strict On
Option Explicit On

Imports PWDB.Classes.Data
Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWUtil5

''' <summary>
''' Project database, created by the host: keeps the host's objects in one project file.
''' </summary>
''' <remarks></remarks>
Public Class clsPWDB

	Private m_PWDatabase As clsPWDatabase = Nothing

	' Registered objects under NODEID_PARENTNODEID, the key format of clsPWDatabase.SaveDataItem
	Private m_Objects As New Dictionary(Of String, clsPersistentDataItem)

	''' <summary>
	''' Init
	''' </summary>
	''' <param name="systeminformation">Host information (registry main key)</param>
	''' <param name="uikernel">Host user interface, shows the messages</param>
	''' <param name="language">Language file of the host</param>
	Public Sub New(ByVal systeminformation As IPACTwareSystemInformation, ByVal uikernel As IPACTwareUIKernel, ByVal language As clsLanguage)
		PACTware = systeminformation
		PWPOUiKernel = uikernel
		MainLanguage = language
	End Sub

	''' <summary>
	''' Opens a project file; a new one starts as a copy of the template beside PWDB.dll
	''' </summary>
	''' <param name="filename">database filename</param>
	''' <param name="newflag">Newfile flag</param>
	''' <returns>Root objects</returns>
	Public Function Open(ByVal filename As String, ByVal newflag As Boolean) As List(Of IPACTwarePersistentDataItem)

		If newflag Then
			IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(clsPWDB).Assembly.CodeBase).LocalPath), clsPWDatabase.DatabaseTemplate), filename, True)
		End If
		m_PWDatabase = New clsPWDatabase(filename, newflag)

		Return New List(Of IPACTwarePersistentDataItem)(m_PWDatabase.LoadRootNodes(Me))
	End Function

	''' <summary>
	''' Gets the registered object, bound to the database again, or registers a new one
	''' </summary>
	''' <param name="validateparent">Not used here: the loads that register objects pass False</param>
	Friend Function GetOrAddPersistentObject(ByVal id As String, ByVal parentid As String, ByVal type As PACTwareEnumObjectTyp, ByVal oidtxt As String, ByVal pwdatabase As clsPWDatabase, ByVal validateparent As Boolean, ByVal sortpos As Int32) As clsPersistentDataItem

		Dim dataitem As clsPersistentDataItem = Nothing

		SyncLock m_Objects
			If m_Objects.TryGetValue(id & "_" & parentid, dataitem) Then
				dataitem.SetPWDatabase(pwdatabase)
			Else
				dataitem = New clsPersistentDataItem(id, Nothing, parentid, type, sortpos, oidtxt, pwdatabase)
				m_Objects.Add(id & "_" & parentid, dataitem)
			End If
		End SyncLock
		Return dataitem
	End Function

	''' <summary>
	''' Gets or makes an object in the open project; a root object has the parent "PACTWARE"
	''' </summary>
	Public Function GetOrAddPersistentObject(ByVal id As String, ByVal parentid As String, ByVal type As PACTwareEnumObjectTyp, ByVal oidtxt As String, ByVal sortpos As Int32) As IPACTwarePersistentDataItem

		Dim dataitem As clsPersistentDataItem = Nothing

		' A known object keeps its value; only a new one is bound to the database
		SyncLock m_Objects
			If m_Objects.TryGetValue(id & "_" & parentid, dataitem) = False Then
				dataitem = GetOrAddPersistentObject(id, parentid, type, oidtxt, m_PWDatabase, False, sortpos)
			End If
		End SyncLock
		Return dataitem
	End Function

	''' <summary>
	''' Loads the objects of one type
	''' </summary>
	''' <param name="exception">Exception of clsPWDatabase.LoadNodes, or Nothing</param>
	Public Function LoadNodes(ByVal nodetype As PACTwareEnumObjectTyp, ByRef exception As Exception) As List(Of IPACTwarePersistentDataItem)

		Return New List(Of IPACTwarePersistentDataItem)(m_PWDatabase.LoadNodes(Me, nodetype, exception))
	End Function

	''' <summary>
	''' Removes a root object and what is beneath it
	''' </summary>
	Public Sub RemoveRootNode(ByVal id As String)

		m_PWDatabase.RemoveRootNode(id)
		SyncLock m_Objects
			Unregister(id, CDB_ROOTITEM)
		End SyncLock
	End Sub

	Private Sub Unregister(ByVal id As String, ByVal parentid As String)

		m_Objects.Remove(id & "_" & parentid)
		For Each dataitem In m_Objects.Values.Where(Function(item) item.ParentId = id).ToList
			Unregister(dataitem.Name, id)
		Next
	End Sub

	''' <summary>
	''' Saves every registered object; a failure is shown through the host
	''' </summary>
	Public Sub Save()

		Try
			SyncLock m_Objects
				For Each dataitem In m_Objects.Values
					m_PWDatabase.SaveDataItem(dataitem)
				Next
			End SyncLock
			m_PWDatabase.UpdateChangeDate()
		Catch ex As Exception
			ShowMessage(MSG_FILESAVE_ERR, fstr:=ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Closes the project: the objects load all their data and stay usable, and the file is free
	''' </summary>
	Public Sub Close()

		SyncLock m_Objects
			For Each dataitem In m_Objects.Values
				dataitem.LoadAllData()
				dataitem.ResetDataObject()
			Next
		End SyncLock
		m_PWDatabase.Dispose()
		m_PWDatabase = Nothing
	End Sub

	''' <summary>
	''' Hands every message text to the language file as its default
	''' </summary>
	Public Sub PrintLangFile()

		modMessage.PrintLangFile()
	End Sub

End Class
