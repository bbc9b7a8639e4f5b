''' <summary>
''' Entry point that runs a new frmXMLList window on an STA thread until that window closes.
''' </summary>
Module MainModule

    <STAThread()>
    Public Sub Main()
        Application.Run(New frmXMLList)
    End Sub

End Module
