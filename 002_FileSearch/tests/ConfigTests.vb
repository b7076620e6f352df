Imports System.IO
Imports Xunit

Public Class ConfigTests
    <Fact>
    Public Sub ReadAppsReadsGroupsAndButtons()
        ' one.exe carries a hint with required set to true, while two.exe has no hint element at
        ' all.
        Dim cfg As Config = SearchTests.NewConfig(SearchTests.Button("one.exe", "<hint required=""true"">Tools</hint>"), SearchTests.Button("two.exe"))

        Assert.Equal("1.0-.0", cfg.Version)
        ' Count is the number of appGroup elements; cfg(0) is the group and cfg(0)(1) its second
        ' appButton, in file order.
        Assert.Equal(1, cfg.Count)
        Assert.Equal("Tools", cfg(0).Caption)
        Assert.Equal(2, cfg(0).Count)
        Assert.Equal("two.exe", cfg(0)(1).Application)
        Assert.Equal("Tools", cfg(0)(0).Hint)
        Assert.True(cfg(0)(0).HintRequired)
        ' A button without a hint element reads HintRequired as False.
        Assert.False(cfg(0)(1).HintRequired)
        ' TooltipToDisplay joins tooltip and currentVer, so "one.exe" and "1.0" give "one.exe
        ' version 1.0".
        Assert.Equal("one.exe version 1.0", cfg(0)(0).TooltipToDisplay)
    End Sub

    <Fact>
    Public Sub ButtonsWithoutManufacturerOrSearchedForAreRead()
        ' Dropping manufacturer from one button and searchedFor from the other must not stop
        ' ReadApps, and a missing searchedFor reads as False.
        Dim cfg As Config = SearchTests.NewConfig(
            SearchTests.Button("one.exe", "<hint required=""true"">Tools</hint>").Replace("<manufacturer>Maker</manufacturer>", ""),
            SearchTests.Button("two.exe").Replace("<searchedFor>False</searchedFor>", ""))

        Assert.True(cfg(0)(0).HintRequired)
        Assert.Equal("two.exe", cfg(0)(1).Application)
        Assert.False(cfg(0)(1).SearchedFor)
    End Sub

    <Fact>
    Public Sub SavedPathAndSearchedForReadBack()
        Dim cfg As Config = SearchTests.NewConfig(SearchTests.Button("one.exe", "<hint required=""true"">Tools &amp; more</hint>"))
        cfg(0)(0).Path = "C:\Tools"
        cfg(0)(0).SearchedFor = True
        cfg.Save()

        ' A second Config on the same file needs ReadApps before it can be indexed; the escaped
        ' &amp; coming back as one ampersand shows the saved file still parses.
        Dim reread As New Config(cfg.ConfigFilePath)
        reread.ReadApps()
        Assert.Equal("C:\Tools", reread(0)(0).Path)
        Assert.True(reread(0)(0).SearchedFor)
        Assert.True(reread(0)(0).HintRequired)
        Assert.Equal("Tools & more", reread(0)(0).Hint)
    End Sub

    <Fact>
    Public Sub SearchIsDueUntilStampedAndAgainWhenCleared()
        Dim cfg As Config = SearchTests.NewConfig(SearchTests.Button("one.exe"))
        Assert.True(cfg.NeedToSearch)

        cfg.SaveSearchStatus()
        Assert.False(New Config(cfg.ConfigFilePath).NeedToSearch)

        cfg.ClearSearchStatus()
        Assert.True(cfg.NeedToSearch)
        ' ConfigFilePath holds a backslash before config.xml; turning it into a slash lets
        ' GetDirectoryName find the folder where searchStatus.xml lay.
        Assert.False(File.Exists(Path.GetDirectoryName(cfg.ConfigFilePath.Replace("\", "/")) & "/searchStatus.xml"))

        ' A status file saved with no search time yet still takes one on the next run.
        cfg.Status.SaveStatus(False)
        Dim nextRun As New Config(cfg.ConfigFilePath)
        nextRun.SaveSearchStatus()
        Assert.False(New Config(cfg.ConfigFilePath).NeedToSearch)
    End Sub
End Class
