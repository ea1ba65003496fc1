Module pelritoWMSwindow
    ' Opens Form1, which reads X,Y[,LEVEL] from the command line and fetches the tiles on its first tick.
    <STAThread()> Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub
End Module
