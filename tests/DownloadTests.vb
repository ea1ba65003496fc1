' Runs the built norroBex.exe and norroBexWindow.exe under mono as a user does, each run with HOME
' and TMPDIR in a fresh folder, against the WMS stand-in.
Public Class DownloadTests
    Implements IClassFixture(Of WmsStubServer)

    ''' <summary>
    ''' At level 0 the tiles are 250-unit squares. This point falls in the tile at 517500x294250,
    ''' and the expected tiles are the 3x3 block around it: columns 517250 to 517750 and rows 294000
    ''' to 294500.
    ''' </summary>
    Private Const sPoint As String = "517713.179,294253.468"
    Private Const sLevel0 As String = "WMS1-MasterMap Topo/WMS0"
    ''' <summary>
    ''' The names are listed in sorted order so they can be compared with the sorted output of
    ''' Tiles.
    ''' </summary>
    Private ReadOnly aLevel0Tiles() As String = {
        "517250x294000.JPG", "517250x294250.JPG", "517250x294500.JPG",
        "517500x294000.JPG", "517500x294250.JPG", "517500x294500.JPG",
        "517750x294000.JPG", "517750x294250.JPG", "517750x294500.JPG"}
    Private ReadOnly sMainExe As String
    Private ReadOnly sWindowExe As String

    Public Sub New(ByVal oServer As WmsStubServer)
        ' The fixture sets Root by walking up from the test binaries to the folder that holds
        ' norroBex.slnx.
        sMainExe = Path.Combine(oServer.Root, "src/bin/Debug/net48/norroBex.exe")
        sWindowExe = Path.Combine(oServer.Root, "window/bin/Debug/net48/norroBexWindow.exe")
    End Sub

    Private Function Run(ByVal sExe As String, ByVal sArgs As String, Optional ByVal sHome As String = Nothing) As String
        ' Each call gets a fresh home unless one is passed in. Passing sHome lets a rerun see the
        ' tiles an earlier run left behind.
        If sHome Is Nothing Then sHome = Directory.CreateTempSubdirectory().FullName
        Dim oStart As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        oStart.Environment("HOME") = sHome
        oStart.Environment("TMPDIR") = sHome
        ' Lets mono resolve paths the programs build with backslashes or in a different letter
        ' case.
        oStart.Environment("MONO_IOMAP") = "all"
        Using oRun As Process = Process.Start(oStart)
            ' WaitForExit takes milliseconds, so 60000 is one minute.
            Assert.True(oRun.WaitForExit(60000), sExe & " did not end within a minute")
            Assert.Equal(0, oRun.ExitCode)
        End Using
        Return sHome
    End Function

    Private Function Tiles(ByVal sHome As String, ByVal sFolder As String) As String()
        ' Returns bare file names in sorted order, so the result compares directly with
        ' aLevel0Tiles.
        Return Directory.GetFiles(Path.Combine(sHome, "MyMappingDeskTop", sFolder), "*.JPG").Select(AddressOf Path.GetFileName).Order().ToArray()
    End Function

    <Fact>
    Public Sub OneLevelFetchesNineTilesWritesIndexAndAsksForRedraw()
        Dim sHome As String = Run(sMainExe, sPoint & ",0")
        Assert.Equal(aLevel0Tiles, Tiles(sHome, sLevel0))
        Dim aIndex() As String = File.ReadAllLines(Path.Combine(sHome, "MyMappingDeskTop", sLevel0, "Index.INX"))
        Assert.Equal(9, aIndex.Length)
        ' Each index line holds the name, then left x, top y, right x, bottom y. For this tile
        ' 517250 + 250 = 517500 and 294000 + 250 = 294250.
        Assert.Contains("517250x294000.JPG,517250,294250,517500,294000", aIndex)
        Assert.Equal("REDRAW", File.ReadAllText(Path.Combine(sHome, "WMSRedraw.TXT")))
    End Sub

    <Fact>
    Public Sub FullRequestFillsAllFiveLevelsAndSaysDone()
        Dim sHome As String = Run(sMainExe, sPoint)
        ' The second part of each folder name steps 0, 2, 4, 6, 8, one folder per level.
        For Each sFolder As String In {sLevel0, "WMS2-OpenMapLocal/WMS2", "WMS3-OpenData VectorMap/WMS4", "WMS4-OpenData StrategiPlus/WMS6", "WMS5-OpenData Strategi/WMS8"}
            Assert.Equal(9, Tiles(sHome, sFolder).Length)
        Next
        Assert.Equal("DONE", File.ReadAllText(Path.Combine(sHome, "WMSRedraw.TXT")))
    End Sub

    ' An odd level rounds down, one above 8 stands for 8, and no argument fetches the default point.
    <Theory>
    <InlineData(sPoint & ",5", "WMS3-OpenData VectorMap/WMS4", "512000x288000.JPG")>
    <InlineData(sPoint & ",12", "WMS5-OpenData Strategi/WMS8", "300000x0.JPG")>
    <InlineData("", "WMS3-OpenData VectorMap/WMS4", "112000x288000.JPG")>
    Public Sub LevelPicksTheFolderAndTileGrid(ByVal sArgs As String, ByVal sFolder As String, ByVal sFirstTile As String)
        Dim aTiles() As String = Tiles(Run(sMainExe, sArgs), sFolder)
        Assert.Equal(9, aTiles.Length)
        Assert.Contains(sFirstTile, aTiles)
    End Sub

    <Fact>
    Public Sub RerunFetchesOnlyMissingTilesAndDropsShortOnes()
        Dim sHome As String = Run(sMainExe, sPoint & ",0")
        Dim sRedraw As String = Path.Combine(sHome, "WMSRedraw.TXT")
        ' The file is deleted so the next run can show whether anything new was written. A rerun
        ' that finds all nine tiles fetches none and writes no file.
        File.Delete(sRedraw)
        Run(sMainExe, sPoint & ",0", sHome)
        Assert.False(File.Exists(sRedraw))

        Dim sTile As String = Path.Combine(sHome, "MyMappingDeskTop", sLevel0, "517500x294250.JPG")
        Using oFile As FileStream = File.OpenWrite(sTile)
            ' Cutting the tile to 500 bytes makes it a short one. The next run deletes it and only
            ' the run after that fetches it again, at 1000 bytes or more.
            oFile.SetLength(500)
        End Using
        Run(sMainExe, sPoint & ",0", sHome)
        Assert.False(File.Exists(sTile))
        Run(sMainExe, sPoint & ",0", sHome)
        Assert.True(New FileInfo(sTile).Length >= 1000)
    End Sub

    ' A server that does not answer: every tile fails, none is left and no redraw is asked for.
    <Fact>
    Public Sub ServerFromConfigThatDoesNotAnswerLeavesNoTile()
        Dim sCopy As String = Path.Combine(Directory.CreateTempSubdirectory().FullName, "norroBex.exe")
        File.Copy(sMainExe, sCopy)
        ' The copy's config points the server at port 9, where nothing answers. The original exe
        ' and its config are left as they were.
        File.WriteAllText(sCopy & ".config", File.ReadAllText(sMainExe & ".config").Replace("http://localhost:8080", "http://localhost:9"))
        Dim sHome As String = Run(sCopy, sPoint & ",0")
        Assert.Empty(Tiles(sHome, sLevel0))
        Assert.False(File.Exists(Path.Combine(sHome, "WMSRedraw.TXT")))
    End Sub

    ' The window takes the same two paths as main: one level, or with no level all five.
    <Fact>
    Public Sub WindowFetchesTheSameTilesAndCloses()
        Assert.Equal(aLevel0Tiles, Tiles(Run(sWindowExe, sPoint & ",0"), sLevel0))
        ' Without a level the window fills all five folders and writes DONE, as main does.
        Dim sHome As String = Run(sWindowExe, sPoint)
        Assert.Equal(9, Tiles(sHome, "WMS5-OpenData Strategi/WMS8").Length)
        Assert.Equal("DONE", File.ReadAllText(Path.Combine(sHome, "WMSRedraw.TXT")))
    End Sub
End Class
