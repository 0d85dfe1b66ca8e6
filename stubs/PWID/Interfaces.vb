' Stand-in for the host's interface assembly PWID: only the interfaces that PWDB uses.
' The host itself (the frame application) is not part of this project.
Namespace Interfaces

	''' <summary>
	''' What the host tells about itself.
	''' </summary>
	Public Interface IPACTwareSystemInformation
		''' <summary>
		''' The host's main key in the current user's registry.
		''' </summary>
		ReadOnly Property KeyMain As String
	End Interface

	''' <summary>
	''' The host's user interface.
	''' </summary>
	Public Interface IPACTwareUIKernel
		''' <summary>
		''' Shows a message box and returns the button pressed.
		''' </summary>
		Function ShowMessageBox(owner As Object, text As String, caption As String, buttons As Enumerations.PACTwareEnumMessageTypes) As Enumerations.PACTwareEnumMessageReturn
	End Interface

	Public Interface IPACTwareKernel
	End Interface

	''' <summary>
	''' An object's data tree, kept in the project file.
	''' </summary>
	Public Interface IPACTwarePersistentDataItem
		Property ParentId As String
		ReadOnly Property ObjectType As Enumerations.PACTwareEnumObjectTyp
		ReadOnly Property PWDOId As String
		Property SortPos As Integer
		Function AddItem(name As String, initialvalue As Object) As IPACTwarePersistentDataItem
		ReadOnly Property Changed As Boolean
		Event ChangedEvent As EventHandler(Of EventArgs.PACTwareEventBaseArgs)
		Function Clone() As IPACTwarePersistentDataItem
		Function GetItem(name As String) As IPACTwarePersistentDataItem
		ReadOnly Property Items As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwarePersistentDataItem)
		ReadOnly Property Name As String
		Function RemoveItem(name As String) As Boolean
		Property Value As Object
	End Interface

End Namespace

Namespace Intern.Interfaces

	Public Interface IPACTwareKernelInt
	End Interface

End Namespace

Namespace EventArgs

	Public Class PACTwareEventBaseArgs
		Inherits System.EventArgs
	End Class

End Namespace
