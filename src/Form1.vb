''' <summary>
''' Reads an "X,Y,level" string from the command line, or uses a built-in default, and shows it in
''' the title bar. A one-shot timer runs the tile download after Load has returned, and a second
''' tick closes the form. The timer's Tag carries the phase, first START and then EXIT.
''' </summary>
Public Class Form1
    Dim _sXY As String
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _sXY = Command()
        If _sXY = "" Then _sXY = "517713.179,294253.468,-1"

        Me.Text = "Requesting: " & _sXY
        TimerStart.Tag = "START"
        TimerStart.Enabled = True

    End Sub

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        TimerStart.Enabled = False
        If TimerStart.Tag = "START" Then
            Dim CNTR_X As Double = getCSVFieldN(0, _sXY, ",")
            Dim CNTR_Y As Double = getCSVFieldN(1, _sXY, ",")

            Dim l As Integer
            Dim sLev As String = getCSVField(2, _sXY, ",")
            If sLev = "" Then
                FullWMSRequest(CNTR_X, CNTR_Y)
                Else
                    l = ToInt(sLev)
                    ' Rounds the level down to an even number, e.g. 5 gives Floor(2.5)=2, then 4,
                    ' since DownloadWMS only assigns a layer to even levels.
                    l = Math.Floor(l / 2)
                    l = l * 2
                    DownloadWMS(l, CNTR_X, CNTR_Y)

            End If
            lblOverlay.Text = "Complete!"
            lblRequest.Text = ""
            TimerStart.Tag = "EXIT"
            TimerStart.Enabled = True
        Else
            If TimerStart.Tag = "EXIT" Then
                Me.Close()
            End If
        End If
    End Sub
End Class
