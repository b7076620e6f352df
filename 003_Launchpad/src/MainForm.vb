''' <summary>
''' The window of application buttons: under each AppGroup's caption one button per AppButton, a
''' Search button and a status line. When a search is due it looks for the applications whose
''' path is unknown and writes what it found back into the configuration file.
''' </summary>
Public Class MainForm
    Inherits Form

    Friend Configuration As Config
    Friend Oem As OEMData
    Friend WithEvents Finder As FileFinder
    Friend ButtonPanel As New FlowLayoutPanel
    Friend WithEvents SearchButton As New Button
    Friend StatusLine As New Label
    Friend Tips As New ToolTip

    ''' <summary>
    ''' dataFolder holds config.xml and OEMData.xml; their paths are joined with a backslash, as
    ''' StatusData finds its folder by the last one.
    ''' </summary>
    Public Sub New(ByVal dataFolder As String)
        Text = "Launchpad"
        ButtonPanel.Dock = DockStyle.Fill
        ButtonPanel.FlowDirection = FlowDirection.TopDown
        ButtonPanel.AutoScroll = True
        SearchButton.Text = "Search"
        SearchButton.Dock = DockStyle.Top
        StatusLine.Dock = DockStyle.Bottom
        Controls.Add(ButtonPanel)
        Controls.Add(SearchButton)
        Controls.Add(StatusLine)

        Configuration = New Config(dataFolder & "\config.xml")
        Configuration.ReadApps()
        Oem = New OEMData(dataFolder & "\OEMData.xml")
        Finder = New FileFinder(Configuration, Oem)
        ShowButtons()
    End Sub

    Private Sub ShowButtons()
        ButtonPanel.Controls.Clear()
        For g As Integer = 0 To Configuration.Count - 1
            Dim caption As New Label
            caption.Text = Configuration(g).Caption
            caption.AutoSize = True
            Tips.SetToolTip(caption, Configuration(g).Tooltip)
            ButtonPanel.Controls.Add(caption)
            For a As Integer = 0 To Configuration(g).Count - 1
                Dim app As AppButton = Configuration(g)(a)
                Dim button As New Button
                button.Text = app.Caption
                button.AutoSize = True
                button.Tag = app
                button.Enabled = Not String.IsNullOrEmpty(app.Path)
                Tips.SetToolTip(button, app.TooltipToDisplay)
                AddHandler button.Click, AddressOf AppButton_Click
                ButtonPanel.Controls.Add(button)
            Next
        Next
    End Sub

    Private Sub AppButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim app As AppButton = CType(CType(sender, Button).Tag, AppButton)
        Try
            Process.Start(app.Path & "\" & app.Application, app.Arguments)
            ' ActivateWindow waits up to five seconds for the window, so it runs off the UI thread.
            Dim activator As New Threading.Thread(Sub() ActivateWindow(IO.Path.GetFileNameWithoutExtension(app.Application)))
            activator.IsBackground = True
            activator.Start()
        Catch ex As Exception
            Trace.Write(ex)
            MessageBox.Show(app.Caption & " could not be started: " & ex.Message, Text)
        End Try
    End Sub

    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If Configuration.NeedToSearch Then Finder.BeginSearch()
    End Sub

    Private Sub SearchButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SearchButton.Click
        Configuration.ClearSearchStatus()
        Finder.BeginSearch()
    End Sub

    ' FileFinder raises its events on the search thread.
    Private Sub Finder_SearchUpdate(ByVal location As String) Handles Finder.SearchUpdate
        BeginInvoke(New MethodInvoker(Sub() StatusLine.Text = location))
    End Sub

    Private Sub Finder_SearchComplete(ByRef apps As ArrayList) Handles Finder.SearchComplete
        Dim found As ArrayList = apps
        BeginInvoke(New MethodInvoker(Sub() ApplySearch(found)))
    End Sub

    ''' <summary>
    ''' Each application searched for keeps the first path found, if any.
    ''' </summary>
    Private Sub ApplySearch(ByVal apps As ArrayList)
        For Each app As PathlessApp In apps
            Dim button As AppButton = Configuration(app.GroupIndex)(app.AppIndex)
            button.SearchedFor = True
            If app.PotentialPaths.Count > 0 Then button.Path = CStr(app.PotentialPaths(0))
        Next
        Try
            Configuration.Save()
        Catch ex As Exception
            MessageBox.Show("The search results could not be saved: " & ex.Message, Text)
        End Try
        Oem.Save()
        ShowButtons()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Finder.StopSearching()
    End Sub
End Class
