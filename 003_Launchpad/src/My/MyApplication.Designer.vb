Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The data folder is the first command-line argument, else the folder of Launchpad.exe.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Dim dataFolder As String = System.Windows.Forms.Application.StartupPath
            If CommandLineArgs.Count > 0 Then dataFolder = CommandLineArgs(0)
            Me.MainForm = New MainForm(dataFolder)
        End Sub
    End Class
End Namespace
