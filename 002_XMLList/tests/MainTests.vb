''' <summary>
''' Runs XMLList's entry point and checks the first form it shows: title Form1, size 240 by 300, no
''' border.
''' </summary>
Public Class MainTests

    <Fact>
    Public Sub MainRunsBorderlessForm1Of240By300()
        Dim shown As Form = Nothing
        ' Idle fires only while a message loop waits, so the form is read after it is shown, then
        ' closed.
        Dim idle As EventHandler = Sub(sender, e)
                                       shown = Application.OpenForms(0)
                                       shown.Close()
                                   End Sub
        AddHandler Application.Idle, idle
        GetType(XMLList.frmXMLList).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        RemoveHandler Application.Idle, idle
        Assert.Equal("Form1", shown.Text)
        Assert.Equal(New System.Drawing.Size(240, 300), shown.Size)
        Assert.Equal(FormBorderStyle.None, shown.FormBorderStyle)
    End Sub

End Class
