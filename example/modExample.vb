Imports PWDB
Imports PWID.Enumerations
Imports PWUtil5

''' <summary>
''' Does the host's part: PWDBExample.exe FILE [NAME=VALUE]...
''' </summary>
Module modExample

	Sub Main(args As String())
		Dim host As New clsHost
		Dim pwdb As New clsPWDB(host, host, New clsLanguage(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PWDBExample.lng")))
		Dim filename As String = args(0)

		' One root object for each NAME=VALUE, its value stored as text
		pwdb.Open(filename, IO.File.Exists(filename) = False)
		For Each arg As String In args.Skip(1)
			Dim pair() As String = arg.Split(New Char() {"="c}, 2)
			pwdb.GetOrAddPersistentObject(pair(0), "PACTWARE", PACTwareEnumObjectTyp.DocumentObject, "", 0).Value = pair(pair.Length - 1)
		Next
		pwdb.Save()
		pwdb.Close()

		For Each dataitem In pwdb.Open(filename, False)
			Console.WriteLine(dataitem.Name & "=" & CStr(dataitem.Value))
		Next
		pwdb.Close()
	End Sub

End Module
