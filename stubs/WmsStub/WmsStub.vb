' Stand-in for the GeoServer WMS map server that norroBex fetches its tiles from; it renders no
' map. It answers GetMap on http://localhost:PORT/geoserver/ows/wms (PORT the first argument, 8080
' when none) with a JPEG of the asked size that shows the layer and bbox asked for, and answers a
' WMS ServiceExceptionReport for an unknown layer or a bbox that is not four numbers.

Module WmsStub
    Private ReadOnly aLayers() As String = {"mmtopo_bd", "os_vml:vml_bd", "opendata"}
    Private ReadOnly oFont As New Font(FontFamily.GenericSansSerif, 24)

    Sub Main(ByVal aArgs() As String)
        Dim sPort As String = If(aArgs.Length > 0, aArgs(0), "8080")
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://localhost:" & sPort & "/geoserver/ows/wms/")
        oListener.Start()
        Console.WriteLine("WMS stand-in on http://localhost:" & sPort & "/geoserver/ows/wms")
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Dim oQuery = oContext.Request.QueryString
            Dim sLayer As String = oQuery("layers")
            Dim aBox() As String = Split(oQuery("bbox") & "", ",")
            Dim oResponse As HttpListenerResponse = oContext.Response
            If Array.IndexOf(aLayers, sLayer) < 0 Then
                SendException(oResponse, "LayerNotDefined", "Unknown layer: " & sLayer)
            ElseIf aBox.Length <> 4 OrElse Not Array.TrueForAll(aBox, Function(s) IsNumeric(s)) Then
                SendException(oResponse, "InvalidParameterValue", "bbox must be four numbers: " & oQuery("bbox"))
            Else
                Using oImage As New Bitmap(CInt(Val(oQuery("width"))), CInt(Val(oQuery("height"))))
                    Using g As Graphics = Graphics.FromImage(oImage)
                        g.Clear(Color.FromArgb(&HFF000000 Or (Join(aBox, ",").GetHashCode() And &HFFFFFF)))
                        g.DrawString(sLayer & vbCrLf & Join(aBox, vbCrLf), oFont, Brushes.Black, 10, 10)
                    End Using
                    oResponse.ContentType = "image/jpeg"
                    oImage.Save(oResponse.OutputStream, Imaging.ImageFormat.Jpeg)
                End Using
            End If
            oResponse.Close()
        Loop
    End Sub

    Private Sub SendException(ByVal oResponse As HttpListenerResponse, ByVal sCode As String, ByVal sText As String)
        Dim aBytes() As Byte = System.Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<ServiceExceptionReport version=""1.1.1""><ServiceException code=""" & sCode & """>" &
            System.Security.SecurityElement.Escape(sText) & "</ServiceException></ServiceExceptionReport>")
        oResponse.ContentType = "application/vnd.ogc.se_xml"
        oResponse.OutputStream.Write(aBytes, 0, aBytes.Length)
    End Sub
End Module
