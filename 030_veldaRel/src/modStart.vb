Module modStart

    <STAThread>
    Sub Main()
        Dim app As New System.Windows.Application
        app.Run(New MainWindow)
    End Sub

End Module
