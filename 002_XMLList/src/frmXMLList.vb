''' <summary>
''' A Windows Forms window whose constructor runs the base Form constructor before calling
''' InitializeComponent.
''' </summary>
Public Class frmXMLList
  Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		InitializeComponent()

	End Sub

End Class
