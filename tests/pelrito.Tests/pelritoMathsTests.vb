Imports System.Collections.Generic
Imports System.IO
Imports Xunit

Public Class pelritoMathsTests
    ''' <summary>
    ''' A 10-unit line running straight up the Y axis from the origin.
    ''' </summary>
    Private ReadOnly _line As New List(Of pelritoMaths.dPT3d) From {New pelritoMaths.dPT3d(0, 0, 0), New pelritoMaths.dPT3d(0, 10, 0)}

    <Fact>
    Public Sub AChainagePastTheEndRunsOnAlongTheLastSegment()
        ' A chainage of 15 runs 5 units past the end vertex (0,10), giving (0,15), while exactly
        ' 10 gives the end vertex itself.
        Assert.Equal("0.000,15.000", pelritoMaths.CalcXYDownLine(_line, 15, 0).asXY())
        Assert.Equal("0.000,10.000", pelritoMaths.CalcXYDownLine(_line, 10, 0).asXY())
    End Sub

    <Fact>
    Public Sub APointBeforeTheStartIsMeasuredFromTheFirstVertex()
        Dim dChn, dOff As Double
        ' (-1,-3) lies before the start, so the chainage is 0 and the offset is its distance to
        ' (0,0), √(1+9)=√10.
        Assert.True(pelritoMaths.CalcChainageDownLine(_line, New pelritoMaths.dPT3d(-1, -3, 0), dChn, dOff))
        Assert.Equal(0.0, dChn)
        Assert.Equal(Math.Sqrt(10), dOff, 9)
    End Sub

    <Fact>
    Public Sub ThePostCodeNearestByEastingAndNorthingIsFound()
        Dim folder As String = "/var/tmp/backend/tests/pelrito-postcodes/"
        Directory.CreateDirectory(folder)
        ' Fields four and five of each row hold the easting and northing.
        File.WriteAllLines(folder & "BE.csv", {
            """AA1  1AA"",""AA"",""AA1.1"",""100000.5"",""100000.5"",""50.1"",""-1.2"",""FARAWAY""",
            """BE2  0HG"",""BE"",""BE15.6"",""543850.065815141"",""187179.362118749"",""51.5091120578222"",""0.112766194048212"",""BRENTFORD"""})
        ' (543860,187170) is about 13.6 from BE2 0HG (dx≈9.9, dy≈−9.4) and far from AA1 1AA, so
        ' BE2 0HG is expected.
        Assert.Equal("BE2  0HG", New clsPostCodeFinder(folder).FindPostCode(543860, 187170))
    End Sub
End Class
