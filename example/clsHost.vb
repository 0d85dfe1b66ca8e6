' Stand-in for the host, the frame application that creates PWDB: its registry main key, and its
' message box, which prints caption and text and answers OK.
Imports PWID.Enumerations
Imports PWID.Interfaces

Public Class clsHost
	Implements IPACTwareSystemInformation, IPACTwareUIKernel

	Public ReadOnly Property KeyMain As String Implements IPACTwareSystemInformation.KeyMain
		Get
			Return "Software\PWDBExample"
		End Get
	End Property

	Public Function ShowMessageBox(owner As Object, text As String, caption As String, buttons As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.ShowMessageBox
		Console.WriteLine(caption & ": " & text)
		Return PACTwareEnumMessageReturn.MessageReturnOk
	End Function

End Class
