Option Strict On
Option Explicit On

Imports System.Data.SQLite
Imports PWUtil5.Resources
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWUtil5

Namespace Classes.Data

	''' <summary>
	''' Database object
	''' </summary>
	''' <remarks></remarks>
	Friend Class clsPWDatabase
		Inherits clsBase

		Public Shared ReadOnly DatabaseTemplate As String = "template.sqlite"

		Private m_Filename As String = ""

		Private Shared m_ConnectionPragma As String = ""
		Private m_Db As SQLiteConnection = Nothing

		Private m_PWTable As clsTable = Nothing
		Private m_PWRow As DataRow = Nothing

		Private m_DataTable As clsTable = Nothing
		Private m_SortPosSupported As Boolean
		Private m_DataRows As Dictionary(Of String, DataRow) = Nothing

		Private m_LockObject As New Object


		''' <summary>
		''' Init
		''' </summary>
		''' <param name="filename">database filename</param>
		''' <param name="newflag">Newfile flag</param>
		Public Sub New(ByVal filename As String, ByVal newflag As Boolean)
			' Errors are collected rather than thrown at once, so the open is logged exactly once
			' and the object is disposed before the exception leaves the constructor.
			Dim exception As Exception = Nothing

			' A new database may name a file that does not exist yet; only an existing one has to
			' be present.
			If newflag = False AndAlso IO.File.Exists(filename) = False Then
				exception = New PACTwareExceptionUserMessage(GetMessage(MSG_FILE_NOT_EXIST, filename))

			ElseIf clsFile.IsFileLocked(filename) Then

				' wait at least 2 seconds if it is locked by another application that is shutting down
				Dim t As New clsPerformanceTime()

				PWDebug.ShowData(0, "Open Database: " & filename & " Lock detected starting 2 second retry loop")

				t.SetStart()

				' Polls every 100 ms for at most 2000 ms. The body runs at least once, so a locked
				' file always costs at least 100 ms.
				Do
					Threading.Thread.Sleep(100)

				Loop Until clsFile.IsFileLocked(filename) = False OrElse t.TimeElapstMS >= 2000
				' Checked again because the loop also ends on the timeout. The open fails only if
				' the file is still locked at that point.
				If clsFile.IsFileLocked(filename) Then

					exception = New PACTwareExceptionUserMessage(GetMessage(MSG_FILE_IN_USE_ERROR, filename))
				End If
			End If

			' show complete message
			If exception Is Nothing Then
				PWDebug.ShowData(0, "Open Database: " & filename)
			Else
				PWDebug.ShowData(0, "Open Database: " & filename & " Exception: " & exception.Message)
			End If


			If exception Is Nothing Then

				Try

					' optimize connection settings, which can result in a problem when using remote connections
					' thus, I will make it avaialbe with a config value for more options
					' see
					' https://blog.devart.com/increasing-sqlite-performance.html
					' https://stackoverflow.com/questions/1985676/c-sharp-crashes-when-working-with-large-sqlite-database/10303013#10303013

					If m_ConnectionPragma = "" Then
						m_ConnectionPragma = CStr(clsRegistry.GetRegValue(PACTware.KeyMain, "PWDB", "", "SQLiteConnectionPragmas", "synchronous=OFF;journal mode=OFF"))
					End If
					m_Filename = filename
					' A UNC path such as \\server\share\a.sqlite is passed on as
					' \\\server\share\a.sqlite.
					If m_Filename.StartsWith("\\") Then
						m_Filename = "\" & m_Filename
					End If

					m_DataRows = New Dictionary(Of String, DataRow)

					m_Db = New SQLiteConnection("Data Source=""" & m_Filename & """;Mode=Share Exclusive;" & m_ConnectionPragma)
					m_Db.Open()

					' Create Main Table
					m_PWTable = New clsTable(m_Db, "PACTWARE")

					' A new file gets a single PACTWARE row with creation data and DATABASEVERSION
					' 51. Only files of that version use SORTPOS.
					If newflag Then
						m_PWRow = m_PWTable.NewRow
						m_PWRow("CREATIONDATE") = DateTime.Now
						m_PWRow("CHANGEDATE") = DateTime.Now
						m_PWRow("CREATORID") = System.Windows.Forms.Application.ProductName
						m_PWRow("CREATORVERSION") = System.Windows.Forms.Application.ProductVersion
						m_PWRow("DATABASEVERSION") = CPROJECTVERSION
						m_PWTable.InsertRow(m_PWRow)

						m_SortPosSupported = True
					Else
						m_PWRow = m_PWTable.FindFirstRow("CREATORID")
						' A file with any other DATABASEVERSION loads without SORTPOS order. Its
						' nodes are instead put parent-first in LoadNodes.
						m_SortPosSupported = CLng(m_PWRow("DATABASEVERSION")) = CPROJECTVERSION
					End If

					' Create DataNode Table
					If m_SortPosSupported Then
						m_DataTable = New clsTable(m_Db, "DATANODE", "SELECT * FROM DATANODE ORDER BY SORTPOS ASC")
					Else
						m_DataTable = New clsTable(m_Db, "DATANODE")
					End If

					' The root node has NODEID and PARENTNODEID both "PACTWARE" and is cached
					' under "PACTWARE_PACTWARE". SaveDataItem uses the same NODEID_PARENTNODEID
					' key format.
					Dim row As DataRow
					If newflag Then
						row = m_DataTable.NewRow
						row("NODEID") = "PACTWARE"
						row("PARENTNODEID") = "PACTWARE"
						row("CREATIONDATE") = DateTime.Now
						row("CHANGEDATE") = DateTime.Now
						m_DataTable.InsertRow(row)
					Else
						row = m_DataTable.FindFirstRow("NODEID, PARENTNODEID", "PACTWARE", "PACTWARE")
					End If
					m_DataRows.Add(CStr(row("NODEID")) & "_" & CStr(row("PARENTNODEID")), row)

				Catch ex As SQLiteException
					exception = New PACTwareExceptionUserMessage(GetMessage(MSG_FILE_OPEN_ERROR, ex.Message))
				Catch ex As Exception
					exception = ex
				End Try
			End If

			' show Error message
			If exception IsNot Nothing Then

				' Disposing first closes any connection opened above, so a failed open does not
				' keep the file locked.
				Me.Dispose()

				Throw exception
			End If
		End Sub

		''' <summary>
		''' Dispose
		''' </summary>
		''' <param name="disposing"></param>
		''' <returns></returns>
		Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
			If disposing Then

				SyncLock m_LockObject

					If m_PWTable IsNot Nothing Then
						m_PWTable.Dispose()
						m_PWTable = Nothing
					End If
					If m_DataTable IsNot Nothing Then
						m_DataTable.Dispose()
						m_DataTable = Nothing
					End If

					If m_Db IsNot Nothing Then
						PWDebug.ShowData(0, "Close Database: " & m_Filename)
						m_Db.Close()
						m_Db.Dispose()

						' Collects right after closing so that unreferenced SQLite objects are
						' finalized now rather than later.
						System.GC.Collect()
						PWDebug.ShowData(0, "Close Database done")
						m_Db = Nothing
					End If
				End SyncLock
			End If

			m_Db = Nothing
			m_PWRow = Nothing

			m_PWTable = Nothing
			m_DataTable = Nothing

			m_DataRows = Nothing

			Return MyBase.Dispose(disposing)
		End Function

		''' <summary>
		''' Inserts rows as sorted, starting with the root of tree 
		''' </summary>
		''' <param name="sortedrows"></param>
		''' <param name="rows"></param>
		''' <param name="index"></param>
		''' <param name="depth">Ancestors searched so far</param>
		''' <remarks></remarks>
		Private Sub AddSortedRow(ByVal sortedrows As Dictionary(Of String, DataRow), ByVal rows As DataRowView(), ByVal index As Int32, Optional ByVal depth As Int32 = 0)
			' The parent is searched in all rows, as an ancestor may come before its child. No chain
			' of ancestors is longer than rows, so the depth ends the recursion on a cycle, where the
			' row may already have been added beneath. A parent outside rows, or "PACTWARE", is not
			' searched for. A second row with an id already present is skipped.
			Dim row As DataRow = rows(index).Row
			Dim id As String = CStr(row("NODEID"))
			Dim parentid As String

			If sortedrows.ContainsKey(id) = False Then

				parentid = CStr(row("PARENTNODEID"))
				If String.IsNullOrEmpty(parentid) = False AndAlso parentid <> "PACTWARE" AndAlso sortedrows.ContainsKey(parentid) = False AndAlso depth < rows.Length Then
					' First insert parent node before inserting current node
					For i As Int32 = 0 To rows.Length - 1
						If CStr(rows(i).Row("NODEID")) = parentid Then
							AddSortedRow(sortedrows, rows, i, depth + 1)
							Exit For
						End If
					Next
				End If
				sortedrows(id) = row
			End If
		End Sub

		''' <summary>
		''' Creates DataItem for row
		''' </summary>
		''' <param name="pwdb">PWDB object, can be nothing</param>
		''' <param name="row">Datarow</param>
		''' <param name="validateparent">Validate Parent node flag</param>
		''' <returns>New DataItem</returns>
		''' <remarks></remarks>
		Private Function CreateDataItem(ByVal pwdb As clsPWDB, ByVal row As DataRow, ByVal validateparent As Boolean) As clsPersistentDataItem

			Dim dataitem As clsPersistentDataItem = Nothing
			Dim id As String
			Dim parentid As String
			Dim type As PACTwareEnumObjectTyp
			Dim datatype As Nullable(Of enumPWDatatype)
			Dim data As String
			Dim oidtxt As String = ""
			Dim sortpos As Int32 = 0

			id = CStr(row("NODEID"))
			parentid = CStr(row("PARENTNODEID"))
			If row("PWDOID") Is DBNull.Value Then
				oidtxt = ""
			Else
				oidtxt = CStr(row("PWDOID"))
			End If

			' A NULL SORTPOS loads as 0 and a NULL PWDOID as "", matching what SaveDataItem leaves
			' unwritten.
			If m_SortPosSupported AndAlso row("SORTPOS") IsNot DBNull.Value Then
				sortpos = CInt(row("SORTPOS"))
			End If

			Try
				type = DirectCast([Enum].Parse(GetType(PACTwareEnumObjectTyp), CStr(row("NODETYPE"))), PACTwareEnumObjectTyp)
			Catch ex As Exception
				Throw New PACTwareException("Invalid node type " & CStr(row("NODETYPE")))
			End Try

			' A NULL DATATYPE means no data at all; DATA is then not read.
			If row("DATATYPE") Is DBNull.Value Then
				datatype = Nothing
				data = Nothing
			Else
				datatype = CType(row("DATATYPE"), enumPWDatatype)
				data = CStr(row("DATA"))
			End If

			If pwdb Is Nothing Then
				dataitem = New clsPersistentDataItem(id, Nothing, parentid, type, sortpos, oidtxt, Me)
			Else
				dataitem = pwdb.GetOrAddPersistentObject(id, parentid, type, oidtxt, Me, validateparent, sortpos)
			End If

			dataitem.SetData(data, datatype)

			Return dataitem
		End Function

		''' <summary>
		''' Update Change date
		''' </summary>
		''' <remarks></remarks>
		Public Sub UpdateChangeDate()

			m_PWRow("CHANGEDATE") = DateTime.Now
			m_PWTable.UpdateRow(m_PWRow)
		End Sub

		''' <summary>
		''' Removes a root node and the nodes beneath it
		''' </summary>
		''' <param name="id">NODEID of the root node</param>
		''' <remarks></remarks>
		Public Sub RemoveRootNode(ByVal id As String)

			SyncLock m_DataRows
				Dim row As DataRow = m_DataTable.FindFirstRow("NODEID, PARENTNODEID", id, "PACTWARE")
				If row IsNot Nothing Then
					DeleteRow(row)
					m_DataTable.FetchDelete()
				End If
			End SyncLock
		End Sub

		''' <summary>
		''' Marks the row and the rows beneath it deleted and drops them from the row cache
		''' </summary>
		''' <param name="row">Datarow</param>
		''' <remarks></remarks>
		Private Sub DeleteRow(ByVal row As DataRow)

			Dim id As String = CStr(row("NODEID"))

			m_DataRows.Remove(id & "_" & CStr(row("PARENTNODEID")))
			m_DataTable.DeleteRow(row)
			For Each rowview In m_DataTable.FindRows("PARENTNODEID", id)
				DeleteRow(rowview.Row)
			Next
		End Sub

		''' <summary>
		''' Saves data item
		''' </summary>
		''' <param name="dataitem"></param>
		''' <remarks></remarks>
		Public Sub SaveDataItem(ByVal dataitem As clsPersistentDataItem)

			Dim childitem As clsPersistentDataItem = Nothing
			Dim row As DataRow = Nothing
			Dim data As String = ""
			Dim datatype As Nullable(Of enumPWDatatype) = Nothing
			Dim key As String

			' The lock covers only finding or inserting the row and caching it. The field updates
			' below run outside it.
			SyncLock m_DataRows

				key = dataitem.Name & "_" & dataitem.ParentId

				If m_DataRows.TryGetValue(key, row) = False Then

					row = m_DataTable.FindFirstRow("NODEID, PARENTNODEID", dataitem.Name, dataitem.ParentId)
					If row Is Nothing Then
						row = m_DataTable.NewRow
						row("NODEID") = dataitem.Name
						row("PARENTNODEID") = dataitem.ParentId
						row("CREATIONDATE") = DateTime.Now
						row("NODETYPE") = dataitem.ObjectType
						If String.IsNullOrEmpty(dataitem.PWDOId) = False Then
							row("PWDOID") = dataitem.PWDOId
						End If
						' SortPos 0 and an empty PWDOId stay NULL in the table and load back as 0
						' and "".
						If dataitem.SortPos > 0 Then
							row("SORTPOS") = dataitem.SortPos
						End If
						m_DataTable.InsertRow(row)

					End If
					m_DataRows.Add(key, row)
				End If
			End SyncLock
			row("CHANGEDATE") = DateTime.Now
			datatype = dataitem.GetData(data)
			If datatype Is Nothing Then
				row("DATATYPE") = DBNull.Value
			Else
				row("DATATYPE") = datatype
			End If
			row("DATA") = data
			m_DataTable.UpdateRow(row)

			' Children are saved after their parent, so the parent row already exists when a child
			' row is inserted.
			For Each childitem In dataitem.Items
				SaveDataItem(childitem)
			Next
		End Sub

		''' <summary>
		''' Loads rootnodes
		''' </summary>
		''' <param name="pwdb">PWDB object</param>
		''' <returns>List of DataItems</returns>
		''' <remarks></remarks>
		Public Function LoadRootNodes(ByVal pwdb As clsPWDB) As List(Of clsPersistentDataItem)

			Dim list As New List(Of clsPersistentDataItem)
			Dim row As DataRow
			Dim id As String
			Dim rows() As DataRowView
			Dim item As clsPersistentDataItem


			rows = m_DataTable.FindRows("PARENTNODEID", "PACTWARE")
			For Each rowview In rows
				row = rowview.Row
				id = CStr(row("NODEID"))
				' The root row also has PACTWARE as its parent and is left out here.
				If id <> "PACTWARE" Then

					item = CreateDataItem(pwdb, row, False)

					' The list check stops the same object from being added twice when
					' GetOrAddPersistentObject returns an existing item.
					If item IsNot Nothing AndAlso list.Contains(item) = False Then
						list.Add(item)
					End If
				End If
			Next
			Return list
		End Function

		''' <summary>
		''' Loads nodes for given objecttype
		''' </summary>
		''' <param name="pwdb">PWDB object</param>
		''' <param name="nodetype">Node object type</param>
		''' <param name="exception">Exception</param>
		''' <returns>List of DataItems</returns>
		''' <remarks></remarks>
		Public Function LoadNodes(ByVal pwdb As clsPWDB, ByVal nodetype As PACTwareEnumObjectTyp, ByRef exception As Exception) As List(Of clsPersistentDataItem)

			Dim list As New List(Of clsPersistentDataItem)
			Dim row As DataRow
			Dim rows() As DataRowView
			Dim sortedrows As Dictionary(Of String, DataRow)

			' Failures are returned through exception, not thrown. The list still holds the items
			' created before the failure.
			exception = Nothing
			Try
				rows = m_DataTable.FindRows("NODETYPE", nodetype.ToString)

				sortedrows = New Dictionary(Of String, DataRow)

				If m_SortPosSupported Then
					For i As Int32 = 0 To rows.Length - 1
						' A duplicate NODEID makes Add throw, which is then reported through
						' exception.
						sortedrows.Add(CStr(rows(i).Row("NODEID")), rows(i).Row)
					Next
				Else

					' sort rows by parent first

					For i As Int32 = 0 To rows.Length - 1
						AddSortedRow(sortedrows, rows, i)
					Next
				End If

				For Each row In sortedrows.Values
					list.Add(CreateDataItem(pwdb, row, False))
				Next
			Catch ex As Exception
				exception = ex
			End Try
			Return list
		End Function

		''' <summary>
		''' Loads Subnodes Ids 
		''' </summary>
		''' <returns>List of SubnodeIds</returns>
		''' <remarks></remarks>
		Public Function LoadSubNodes(ByVal parentid As String) As Dictionary(Of String, clsPersistentDataItem)

			Dim dict As New Dictionary(Of String, clsPersistentDataItem)
			Dim row As DataRow
			Dim rows() As DataRowView
			Dim type As PACTwareEnumObjectTyp
			Dim dataitem As clsPersistentDataItem

			rows = m_DataTable.FindRows("PARENTNODEID", parentid)
			For Each rowview In rows
				row = rowview.Row
				Try
					type = DirectCast([Enum].Parse(GetType(PACTwareEnumObjectTyp), CStr(row("NODETYPE"))), PACTwareEnumObjectTyp)
				Catch ex As Exception
					Throw New PACTwareException("Invalid node type " & CStr(row("NODETYPE")))
				End Try
				' Only DocumentObject children are returned. Because pwdb is Nothing, they are not
				' registered anywhere. Two children with the same Name make Add throw.
				If type = PACTwareEnumObjectTyp.DocumentObject Then
					dataitem = CreateDataItem(Nothing, row, True)
					dict.Add(dataitem.Name, dataitem)
				End If
			Next
			Return dict
		End Function

		''' <summary>
		''' Gets filename
		''' </summary>
		Public ReadOnly Property Filename() As String
			Get
				Return m_Filename
			End Get
		End Property

	End Class

End Namespace
