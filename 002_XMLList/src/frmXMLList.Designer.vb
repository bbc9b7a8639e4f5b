Partial Public Class frmXMLList

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    MyBase.Dispose(disposing)
  End Sub

	Private Sub InitializeComponent()
		'
		'frmXMLList
		'
        Me.Size = New System.Drawing.Size(240, 300)
        Me.Text = "Form1"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None

	End Sub

End Class
