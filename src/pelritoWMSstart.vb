' Fetches map tiles from a WMS server around a centre coordinate and keeps a folder of JPEG tiles
' per level, with an index of their bounds. main parses "X,Y[,level]" from the command line. With
' no level, FullWMSRequest walks levels 0 to 8 in order; otherwise DownloadWMS fetches that one
' level. Each newly saved tile rebuilds Index.INX through RebuildINX and sends REDRAW through
' SendCommand, which writes the message to WMSRedraw.TXT in the temp folder.
Imports System.IO
Imports System.Net

Module pelritoWMSstart
    Private Sub SendCommand(ByVal sMsg As String)
        WriteCompleteFile(GetTempFolder() & "\WMSRedraw.TXT", sMsg)
    End Sub


    ''' <summary>
    ''' Sends REDRAW after each of levels 0 to 6 that gained tiles, and DONE only if level 8 gained
    ''' any; each level starts after the previous one has finished.
    ''' </summary>
    Public Function FullWMSRequest(ByVal CentreX As Double, ByVal CentreY As Double) As Boolean
        If DownloadWMS(0, CentreX, CentreY) > 0 Then SendCommand("REDRAW")
        If DownloadWMS(2, CentreX, CentreY) > 0 Then SendCommand("REDRAW")
        If DownloadWMS(4, CentreX, CentreY) > 0 Then SendCommand("REDRAW")

        If DownloadWMS(6, CentreX, CentreY) > 0 Then SendCommand("REDRAW")
        If DownloadWMS(8, CentreX, CentreY) > 0 Then SendCommand("DONE")
    End Function

    ''' <summary>
    ''' Rewrites Index.INX from every JPG now in the folder, not just the new ones. A name of the
    ''' form XxY gives the tile's lower-left corner, so each line is name, left X, top Y (Y plus
    ''' extent), right X, bottom Y. Names that do not split into at least two parts on "x" are
    ''' skipped.
    ''' </summary>
    Private Sub RebuildINX(ByVal sNewFolder As String, ByVal iTileExtentInM As Integer)
        Dim aImgs() As String = Directory.GetFiles(sNewFolder, "*.JPG")
        Dim sLine As String
        Dim sTileName As String
        Dim aXY() As String
        Dim X As Integer
        Dim Y As Integer
        Dim aOut As New List(Of String)

        For Each sFile As String In aImgs
            sTileName = Path.GetFileNameWithoutExtension(sFile)
            aXY = sTileName.Split("x"c)
            If aXY.Length >= 2 Then
                X = Convert.ToInt32(aXY(0))
                Y = Convert.ToInt32(aXY(1))
                sLine = Path.GetFileName(sFile) & "," & X.ToString & "," & (Y + iTileExtentInM).ToString & "," & (X + iTileExtentInM).ToString & "," & Y.ToString
                aOut.Add(sLine)

            End If

        Next

        IO.File.WriteAllLines(sNewFolder & "\Index.INX", aOut.ToArray)

    End Sub


    ''' <summary>
    ''' Downloads a 3 by 3 grid of tiles for one level and returns the number of new files saved;
    ''' tiles already on disk are not fetched again.
    ''' </summary>
    Public Function DownloadWMS(ByVal iLevel As Integer, ByVal dCenterX As Double, ByVal dCentreY As Double) As Integer
        Dim dStartX As Double
        Dim dStartY As Double
        Dim iTotal As Integer
        Dim iWidth As Integer = 0
        Dim iTileSize As Integer = 0
        Dim nTileX As Integer
        Dim nStartX As Integer
        Dim nTileY As Integer
        Dim iCount As Integer

        Dim sTileFile As String
        Dim sImage As String
        Dim iRow As Integer
        Dim iCol As Integer

        Dim sWMS As String
        Dim sFolder As String = ""
        Dim sWMSLayer As String = ""


        sWMS = ""

        ' Clamps the level to 0..8; only the even levels select a layer and a tile size in metres.
        If iLevel > 8 Then iLevel = 8
        If iLevel < 0 Then iLevel = 0

        If iLevel = 0 Then
            sWMS = My.Settings.WMSServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=mmtopo_bd&styles=&bbox="
            iWidth = 8
            iTileSize = 250
            sWMSLayer = "MasterMap Topo"

        ElseIf iLevel = 2 Then
            sWMS = My.Settings.WMSServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=os_vml:vml_bd&styles=&bbox="
            iWidth = 4
            iTileSize = 1000
            sWMSLayer = "OpenMapLocal"

        ElseIf iLevel = 4 Then
            sWMS = My.Settings.WMSServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles=&bbox="
            iWidth = 4
            iTileSize = 4000
            sWMSLayer = "OpenData VectorMap"

        ElseIf iLevel = 6 Then
            sWMS = My.Settings.WMSServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles=&bbox="
            iWidth = 4
            iTileSize = 25000
            sWMSLayer = "OpenData StrategiPlus"

        ElseIf iLevel = 8 Then
            sWMS = My.Settings.WMSServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles=&bbox="
            iWidth = 4
            iTileSize = 150000
            sWMSLayer = "OpenData Strategi"
        End If

        ' Overrides the per-level widths above, so every level fetches 3 tiles per side. The
        ' folder number is (level+2)/2, e.g. level 4 goes to WMS3-OpenData VectorMap\WMS4.
        iWidth = 3
        sFolder = GetMyMappingDeskTopFolder() & "\WMS" & ((iLevel + 2) / 2).ToString & "-" & sWMSLayer & "\WMS" & iLevel.ToString

        Dim myWebClient As New WebClient

        dStartX = dCenterX - ((iWidth * iTileSize) / 2)
        dStartY = dCentreY - ((iWidth * iTileSize) / 2)

        'must be exact multiples of the tile size
        nStartX = (Convert.ToInt32(dStartX / iTileSize) * iTileSize)
        ' Convert.ToInt32 rounds to the nearest whole number. For example, with tile size 1000 and
        ' centre X 10700, the start is 9200, 9.2 rounds to 9, and the grid starts at 9000.
        nTileY = (Convert.ToInt32(dStartY / iTileSize) * iTileSize)

        System.IO.Directory.CreateDirectory(sFolder)

        iCount = 0
        iTotal = 0
        For iRow = 0 To (iWidth - 1)
            nTileX = nStartX
            For iCol = 0 To (iWidth - 1)

                sTileFile = sFolder & "/" & nTileX.ToString & "x" & nTileY.ToString & ".JPG"
                ' The bounding box is minX,minY,maxX,maxY in EPSG:27700, covering one tile extent
                ' square, rendered at 1000 by 1000 pixels.
                sImage = sWMS & nTileX.ToString & "," & nTileY.ToString & "," & (nTileX + iTileSize).ToString & "," & (nTileY + iTileSize).ToString & "&width=1000&height=1000&srs=EPSG:27700&format=image%2Fjpeg"
                Try
                    If File.Exists(sTileFile) = False Then
                        Console.WriteLine("req " & sTileFile)
                        myWebClient.DownloadFile(sImage, sTileFile)
                        ' The index and the redraw signal are refreshed after every saved tile,
                        ' not only at the end.
                        RebuildINX(sFolder, iTileSize)
                        SendCommand("REDRAW")
                        iTotal += 1

                    End If
                    iCount += 1

                Catch ex As Exception
                    iCount += 1
                    Console.WriteLine(ex.Message)
                End Try

                ' Files under 1000 bytes are removed, so the File.Exists check lets that tile be
                ' requested again on a later run.
                If GetFileLength(sTileFile) < 1000 Then DeleteFile(sTileFile)

                nTileX += iTileSize

            Next iCol
            ' Rows advance northwards from the snapped lower Y.
            nTileY += iTileSize


        Next iRow

        If iTotal > 0 Then RebuildINX(sFolder, iTileSize)

        Return iTotal

    End Function

    Private _sXY As String

    ''' <summary>
    ''' Same parsing as Form1: a missing third field runs all levels, otherwise the level is rounded
    ''' down to even and only that level is fetched.
    ''' </summary>
    <STAThread()> Sub main()
        _sXY = Command()
        If _sXY = "" Then _sXY = "117713.179,294253.468,4"

        Dim CNTR_X As Double = getCSVFieldN(0, _sXY, ",")
        Dim CNTR_Y As Double = getCSVFieldN(1, _sXY, ",")

        Dim sLev As String = getCSVField(2, _sXY, ",")
        If sLev = "" Then
            FullWMSRequest(CNTR_X, CNTR_Y)
        Else
            Dim l As Integer
            l = ToInt(sLev)
            l = Math.Floor(l / 2)
            l = l * 2
            DownloadWMS(l, CNTR_X, CNTR_Y)
        End If
    End Sub


End Module
