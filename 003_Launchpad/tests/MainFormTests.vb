Imports System.IO
Imports System.Windows.Forms
Imports FileSearch
Imports Xunit

''' <summary>
''' Launchpad's window over a data folder of its own, as the start joins it; LOCAL_DRIVES names
''' the folder the search looks in.
''' </summary>
Public Class MainFormTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own data folder and drive
    ''' folder.
    ''' </summary>
    Private ReadOnly DataFolder As String = NewFolder()
    Private ReadOnly Drive As String = NewFolder()

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private Sub WriteData(ByVal application As String, ByVal appPath As String, ByVal arguments As String)
        ' One group holds a single button captioned Tool; the application, path and arguments vary
        ' by test.
        File.WriteAllText(DataFolder & "/config.xml", "<config><version>1.0.0</version><appGroup><caption>Tools</caption><tooltip>All tools</tooltip><appButton><application>" & application &
            "</application><hint></hint><path>" & appPath & "</path><arguments>" & arguments & "</arguments><caption>Tool</caption><tooltip>The tool</tooltip><manufacturer>Maker</manufacturer><searchedFor>False</searchedFor><currentVer>1.0</currentVer><latestVer>1.0</latestVer></appButton></appGroup></config>")
        ' Only model A's pattern fits tool_guide.pdf, the guide the first test lays under the
        ' tool's folder.
        File.WriteAllText(DataFolder & "/OEMData.xml", "<OEMData><Model><colModel>A</colModel><colTS_Guide>^tool_guide</colTS_Guide></Model><Model><colModel>B</colModel><colTS_Guide>^other_guide</colTS_Guide></Model></OEMData>")
        Environment.SetEnvironmentVariable("LOCAL_DRIVES", Drive)
    End Sub

    Private Shared Function ToolButton(ByVal form As Form) As Button
        ' Looked up afresh each time, since ShowButtons replaces the buttons after a search.
        Return form.Controls.OfType(Of FlowLayoutPanel).Single().Controls.OfType(Of Button).Single(Function(b) b.Text = "Tool")
    End Function

    ''' <summary>Lets the window handle its messages until the condition holds, for 20 seconds at most.</summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(20)
        Do Until condition() OrElse Date.Now > deadline
            ' DoEvents lets the form run, on this thread, what the search thread queued with
            ' BeginInvoke.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' Past the deadline, this assert fails the test with the condition still false.
        Assert.True(condition())
    End Sub

    <Fact>
    Public Sub StartShowsTheButtonsAndEachSearchSavesWhatItFound()
        Directory.CreateDirectory(Drive & "/apps/docs")
        File.WriteAllText(Drive & "/apps/tool.exe", "")
        File.WriteAllText(Drive & "/apps/docs/tool_guide.pdf", "")
        WriteData("tool.exe", "", "")

        Using form As New MainForm(DataFolder)
            form.Show()
            ' The path is empty before the search, so the button starts disabled.
            Assert.False(ToolButton(form).Enabled)
            Assert.Equal("The tool version 1.0", form.Tips.GetToolTip(ToolButton(form)))
            ' ApplySearch saves config.xml, then the OEM data, then rebuilds the buttons in one
            ' queued call, so once the .enc file exists, all three are done.
            WaitFor(Function() File.Exists(DataFolder & "/OEMData.xml.enc"))
            Assert.True(ToolButton(form).Enabled)
            ' The saved path is the folder found, ending in a backslash.
            Assert.EndsWith("apps\", SavedTool().Path)
            Assert.True(SavedTool().SearchedFor)
            Assert.False(New Config(DataFolder & "\config.xml").NeedToSearch)
            ' The guide found under apps/docs was written into the encrypted OEM data.
            Assert.Contains("docs\tool_guide.pdf", XmlEncryption.DecryptXml(DataFolder & "\OEMData.xml").ReadToEnd())

            ' The Search button searches again at once, and finds the application where it lies now.
            Directory.Move(Drive & "/apps", Drive & "/moved")
            ' Clicking Search clears the status and searches at once, though NeedToSearch is now
            ' false.
            form.Controls.OfType(Of Button).Single(Function(b) b.Text = "Search").PerformClick()
            WaitFor(Function() SavedTool().Path.EndsWith("moved\"))
        End Using
    End Sub

    Private Function SavedTool() As AppButton
        ' A fresh Config reads the file, so the asserts see what was saved, not the form's own
        ' objects.
        Dim saved As New Config(DataFolder & "\config.xml")
        saved.ReadApps()
        Return saved(0)(0)
    End Function

    <Fact>
    Public Sub ButtonStartsItsApplicationWithItsArguments()
        Dim output As String = DataFolder & "/started.txt"
        ' /bin/sh runs the echo; &gt; becomes > when config.xml is read, so the shell writes
        ' "started" and a newline into started.txt.
        WriteData("sh", "/bin", "-c ""echo started &gt; " & output & """")

        Using form As New MainForm(DataFolder)
            form.Show()
            ToolButton(form).PerformClick()
            WaitFor(Function() File.Exists(output) AndAlso File.ReadAllText(output) = "started" & vbLf)
        End Using
    End Sub

    <Fact>
    Public Sub ProgramWritesItsTraceThroughCustomListener()
        Directory.CreateDirectory(Drive & "/apps")
        File.WriteAllText(Drive & "/apps/tool.exe", "")
        WriteData("tool.exe", "", "")
        ' The test assembly may run from a shadow copy; Launchpad.exe.config lies in the build folder.
        Dim start As New ProcessStartInfo("mono", """" & AppDomain.CurrentDomain.BaseDirectory & "/Launchpad.exe"" """ & DataFolder & """")
        start.WorkingDirectory = DataFolder
        start.UseShellExecute = False

        Dim program As Process = Process.Start(start)
        Try
            WaitFor(Function() File.Exists(DataFolder & "/Launchpad.log") AndAlso File.ReadAllText(DataFolder & "/Launchpad.log").Contains("Ending search at"))
        Finally
            ' Killed in Finally, so the program never outlives the test, even when WaitFor fails.
            program.Kill()
        End Try
        ' (?m) lets ^ match at the start of each line of the log.
        Assert.Matches("(?m)^\d\d:\d{7}>>> \.\.\.found a path for tool\.exe in ", File.ReadAllText(DataFolder & "/Launchpad.log"))
    End Sub
End Class
