' Stand-in for the host's utility assembly PWUtil5: the helpers that PWDB calls, each with only
' the members it uses.
Imports PWID.Enumerations
Imports PWID.Interfaces

Public Class clsStringUtil

	''' <summary>
	''' The fill text in place of %s; an empty fill leaves the text as it is.
	''' </summary>
	Public Shared Function FillString(text As String, fill As String) As String
		If String.IsNullOrEmpty(fill) Then Return text
		Return text.Replace("%s", fill)
	End Function

	''' <summary>
	''' \n becomes a line break.
	''' </summary>
	Public Shared Function FormatString(text As String) As String
		Return text.Replace("\n", Environment.NewLine)
	End Function

End Class

Public Class clsFile

	''' <summary>
	''' True while another handle holds the file exclusively.
	''' </summary>
	Public Shared Function IsFileLocked(filename As String) As Boolean
		If IO.File.Exists(filename) = False Then Return False
		Try
			IO.File.Open(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete).Dispose()
			Return False
		Catch ex As IO.IOException
			Return True
		End Try
	End Function

End Class

Public Class clsPerformanceTime

	Private m_Watch As New Stopwatch

	Public Sub SetStart()
		m_Watch.Restart()
	End Sub

	Public ReadOnly Property TimeElapstMS As Long
		Get
			Return m_Watch.ElapsedMilliseconds
		End Get
	End Property

End Class

Public Class PWDebug

	''' <summary>
	''' Writes the line to the trace output.
	''' </summary>
	Public Shared Sub ShowData(level As Integer, text As String)
		Trace.WriteLine(text)
	End Sub

End Class

Public Class clsRegistry

	''' <summary>
	''' The value under mainkey\key\subkey of the current user's registry, or the default.
	''' </summary>
	Public Shared Function GetRegValue(mainkey As String, key As String, subkey As String, valuename As String, defaultvalue As Object) As Object
		Dim path As String = String.Join("\", New String() {mainkey, key, subkey}.Where(Function(part) part <> ""))

		Using regkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(path)
			If regkey Is Nothing Then Return defaultvalue
			Return regkey.GetValue(valuename, defaultvalue)
		End Using
	End Function

End Class

Public Class AsyncActionHelper

	''' <summary>
	''' Hands the message to the host's user interface and returns its answer.
	''' </summary>
	Public Shared Function ShowMessageBox(uikernel As IPACTwareUIKernel, owner As Object, text As String, caption As String, buttons As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn
		Return uikernel.ShowMessageBox(owner, text, caption, buttons)
	End Function

End Class

Namespace Resources

	''' <summary>
	''' The kinds of value a data item keeps; the number is stored in DATANODE.DATATYPE.
	''' </summary>
	Public Enum enumPWDatatype
		cString
		cDateTime
		cByteArray
		cInteger
		cBigInteger
		cBoolean
		cIcon
		cBitmap
	End Enum

End Namespace
