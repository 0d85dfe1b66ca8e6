' Stand-in for the host's utility assembly PWUtil5: the texts of a language file.
''' <summary>
''' A language file of [sections] and key=value lines, line breaks written as \n.
''' </summary>
Public Class clsLanguage

	Private m_Filename As String
	Private m_Sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

	Public Sub New(filename As String)
		Dim entries As Dictionary(Of String, String) = Nothing
		Dim pos As Integer

		m_Filename = filename
		If IO.File.Exists(filename) = False Then Return

		For Each line As String In IO.File.ReadAllLines(filename)
			pos = line.IndexOf("="c)
			If line.StartsWith("[") AndAlso line.TrimEnd.EndsWith("]") Then
				entries = GetSection(line.Trim.Trim("["c, "]"c))
			ElseIf entries IsNot Nothing AndAlso pos > 0 Then
				entries(line.Substring(0, pos).Trim) = line.Substring(pos + 1).Replace("\n", Environment.NewLine)
			End If
		Next
	End Sub

	''' <summary>
	''' The file's text, else the default; a non-empty default that the file lacks is added to the file.
	''' </summary>
	Public Function GetString(section As String, key As String, defaulttext As String) As String
		Dim entries As Dictionary(Of String, String) = GetSection(section)
		Dim text As String = Nothing

		If entries.TryGetValue(key, text) Then Return text

		If String.IsNullOrEmpty(defaulttext) = False Then
			entries.Add(key, defaulttext)
			Save()
		End If
		Return defaulttext
	End Function

	Private Function GetSection(name As String) As Dictionary(Of String, String)
		Dim entries As Dictionary(Of String, String) = Nothing

		If m_Sections.TryGetValue(name, entries) = False Then
			entries = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			m_Sections.Add(name, entries)
		End If
		Return entries
	End Function

	Private Sub Save()
		Dim lines As New List(Of String)

		For Each section In m_Sections
			lines.Add("[" & section.Key & "]")
			For Each entry In section.Value
				lines.Add(entry.Key & "=" & entry.Value.Replace(Environment.NewLine, "\n"))
			Next
		Next
		IO.File.WriteAllLines(m_Filename, lines)
	End Sub

End Class
