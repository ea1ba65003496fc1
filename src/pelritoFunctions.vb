''' <summary>
''' Splits separator-delimited lines into fields, turns text into numbers and builds or checks file
''' and folder paths. The field readers build on each other: getCSVFieldN passes the text from
''' getCSVField to Val. The file helpers test whether a file exists first, so a missing file gives 0
''' or is skipped rather than raising.
''' </summary>
Module pelritoFunctions
    ' Field iField (from 0) of sLine split at sSep; "" when the line has fewer fields.
    Public Function getCSVField(ByVal iField As Integer, ByVal sLine As String, ByVal sSep As String) As String
        Dim aFields() As String = Split(sLine, sSep)
        If iField < aFields.Length Then Return aFields(iField)
        Return ""
    End Function

    ' Val reads "517713.179" the same in every culture; a missing field gives 0.
    Public Function getCSVFieldN(ByVal iField As Integer, ByVal sLine As String, ByVal sSep As String) As Double
        Return Val(getCSVField(iField, sLine, sSep))
    End Function

    Public Function ToInt(ByVal sText As String) As Integer
        ' Val reads only the leading number and gives 0 for text that does not start with one.
        ' CInt then rounds half to even, so "2.5" gives 2 and "3.5" gives 4.
        Return CInt(Val(sText))
    End Function

    Public Function GetTempFolder() As String
        ' Drops the trailing separator, so "/tmp/" becomes "/tmp".
        Return IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar)
    End Function

    Public Function GetMyMappingDeskTopFolder() As String
        ' The tests point HOME at a fresh folder and look for the tiles under
        ' HOME/MyMappingDeskTop.
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\MyMappingDeskTop"
    End Function

    Public Sub WriteCompleteFile(ByVal sFile As String, ByVal sText As String)
        IO.File.WriteAllText(sFile, sText)
    End Sub

    Public Function GetFileLength(ByVal sFile As String) As Long
        If IO.File.Exists(sFile) = False Then Return 0
        Return New IO.FileInfo(sFile).Length
    End Function

    Public Sub DeleteFile(ByVal sFile As String)
        If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
    End Sub
End Module
