Imports System.Data.SQLite
Imports System.Drawing
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' What the project database does, each run through clsPWDB as the host calls it.
''' </summary>
Public Class clsPWDBTests
	Implements IDisposable

	''' <summary>
	''' xUnit builds a new instance for each test, so each test gets its own random folder for the
	''' project and language files, and Dispose deletes it with everything in it.
	''' </summary>
	Private m_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
	Private m_Host As New clsTestHost
	''' <summary>
	''' Field initializers run in order, so m_Folder is already set when this path is combined.
	''' </summary>
	Private m_Filename As String = IO.Path.Combine(m_Folder, "project.sqlite")

	Public Sub New()
		IO.Directory.CreateDirectory(m_Folder)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		IO.Directory.Delete(m_Folder, True)
	End Sub

	''' <summary>
	''' test.lng does not exist at first, so clsLanguage returns early with no sections and every
	''' message falls back to its built-in default text.
	''' </summary>
	Private Function NewPWDB(Optional languagefile As String = "test.lng") As clsPWDB
		Return New clsPWDB(m_Host, m_Host, New clsLanguage(IO.Path.Combine(m_Folder, languagefile)))
	End Function

	Private Function AddRoot(pwdb As clsPWDB, name As String, value As Object, Optional sortpos As Integer = 0) As IPACTwarePersistentDataItem
		Dim dataitem As IPACTwarePersistentDataItem = pwdb.GetOrAddPersistentObject(name, "PACTWARE", PACTwareEnumObjectTyp.DocumentObject, "", sortpos)
		dataitem.Value = value
		Return dataitem
	End Function

	''' <summary>
	''' A fresh clsPWDB reads only what was saved to the file. Close runs before the assertion, so
	''' the file is released even when the assertion fails.
	''' </summary>
	Private Function LoadNodeNames() As String()
		Dim pwdb As clsPWDB = NewPWDB()
		Dim exception As Exception = Nothing

		pwdb.Open(m_Filename, False)
		Dim names As String() = pwdb.LoadNodes(PACTwareEnumObjectTyp.DocumentObject, exception).Select(Function(item) item.Name).ToArray
		pwdb.Close()
		Assert.Null(exception)
		Return names
	End Function

	' Runs the SQL on a connection of its own to the project file and returns that connection, still open
	Private Function ExecuteSql(sql As String, Optional value As Object = Nothing) As SQLiteConnection
		' The connection stays open so a caller can hold a lock with it, as the BEGIN EXCLUSIVE
		' test below does; callers that only update dispose it at once.
		Dim connection As New SQLiteConnection("Data Source=" & m_Filename)

		connection.Open()
		Using command As New SQLiteCommand(sql, connection)
			command.Parameters.AddWithValue("@value", value)
			command.ExecuteNonQuery()
		End Using
		Return connection
	End Function

	<Fact>
	Public Sub SavedObjectsComeBackWithTheirValues()
		Dim bitmap As New Bitmap(2, 2)
		bitmap.SetPixel(1, 1, Color.Red)
		' The values cover every enumPWDatatype kind plus Nothing. 4200000000 is above Int32's
		' 2147483647, so it is a Long and exercises the big integer kind.
		Dim values As Object() = {"LIT-101", New DateTime(2026, 12, 15, 8, 30, 5), New Byte() {1, 2, 3}, 42, 4200000000L, True, New Icon(SystemIcons.Information, 32, 32), bitmap, Nothing}
		Dim pwdb As clsPWDB = NewPWDB()

		pwdb.Open(m_Filename, True)
		For i As Integer = 0 To values.Length - 1
			' sortpos is i + 1, so Object3 gets OID3 and sort position 4, which are checked
			' further down.
			pwdb.GetOrAddPersistentObject("Object" & i, "PACTWARE", PACTwareEnumObjectTyp.DocumentObject, "OID" & i, i + 1).Value = values(i)
		Next
		' Child's parent is Object0, so it comes back among Object0's Items and not among the root
		' objects.
		pwdb.GetOrAddPersistentObject("Child", "Object0", PACTwareEnumObjectTyp.DocumentObject, "", 0).Value = "beneath"
		pwdb.Save()
		pwdb.Close()

		pwdb = NewPWDB()
		Dim roots As Dictionary(Of String, IPACTwarePersistentDataItem) = pwdb.Open(m_Filename, False).ToDictionary(Function(item) item.Name)
		Assert.Equal(values.Length, roots.Count)
		' Only the first six values have value equality. Icon and Bitmap are checked by size and
		' by one pixel instead, and Nothing by Assert.Null.
		For i As Integer = 0 To 5
			Assert.Equal(values(i), roots("Object" & i).Value)
		Next
		Assert.Equal(New Size(32, 32), DirectCast(roots("Object6").Value, Icon).Size)
		Assert.Equal(Color.Red.ToArgb, DirectCast(roots("Object7").Value, Bitmap).GetPixel(1, 1).ToArgb)
		Assert.Null(roots("Object8").Value)
		Assert.Equal("OID3", roots("Object3").PWDOId)
		Assert.Equal(4, roots("Object3").SortPos)
		Assert.Equal("Child", roots("Object0").Items.Single.Name)
		Assert.Equal("beneath", roots("Object0").GetItem("Child").Value)
		pwdb.Close()

		' Icon data may hold drawing types only
		Dim stream As New IO.MemoryStream
		Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
		formatter.Serialize(stream, New List(Of String) From {"LIT-101"})
		ExecuteSql("UPDATE DATANODE SET DATA = @value WHERE NODEID = 'Object6'", Convert.ToBase64String(stream.ToArray)).Dispose()
		Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() NewPWDB().Open(m_Filename, False))
	End Sub

	<Fact>
	Public Sub LoadNodesFollowsSortPosElseParentsFirst()
		Dim pwdb As clsPWDB = NewPWDB()

		pwdb.Open(m_Filename, True)
		' Child is added before its parent exists. The expected order Child, Other, Parent,
		' Grandparent is the sort positions 1, 2, 3, 4.
		pwdb.GetOrAddPersistentObject("Child", "Parent", PACTwareEnumObjectTyp.DocumentObject, "", 1)
		AddRoot(pwdb, "Grandparent", Nothing, 4)
		pwdb.GetOrAddPersistentObject("Parent", "Grandparent", PACTwareEnumObjectTyp.DocumentObject, "", 3)
		AddRoot(pwdb, "Other", Nothing, 2)
		pwdb.Save()
		pwdb.Close()
		Assert.Equal({"Child", "Other", "Parent", "Grandparent"}, LoadNodeNames())

		' A file of an older version is read in the order its rows were written, parents first,
		' also where the grandparent was written between the child and the parent
		ExecuteSql("UPDATE PACTWARE SET DATABASEVERSION = @value", 50).Dispose()
		Assert.Equal({"Grandparent", "Parent", "Child", "Other"}, LoadNodeNames())
	End Sub

	<Fact>
	Public Sub OpenErrorsReachTheHostAsUserMessages()
		Dim missing As String = IO.Path.Combine(m_Folder, "missing.sqlite")

		' No language file exists here, so message 702's built-in text is used with %s replaced by
		' the path.
		Assert.Equal("Die Datei <" & missing & "> konnte nicht gefunden werden.", Assert.Throws(Of PACTwareExceptionUserMessage)(Function() NewPWDB().Open(missing, False)).Message)

		' The language file's text wins over the built-in one
		IO.File.WriteAllLines(IO.Path.Combine(m_Folder, "english.lng"), {"[Errors]", "702=File <%s> not found."})
		' english.lng has [Errors] 702, and GetString returns the file's text before falling back
		' to the default.
		Assert.Equal("File <" & missing & "> not found.", Assert.Throws(Of PACTwareExceptionUserMessage)(Function() NewPWDB("english.lng").Open(missing, False)).Message)

		IO.File.WriteAllText(m_Filename, "no project")
		Assert.StartsWith("Beim Öffnen der Datendatei ist ein Fehler aufgetreten:", Assert.Throws(Of PACTwareExceptionUserMessage)(Function() NewPWDB().Open(m_Filename, False)).Message)

		' FileShare.None keeps the file held exclusively. The test expects the open to fail, but
		' only after at least 2000 ms.
		Using IO.File.Open(m_Filename, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
			Dim watch As Stopwatch = Stopwatch.StartNew
			Assert.EndsWith("weil sie von einem anderen Prozess verwendet wird.", Assert.Throws(Of PACTwareExceptionUserMessage)(Function() NewPWDB().Open(m_Filename, False)).Message)
			Assert.True(watch.ElapsedMilliseconds >= 2000)
		End Using
	End Sub

	<Fact>
	Public Sub UnsupportedValueIsRefused()
		' A Double is not among the stored kinds, so setting it must throw, even though no file is
		' open.
		Assert.ThrowsAny(Of Exception)(Sub() AddRoot(NewPWDB(), "Object", 1.5))
	End Sub

	<Fact>
	Public Sub RemovedRootObjectIsGoneWithWhatIsBeneathIt()
		Dim pwdb As clsPWDB = NewPWDB()

		pwdb.Open(m_Filename, True)
		AddRoot(pwdb, "Tank", "LIT-101")
		pwdb.GetOrAddPersistentObject("Level", "Tank", PACTwareEnumObjectTyp.DocumentObject, "", 0).Value = "4 m"
		AddRoot(pwdb, "Pump", "P-7")
		pwdb.GetOrAddPersistentObject("Motor", "Pump", PACTwareEnumObjectTyp.DocumentObject, "", 0).Value = "M-7"
		pwdb.Save()

		' Unregister removes Tank and, recursively, every object whose parent is Tank (here
		' Level). The second Save therefore cannot write them back.
		pwdb.RemoveRootNode("Tank")
		pwdb.Save()
		pwdb.Close()

		pwdb = NewPWDB()
		Dim roots As List(Of IPACTwarePersistentDataItem) = pwdb.Open(m_Filename, False)
		Assert.Equal("Pump", roots.Single.Name)
		Assert.Equal("P-7", roots.Single.Value)
		pwdb.Close()
		' This shows Level is gone from the file itself, not only from the root list.
		Assert.Equal({"Pump", "Motor"}, LoadNodeNames())
	End Sub

	<Fact>
	Public Sub FailedSaveIsShownThroughTheHost()
		Dim pwdb As clsPWDB = NewPWDB()

		pwdb.Open(m_Filename, True)
		AddRoot(pwdb, "Tank", "LIT-101")
		' The open exclusive transaction makes Save fail. Save catches the error and shows message
		' 706 through the host, and clsTestHost records the text.
		Using ExecuteSql("BEGIN EXCLUSIVE")
			pwdb.Save()
		End Using
		pwdb.Close()

		' Message 706 is a prefix and two line breaks, followed by the exception text filled in
		' for %s.
		Assert.StartsWith("Beim Schreiben der Datendatei ist ein Fehler aufgetreten:" & Environment.NewLine & Environment.NewLine, m_Host.Messages.Single)
		Assert.Contains("database is locked", m_Host.Messages.Single)
	End Sub

	<Fact>
	Public Sub PrintLangFileWritesTheMessageTexts()
		NewPWDB().PrintLangFile()

		' A new clsLanguage reads back what PrintLangFile wrote, turning each \n in the file into
		' a line break.
		Dim language As New clsLanguage(IO.Path.Combine(m_Folder, "test.lng"))
		Assert.Equal("Die Datei <%s> konnte nicht gefunden werden.", language.GetString("Errors", "702", ""))
		Assert.Equal("Beim Schreiben der Datendatei ist ein Fehler aufgetreten:" & Environment.NewLine & Environment.NewLine & "%s", language.GetString("Errors", "706", ""))
		' An empty default makes GetString return empty without adding a key, so only ids that
		' PrintLangFile wrote are counted.
		Assert.Equal(6, {700, 701, 702, 703, 704, 706}.Count(Function(id) language.GetString("Errors", CStr(id), "") <> ""))
	End Sub

End Class
