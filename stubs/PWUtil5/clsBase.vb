' Stand-in for the host's utility assembly PWUtil5: the disposable base class of PWDB's classes.
''' <summary>
''' Disposable base: Dispose() hands on to the overridable Dispose(disposing).
''' </summary>
Public Class clsBase
	Implements IDisposable

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Protected Overridable Function Dispose(disposing As Boolean) As Boolean
		Return True
	End Function

End Class
