Friend Class MainForm
    Inherits Form

    <STAThread()> _
    Friend Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm())
    End Sub

End Class
