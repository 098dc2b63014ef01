Public Class clsPostCodeFinder
    Dim _sDataFolder As String
    Dim _sLastFile As String

    Private Function FindInSingleFile(ByVal dX As Double, ByVal dY As Double, ByVal sCSV As String, ByRef dDistance As Double) As String
        'format "BE2  0HG","BE","BE15.6","543850.065815141","187179.362118749","51.5091120578222","0.112766194048212","BRENTFORD"
        'so to check - is the dist of this coord from X,Y < best dist so far
        Dim sReturn As String = ""
        Dim readSingleFile As New System.IO.StreamReader(sCSV)
        ' Starts at -1 so the first row always wins; a file with no rows returns -1 and an empty
        ' code.
        Dim dBestDist As Double = -1
        While True
            Dim sLine As String = readSingleFile.ReadLine
            If sLine Is Nothing Then Exit While
            ' Every comma splits, so a quoted value containing a comma would shift the columns
            ' read below.
            Dim csv() As String = sLine.Split(",")
            Dim dX1 As Double = pelritoUtils.ToDouble(csv(3).Replace("""", ""))
            Dim dY1 As Double = pelritoUtils.ToDouble(csv(4).Replace("""", ""))
            Dim dDist As Double = pelritoMaths.GetDist(dX, dY, dX1, dY1)
            ' Strict less-than, so on a tie the earlier row in the file is kept.
            If dDist < dBestDist Or dBestDist = -1 Then
                dBestDist = dDist
                ' Quotes are stripped so the code is returned bare.
                sReturn = csv(0).Replace("""", "")
            End If
        End While
        readSingleFile.Close()
        dDistance = dBestDist
        Return sReturn
    End Function
    Private Function FindInAllFiles(ByVal dX As Double, ByVal dY As Double, ByRef sFoundInCSV As String) As String
        Dim sBestCode As String = ""
        Dim csvList As String() = System.IO.Directory.GetFiles(_sDataFolder, "*.csv")
        Dim dDistBest As Double
        For Each sCSVFile In csvList
            Dim dDist As Double
            Dim sThisCode As String = FindInSingleFile(dX, dY, sCSVFile, dDist)
            ' While nothing has been found yet, any file is taken, because dDistBest starts at 0.
            If sBestCode = "" Or dDist < dDistBest Then
                sBestCode = sThisCode
                dDistBest = dDist
                sFoundInCSV = sCSVFile
            End If
        Next

        Return sBestCode
    End Function
    Public Function FindPostCode(ByVal dX As Double, ByVal dY As Double) As String
        'first on last file used...
        Dim sCodeFound As String = ""
        Dim sFoundInCSV As String = ""
        Dim dDistBest As Double = 0
        'Find strategy - to speed up search, first check last file used:
        ' a) If file finds at least one with dDist<1000 then that's the new post code used
        'otherwise 2 -search all files, find best
        If _sLastFile <> "" Then
            sCodeFound = FindInSingleFile(dX, dY, _sLastFile, dDistBest)
            ' Within 1000 units the last file's answer is accepted without a sweep, and _sLastFile
            ' is kept.
            If dDistBest < 1000 Then
                Return sCodeFound
            End If
        End If
        'do a sweep of all files
        sCodeFound = FindInAllFiles(dX, dY, sFoundInCSV)
        ' The file holding the best match is remembered to speed up the next lookup.
        _sLastFile = sFoundInCSV
        Return sCodeFound
    End Function
    Public Sub New(ByVal sFolder As String)
        _sDataFolder = sFolder
    End Sub
End Class
