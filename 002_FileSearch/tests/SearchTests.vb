Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Searches over a folder tree named in LOCAL_DRIVES, through Config, FileFinder and OEMData as
''' Launchpad joins them.
''' </summary>
Public Class SearchTests
    ''' <summary>
    ''' Set only by OnComplete, so it stays Nothing for a search that never raises SearchComplete.
    ''' </summary>
    Private Found As ArrayList

    ''' <summary>A new data folder with a config.xml of one group holding the given appButtons.</summary>
    Friend Shared Function NewConfig(ByVal ParamArray buttons As String()) As Config
        ' The file is written with a slash, but Config gets a backslash before config.xml, the
        ' form MainForm also uses.
        Dim folder As String = NewFolder()
        File.WriteAllText(folder & "/config.xml", "<config><version>1.0.0</version><appGroup><caption>Tools</caption><tooltip>All tools</tooltip>" & String.Concat(buttons) & "</appGroup></config>")
        Dim cfg As New Config(folder & "\config.xml")
        cfg.ReadApps()
        Return cfg
    End Function

    Friend Shared Function Button(ByVal app As String, Optional ByVal extra As String = "") As String
        ' Every button has an empty path, manufacturer Maker, searchedFor False and both versions
        ' 1.0; extra, such as a hint or pathExclude, goes just before the closing tag.
        Return "<appButton><application>" & app & "</application><path></path><caption>" & app & "</caption><tooltip>" & app & "</tooltip><manufacturer>Maker</manufacturer><searchedFor>False</searchedFor><currentVer>1.0</currentVer><latestVer>1.0</latestVer>" & extra & "</appButton>"
    End Function

    Friend Shared Function NewFolder() As String
        ' A GUID in format N gives each call a fresh folder under the temp path, so tests share no
        ' files.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>A drive folder holding the given files (paths relative to it).</summary>
    Friend Shared Function NewDrive(ByVal ParamArray files As String()) As String
        Dim drive As String = NewFolder()
        For Each f As String In files
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(drive, f)))
            File.WriteAllText(Path.Combine(drive, f), "")
        Next
        Return drive
    End Function

    ''' <summary>
    ''' ByRef matches the SearchComplete signature; the handler keeps the list the finder passes.
    ''' </summary>
    Private Sub OnComplete(ByRef apps As ArrayList)
        Found = apps
    End Sub

    Private Sub Search(ByVal cfg As Config, ByVal drive As String, Optional ByVal oem As OEMData = Nothing)
        Environment.SetEnvironmentVariable("LOCAL_DRIVES", drive)
        Dim finder As New FileFinder(cfg, oem)
        AddHandler finder.SearchComplete, AddressOf OnComplete
        finder.BeginSearch()
        ' MainForm notes that FileFinder raises its events on the search thread, so once this Join
        ' returns True, Found holds whatever SearchComplete passed.
        Assert.True(finder.SearchThread.Join(20000))
    End Sub

    ''' <summary>The last folder name of each path found for the application.</summary>
    Private Function FoldersOf(ByVal app As String) As String()
        ' Single fails the test unless the application appears exactly once in Found.
        Dim entry As PathlessApp = Found.Cast(Of PathlessApp).Single(Function(a) a.Name = app)
        ' Found paths end in a backslash; trimming it and splitting on either separator leaves the
        ' last folder, e.g. ".../b/c\" gives "c".
        Return entry.PotentialPaths.Cast(Of String).Select(Function(p) p.TrimEnd("\"c).Split("/"c, "\"c).Last()).ToArray()
    End Function

    <Fact>
    Public Sub SearchReportsWhereEachPathlessApplicationLies()
        Dim cfg As Config = NewConfig(Button("one.exe"), Button("two.exe"), Button("none.exe"))
        Search(cfg, NewDrive("a/one.exe", "b/c/two.exe", "b/other.exe"))

        ' none.exe is still reported with no paths, while b/other.exe matches no button and adds
        ' no entry.
        Assert.Equal(3, Found.Count)
        Assert.Equal({"a"}, FoldersOf("one.exe"))
        Assert.Equal({"c"}, FoldersOf("two.exe"))
        Assert.Empty(FoldersOf("none.exe"))
        ' AppIndex is the button's position in its group: two.exe is second, so 1.
        Assert.Equal(1, Found.Cast(Of PathlessApp).Single(Function(a) a.Name = "two.exe").AppIndex)
    End Sub

    <Fact>
    Public Sub HintExclusionAndSystemVolumeInformationNarrowThePaths()
        Dim cfg As Config = NewConfig(
            Button("hinted.exe", "<hint>Tools</hint>"),
            Button("loose.exe", "<hint>Nowhere</hint>"),
            Button("strict.exe", "<hint required=""true"">Nowhere</hint>"),
            Button("amp.exe", "<hint required=""true"">R&amp;D</hint>"),
            Button("skip.exe", "<pathExclude>Old</pathExclude>"),
            Button("hidden.exe"))
        Search(cfg, NewDrive("A/hinted.exe", "Tools/hinted.exe", "A/loose.exe", "A/strict.exe", "R&D/amp.exe",
                             "Old/skip.exe", "New/skip.exe", "System Volume Information/x/hidden.exe"))

        ' A hint that matches a folder keeps only that path; one that matches nothing keeps all
        ' paths, unless required is true, in which case none are kept.
        Assert.Equal({"Tools"}, FoldersOf("hinted.exe"))
        Assert.Equal({"A"}, FoldersOf("loose.exe"))
        Assert.Empty(FoldersOf("strict.exe"))
        ' &amp; is read as an ampersand, so the hint matches the folder R&D.
        Assert.Equal({"R&D"}, FoldersOf("amp.exe"))
        ' pathExclude drops the Old copy, and a copy under System Volume Information is never
        ' reported.
        Assert.Equal({"New"}, FoldersOf("skip.exe"))
        Assert.Empty(FoldersOf("hidden.exe"))
    End Sub

    <Fact>
    Public Sub SaintClearsMdMlAndAShortcutKeepsItsFirstPath()
        Dim cfg As Config = NewConfig(Button("saint.exe"), Button("md_ml.exe"), Button("tool.lnk"), Button("tool.exe"))
        Search(cfg, NewDrive("s/saint.exe", "m/md_ml.exe", "a/tool.lnk", "b/c/tool.lnk", "a/tool.exe", "b/c/tool.exe"))

        Assert.Equal({"s"}, FoldersOf("saint.exe"))
        ' Once saint.exe is found, md_ml.exe gets no paths although the drive holds it.
        Assert.Empty(FoldersOf("md_ml.exe"))
        ' For a .lnk only the first path, under a, is kept, while the .exe keeps both.
        Assert.Equal({"a"}, FoldersOf("tool.lnk"))
        Assert.Equal({"a", "c"}, FoldersOf("tool.exe"))
    End Sub

    <Fact>
    Public Sub StoppedSearchRaisesNoEvent()
        Dim cfg As Config = NewConfig(Button("one.exe"))
        Environment.SetEnvironmentVariable("LOCAL_DRIVES", NewDrive("a/b/c/one.exe"))
        Dim finder As New FileFinder(cfg, Nothing)
        AddHandler finder.SearchComplete, AddressOf OnComplete
        ' Slows the search down to one folder every 200 ms, so that it is still running when stopped.
        AddHandler finder.SearchUpdate, Sub(location As String) Thread.Sleep(200)
        finder.BeginSearch()
        ' Kept before stopping, so the join below waits on the thread this search started.
        Dim searchThread As Thread = finder.SearchThread
        finder.StopSearching()

        Assert.True(searchThread.Join(5000))
        ' Found staying Nothing shows the stopped search raised no SearchComplete.
        Assert.Null(Found)
    End Sub

    <Fact>
    Public Sub SearchStartedAgainEndsTheOneThatDidNotStop()
        Environment.SetEnvironmentVariable("LOCAL_DRIVES", NewDrive("a/one.exe"))
        Dim finder As New FileFinder(NewConfig(Button("one.exe")), Nothing)
        Dim completed As Integer = 0
        AddHandler finder.SearchComplete, Sub(ByRef apps As ArrayList) Interlocked.Increment(completed)
        ' The first search hangs in its first update for longer than StopSearching waits.
        Dim hung As Boolean = False
        AddHandler finder.SearchUpdate,
            Sub(location As String)
                If Not hung AndAlso Thread.CurrentThread.Name = "SP Search Thread" Then hung = True : Thread.Sleep(3000)
            End Sub
        finder.BeginSearch()
        Dim firstThread As Thread = finder.SearchThread
        Assert.True(SpinWait.SpinUntil(Function() hung, 5000))
        finder.BeginSearch()

        ' The second search must finish, and the first must end once its sleep is over; between
        ' them SearchComplete is raised just once.
        Assert.True(finder.SearchThread.Join(20000))
        Assert.True(firstThread.Join(5000))
        Assert.Equal(1, completed)
    End Sub

    <Fact>
    Public Sub GuideMatchesAreSavedEncryptedAndReadBack()
        Dim folder As String = NewFolder()
        ' Model A's pattern ^guide_a.*\.pdf$ fits GUIDE_A_v1.pdf only if case is ignored, and
        ' guide_a.txt fails the .pdf ending; model B matches no file.
        File.WriteAllText(folder & "/OEMData.xml", "<OEMData><Model><colModel>A</colModel><colTS_Guide>^guide_a.*\.pdf$</colTS_Guide></Model><Model><colModel>B</colModel><colTS_Guide>^guide_b</colTS_Guide></Model></OEMData>")
        Dim oem As New OEMData(folder & "\OEMData.xml")
        Search(NewConfig(Button("one.exe")), NewDrive("docs/GUIDE_A_v1.pdf", "docs/guide_a.txt"), oem)
        oem.Save()

        Assert.True(File.Exists(folder & "/OEMData.xml.enc"))
        Assert.DoesNotContain("guide_a", File.ReadAllText(folder & "/OEMData.xml.enc"))
        Dim reread As New OEMData(folder & "\OEMData.xml")
        Assert.EndsWith("docs\GUIDE_A_v1.pdf", reread.ModelTable.Rows(0)("colTS_Path").ToString())
        ' Model B found no guide, so its colTS_Path stays DBNull.
        Assert.Equal(DBNull.Value, reread.ModelTable.Rows(1)("colTS_Path"))
    End Sub
End Class
