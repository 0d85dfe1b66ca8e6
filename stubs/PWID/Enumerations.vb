' Stand-in for the host's interface assembly PWID: the enumerations and exceptions that PWDB uses.
Namespace Enumerations

	Public Enum PACTwareEnumObjectTyp
		DocumentObject
		otNoDatabaseobject
	End Enum

	Public Enum PACTwareEnumMessageTypes
		MessageButtonsOk
	End Enum

	Public Enum PACTwareEnumMessageReturn
		MessageReturnOk
	End Enum

End Namespace

Namespace Exceptions

	Public Class PACTwareException
		Inherits Exception

		Public Sub New(message As String)
			MyBase.New(message)
		End Sub
	End Class

	''' <summary>
	''' An error whose message is meant for the user.
	''' </summary>
	Public Class PACTwareExceptionUserMessage
		Inherits PACTwareException

		Public Sub New(message As String)
			MyBase.New(message)
		End Sub
	End Class

End Namespace
