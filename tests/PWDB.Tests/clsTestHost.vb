Imports PWID.Enumerations
Imports PWID.Interfaces

''' <summary>
''' The host's part in the tests: a registry main key, and a message box that records the texts.
''' </summary>
Public Class clsTestHost
	Implements IPACTwareSystemInformation, IPACTwareUIKernel

	Public ReadOnly Messages As New List(Of String)

	Public ReadOnly Property KeyMain As String Implements IPACTwareSystemInformation.KeyMain
		Get
			Return "Software\PWDB.Tests"
		End Get
	End Property

	Public Function ShowMessageBox(owner As Object, text As String, caption As String, buttons As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.ShowMessageBox
		Messages.Add(text)
		Return PACTwareEnumMessageReturn.MessageReturnOk
	End Function

End Class
