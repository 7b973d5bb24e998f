''' <summary>
''' Event data holding a ctlImage and a RemoveFromList flag, initially False.
''' </summary>
Public Class ImageDoubleClickArgs
	Inherits System.EventArgs

	Public Image As ctlImage
	Public RemoveFromList As Boolean = False

	Public Sub New(ByVal Image As ctlImage)
		Me.Image = Image
	End Sub

End Class
