Option Strict On
Option Explicit On

Imports PWUtil5
Imports System.Data.SQLite

Namespace Classes.Data

	''' <summary>
	''' Table class
	''' </summary>
	''' <remarks></remarks>
	Friend Class clsTable
		Inherits clsBase

		''' <summary>
		''' The whole table is loaded into an in-memory DataSet, and all lookups below run on that
		''' copy.
		''' </summary>
		Private m_Name As String = ""
		Private m_Tbl As DataTable = Nothing

		Private m_View As DataView = Nothing
		Private m_DataAdapter As SQLiteDataAdapter = Nothing
		Private m_Cmd As SQLiteCommand = Nothing
		Private m_DataSet As DataSet = Nothing
		Private m_CounterCol As String = ""
		Private m_DeleteFlag As Boolean = False

		''' <summary>
		''' Init
		''' </summary>
		''' <param name="connection">Database connection</param>
		''' <param name="name">tablename</param>
		Public Sub New(ByVal connection As SQLiteConnection, ByVal name As String)
			Me.New(connection, name, "")
		End Sub

		''' <summary>
		''' Init
		''' </summary>
		''' <param name="connection">Database connection</param>
		''' <param name="name">tablename</param>
		''' <param name="sqlstr">SQL query</param>
		Public Sub New(ByVal connection As SQLiteConnection, ByVal name As String, ByVal sqlstr As String)

			m_DataSet = New DataSet

			If sqlstr = "" Then
				m_Cmd = New SQLiteCommand("SELECT * FROM " & name, connection)
			Else
				m_Cmd = New SQLiteCommand(sqlstr, connection)
			End If
			m_DataAdapter = New SQLiteDataAdapter(m_Cmd)

			' Asking for the update command makes the builder generate its commands now from the
			' select. This requires the select to include a primary key.
			Dim cmdBldNew As New SQLiteCommandBuilder(m_DataAdapter)
			cmdBldNew.GetUpdateCommand()
			' The schema is read before filling so that key and AutoIncrement information is
			' present for the column check below.
			m_DataAdapter.FillSchema(m_DataSet, SchemaType.Source, name)
			m_DataAdapter.Fill(m_DataSet, name)
			m_Tbl = m_DataSet.Tables(name)
			m_Name = name

			' check if a counter column exits and create OnRowUpdated Handler to update countervalue
			For Each column As DataColumn In m_Tbl.Columns
				' Only the first AutoIncrement column is tracked.
				If column.AutoIncrement = True Then
					m_CounterCol = column.Caption
					AddHandler m_DataAdapter.RowUpdated, AddressOf DataAdapter_OnRowUpdate
					Exit For
				End If
			Next
			m_View = New DataView(m_Tbl)
		End Sub

		''' <summary>
		''' Dispose
		''' </summary>
		''' <param name="disposing"></param>
		''' <returns></returns>
		Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

			If disposing Then
				If m_DataAdapter IsNot Nothing AndAlso m_CounterCol <> "" Then
					RemoveHandler m_DataAdapter.RowUpdated, AddressOf DataAdapter_OnRowUpdate
				End If
				If m_Cmd IsNot Nothing Then m_Cmd.Dispose()
				If m_DataAdapter IsNot Nothing Then m_DataAdapter.Dispose()
				If m_DataSet IsNot Nothing Then m_DataSet.Dispose()
			End If
			m_Tbl = Nothing
			m_DataAdapter = Nothing
			m_DataSet = Nothing

			Return MyBase.Dispose(disposing)
		End Function

		''' <summary>
		''' Updates the countervalue
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		Private Sub DataAdapter_OnRowUpdate(ByVal sender As Object, ByVal e As System.Data.Common.RowUpdatedEventArgs)

			' Deleted rows are skipped, also when an update writes them, because their fields
			' cannot be read. AcceptChanges keeps the written-back counter value from counting as
			' a pending change.
			If m_DeleteFlag = False AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso CInt(e.Row(m_CounterCol)) = 0 Then
				Using cmd As New SQLiteCommand("SELECT last_insert_rowid()", CType(e.Command.Connection, SQLiteConnection))
					e.Row(m_CounterCol) = cmd.ExecuteScalar()
					e.Row.AcceptChanges()
				End Using
			End If

		End Sub

		''' <summary>
		''' Gets DataTable
		''' </summary>
		Public ReadOnly Property DataTbl() As DataTable
			Get
				Return m_Tbl
			End Get
		End Property

		''' <summary>
		''' Creates a New DataRow
		''' </summary>
		''' <returns>new datarow</returns>
		''' <remarks></remarks>
		Public Function NewRow() As DataRow

			Return m_Tbl.NewRow
		End Function

		''' <summary>
		''' Searches Rows for given value
		''' </summary>
		''' <param name="colname">Searchcolumn name</param>
		''' <param name="search">Valuesearch for</param>
		''' <returns>DataRows array, empty array if nothing is found</returns>
		''' <remarks></remarks>
		Public Function FindRows(ByVal colname As String, ByVal search As Object) As DataRowView()

			' Each lookup replaces the shared view's Sort, so switching columns rebuilds its
			' index. Search values must follow the column order given.
			m_View.Sort = colname
			Return m_View.FindRows(search)

		End Function


		''' <summary>
		''' Searches Rows for given value
		''' </summary>
		''' <param name="colnames">Searchcolumn names comma-separated</param>
		''' <param name="search">value array to search for</param>
		''' <returns>DataRows array, empty array if nothing is found</returns>
		''' <remarks></remarks>
		Public Function FindRows(ByVal colnames As String, ByVal ParamArray search() As Object) As DataRowView()

			m_View.Sort = colnames
			Return m_View.FindRows(search)

		End Function

		''' <summary>
		''' Searches first Row for given value
		''' </summary>
		''' <param name="colname">Searchcolumn name</param>
		''' <param name="search">Valuesearch for</param>
		''' <returns>DataRows or nothing if nothing is found</returns>
		''' <remarks></remarks>
		Public Function FindFirstRow(ByVal colname As String, ByVal search As Object) As DataRow

			Dim row As DataRow = Nothing
			Dim index As Int32 = 0

			m_View.Sort = colname
			index = m_View.Find(search)
			If index >= 0 Then row = m_View.Item(index).Row
			Return row

		End Function

		''' <summary>
		''' Searches first Row for given value
		''' </summary>
		''' <param name="colnames">Searchcolumn name</param>
		''' <param name="search">Valuesearch for</param>
		''' <returns>DataRows or nothing if nothing is found</returns>
		''' <remarks></remarks>
		Public Function FindFirstRow(ByVal colnames As String, ByVal ParamArray search() As Object) As DataRow

			Dim row As DataRow = Nothing
			Dim index As Int32 = 0

			m_View.Sort = colnames
			' With no search values, this returns the first row in the order of the given columns,
			' or Nothing when the table is empty.
			If search.Length > 0 Then
				index = m_View.Find(search)
				If index >= 0 Then row = m_View.Item(index).Row
			ElseIf m_View.Count > 0 Then
				row = m_View.Item(0).Row
			End If
			Return row

		End Function

		''' <summary>
		''' Deletes a row
		''' </summary>
		''' <param name="row">Datarow</param>
		''' <remarks></remarks>
		Public Sub DeleteRow(ByVal row As DataRow)
			' Only marks the row. Nothing is written until FetchDelete or the next update.
			row.Delete()
		End Sub

		''' <summary>
		''' Fetch Delete 
		''' </summary>
		''' <remarks></remarks>
		Public Sub FetchDelete()
			m_DeleteFlag = True
			' The flag is set only while Update runs, so the counter handler ignores deletes.
			Try
				m_DataAdapter.Update(m_Tbl.DataSet, m_Name)
			Finally
				m_DeleteFlag = False
			End Try
		End Sub

		''' <summary>
		''' Insert Row
		''' </summary>
		''' <param name="row">Datarow</param>
		''' <remarks></remarks>
		Public Sub InsertRow(ByVal row As DataRow)
			m_Tbl.Rows.Add(row)
			UpdateRow(row)
		End Sub

		''' <summary>
		''' Update Row
		''' </summary>
		''' <param name="row"></param>
		''' <remarks></remarks>
		Public Sub UpdateRow(ByVal row As DataRow)
			' Writes every pending change of the whole table, not just the row passed in.
			m_DataAdapter.Update(m_Tbl.DataSet, m_Name)
		End Sub

	End Class

End Namespace
