' Plane geometry for surveying-style work: it reads and writes WKT-like POINT, LINESTRING and
' POLYGON text, measures lengths, areas and bearings, builds grids and offset lines, and tests
' points against polygons. WKTtoPTS fills a List(Of dPT3d) that most routines consume, and
' PolyLinetoWKT turns results back into text. Angles are radians measured clockwise from +Y, with
' east = sin and north = cos; GetBearing, BrgDistCalc2D, the chainage routines and RotatePoint all
' share this convention. Points are mutable reference objects, so routines that keep or alter a
' point first copy it with the dPT3d copy constructor. Polygon searches run from an index file, to
' a record file, to a ray-crossing test.
Imports System.IO
Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Class pelritoMaths
    ''' <summary>
    ''' Plain mutable 2D point; the parameterless constructor starts at the origin.
    ''' </summary>
    Public Class dPT
        Sub New(ByVal Xin As Double, ByVal Yin As Double)
            X = Xin : Y = Yin
        End Sub
        Sub New()
            X = 0 : Y = 0
        End Sub
        Public X As Double
        Public Y As Double
    End Class
    ''' <summary>
    ''' Mutable 3D point passed by reference throughout, so a caller that needs an independent point
    ''' uses the copy constructor or clone rather than sharing the instance.
    ''' </summary>
    Public Class dPT3d
        Sub New(ByVal Xin As Double, ByVal Yin As Double, ByVal Zin As Double)
            X = Xin : Y = Yin : Z = Zin
        End Sub
        Sub New()
            X = 0 : Y = 0 : Z = 0
        End Sub

        ''' <summary>
        ''' Coordinates are formatted with three decimals in the current culture, e.g. X=1.23456,
        ''' Y=2 gives "1.235,2.000".
        ''' </summary>
        Public Function asXY() As String
            Return X.ToString("0.000") & "," & Y.ToString("0.000")
        End Function
        Public Function asXYZ() As String
            Return asXY() & "," & Z.ToString("0.000")
        End Function
        Public Function asWKT() As String
            Return PTtoWKT(Me)
        End Function
        ''' <summary>
        ''' Copies the coordinates into this instance; the copy constructor relies on it.
        ''' </summary>
        Public Overloads Sub clone(ByVal dPtCopy As dPT3d)
            X = dPtCopy.X : Y = dPtCopy.Y : Z = dPtCopy.Z
        End Sub
        Sub New(ByVal dPtCopy As dPT3d)
            clone(dPtCopy)
        End Sub
        ''' <summary>
        ''' Builds the point from the first coordinate of WKT text through WKTtoPT; an unrecognised
        ''' geometry returns Nothing and the point stays at 0,0,0.
        ''' </summary>
        Sub New(ByVal sWKT As String)
            Dim newPT As dPT3d = WKTtoPT(sWKT)
            If (newPT IsNot Nothing) Then
                X = newPT.X : Y = newPT.Y : Z = newPT.Z
            End If
        End Sub
        Public X As Double
        Public Y As Double
        Public Z As Double
    End Class
    ''' <summary>
    ''' Axis-aligned box stored as lower-left and upper-right corners.
    ''' </summary>
    Public Class dRECT3d
        ''' <summary>
        ''' Corners are copied into new points, so later edits to the rectangle, such as those
        ''' GetNodeListRectangle and GetRectUnion make, never change the caller's points.
        ''' </summary>
        Sub New(ByVal pLL As dPT3d, ByVal pUR As dPT3d)
            Me.pLL = New dPT3d(pLL.X, pLL.Y, pLL.Z)
            Me.pUR = New dPT3d(pUR.X, pUR.Y, pUR.Z)
        End Sub
        Public pLL As dPT3d
        Public pUR As dPT3d
    End Class

    '***************************************************************************
    Public Shared Sub BrgDistCalc2D(ByVal e1 As Double, ByVal n1 As Double, ByVal radha As Double, ByVal hdist As Double, ByRef nE As Double, ByRef nN As Double)
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '2D version - easier because resulting N,E,A are only 2D
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        nE = e1 + Math.Sin(radha) * hdist
        ' Sine drives east and cosine drives north because the bearing is clockwise from +Y; e.g.
        ' from (0,0), radha=pi/2 and hdist=10 give nE=10, nN=0.
        nN = n1 + Math.Cos(radha) * hdist
    End Sub

    ''' <summary>
    ''' Same as BrgDistCalc2D but with the north component subtracted, so bearing 0 moves toward
    ''' smaller Y; e.g. from (5,5) with radha=0 and hdist=2 the result is (5,3).
    ''' </summary>
    Public Shared Sub pixBrgDistCalc2D(ByVal e1 As Integer, ByVal n1 As Integer, ByVal radha As Double, ByVal hdist As Double, ByRef nE As Double, ByRef nN As Double)
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '2D version - easier because resulting N,E,A are only 2D
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        nE = e1 + Math.Sin(radha) * hdist
        nN = n1 - Math.Cos(radha) * hdist
    End Sub
    ''' <summary>
    ''' Divides by degrees-per-radian, e.g. 180 gives pi and 90 gives pi/2.
    ''' </summary>
    Public Shared Function asRads(ByVal dDegs As Double) As Double
        Return dDegs / (180 / Math.PI)
    End Function
    Public Shared Function asDegs(ByVal dRads As Double) As Double
        Return dRads * (180 / Math.PI)
    End Function

    ''' <summary>
    ''' Returns the first coordinate found in the text, or Nothing when it starts with none of
    ''' POINT, LINESTRING or POLYGON.
    ''' </summary>
    Public Shared Function WKTtoPT(ByVal sGeom As String) As dPT3d
        Dim pt As New dPT3d
        If (sGeom.StartsWith("POINT")) Then
            ' Both replacements happen before splitting, e.g. "POINT(1 2 3)" becomes "1 2 3" and
            ' yields X=1, Y=2, Z=3; the prefix is stripped only when no space comes before the
            ' parenthesis.
            sGeom = sGeom.Replace("POINT(", "") : sGeom = sGeom.Replace(")", "")
            pt.X = pelritoUtils.getCSVFieldN(0, sGeom, " ") : pt.Y = pelritoUtils.getCSVFieldN(1, sGeom, " ") : pt.Z = pelritoUtils.getCSVFieldN(2, sGeom, " ")
            Return pt
        ElseIf (sGeom.StartsWith("LINESTRING") Or sGeom.StartsWith("POLYGON")) Then
            ' For lines and polygons the text after the first "(" is cut at its first comma, so
            ' only the first vertex is read.
            Dim nStart As Integer = sGeom.IndexOf("(")
            sGeom = sGeom.Substring(nStart + 1)
            sGeom = pelritoUtils.getCSVField(0, sGeom, ",")
            pt.X = pelritoUtils.getCSVFieldN(0, sGeom, " ") : pt.Y = pelritoUtils.getCSVFieldN(1, sGeom, " ") : pt.Z = pelritoUtils.getCSVFieldN(2, sGeom, " ")
            Return pt
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears dptArray first, so rejected or empty geometry leaves it empty and returns 0;
    ''' otherwise the return value is the number of vertices added.
    ''' </summary>
    Public Shared Function WKTtoPTS(ByVal sGeom As String, ByVal dptArray As List(Of dPT3d)) As Integer
        dptArray.Clear()
        If Not (sGeom.StartsWith("POLY") Or sGeom.StartsWith("LINE")) Then Return 0
        sGeom = sGeom.Replace("LINESTRING(", "")
        ' Every ")" is removed, then vertices are split on commas and coordinates on single
        ' spaces, e.g. "LINESTRING(0 0,10 0 5)" gives (0,0,0) and (10,0,5).
        sGeom = sGeom.Replace("POLYGON(", "") : sGeom = sGeom.Replace(")", "")
        If (sGeom = "") Then
            Return 0
        End If
        Dim sSplit() As String = sGeom.Split(","c)
        Dim nXs As Integer = sSplit.Length
        For nPts As Integer = 0 To nXs - 1
            Dim pt As New dPT3d
            Dim sSplit2() As String = sSplit(nPts).Split(" "c)
            pt.X = pelritoUtils.ToDouble(sSplit2(0)) : pt.Y = pelritoUtils.ToDouble(sSplit2(1))
            ' Z is optional per vertex and stays 0 when a vertex has only X and Y; X and Y are
            ' read for every vertex.
            If sSplit2.Length >= 3 Then pt.Z = pelritoUtils.ToDouble(sSplit2(2))
            dptArray.Add(pt)
        Next
        Return dptArray.Count
    End Function

    ''' <summary>
    ''' Writes all three coordinates with three decimals, so a round trip through WKTtoPT rounds
    ''' values to 0.001.
    ''' </summary>
    Public Shared Function PTtoWKT(ByVal pt As dPT3d) As String
        Dim sOut As String = "POINT(" & pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & " " & pt.Z.ToString("0.000") & ")"
        Return sOut
    End Function

    ''' <summary>
    ''' Vertices are written in list order, and a polygon's first vertex is not repeated at the end;
    ''' an empty list yields "LINESTRING()" or "POLYGON()".
    ''' </summary>
    Public Shared Function PolyLinetoWKT(ByVal pts As List(Of dPT3d), ByVal bIsPolyGon As Boolean) As String
        Dim sOut As String = "LINESTRING(" : If bIsPolyGon Then sOut = "POLYGON("
        For Each pt As dPT3d In pts
            sOut &= pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & " " & pt.Z.ToString("0.000") & ","
        Next
        ' TrimEnd drops the trailing comma left by the loop before the closing parenthesis is
        ' added.
        sOut = sOut.TrimEnd(","c) : sOut &= ")"
        Return sOut
    End Function

    ''' <summary>
    ''' Planar Euclidean distance, e.g. (0,0) to (3,4) gives 5; argument order does not matter.
    ''' </summary>
    Public Shared Function GetDist(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dx As Double = x1 - x2 : Dim dy As Double = y1 - y2
        Dim dist As Double = Math.Sqrt((dx * dx) + (dy * dy))
        Return dist
    End Function
    Public Shared Function GetDist3d(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Double
        Dim dx As Double = x1 - x2 : Dim dy As Double = y1 - y2 : Dim dz As Double = z1 - z2
        Dim dist As Double = Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz)) : Return dist
    End Function

    'bearing can start at 0 when dx=0 & dy>0
    Public Shared Function GetBearing(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        '
        Dim dx As Double = x2 - x1 : Dim dy As Double = y2 - y1
        Try
            ' Axis-aligned cases are handled first because dx/dy below has no finite value when
            ' dy=0; identical points return 0, the same as due north.
            If dx = 0.0 Then 'vertical line
                If dy = 0.0 Then
                    Return 0.0
                ElseIf dy > 0.0 Then
                    Return 0.0
                ElseIf dy < 0.0 Then
                    Return Math.PI
                End If
            End If
            If dy = 0.0 Then 'horizontal line
                If dx > 0.0 Then
                    Return Math.PI / 2
                ElseIf dx < 0.0 Then
                    Return Math.PI * 3 / 2
                End If
            End If
            ' Atan of dx/dy gives the angle from the north axis, and its absolute value is folded
            ' into a quadrant by the signs, giving a result in [0, 2pi); e.g. dx=1, dy=-1 gives
            ' pi-pi/4=3pi/4 (south-east), and dx=-1, dy=1 gives 2pi-pi/4=7pi/4.
            Dim dAngle As Double = Math.Abs(Math.Atan(dx / dy)) 'quadrant I=0 to pi/2
            If dx > 0.0 AndAlso dy < 0.0 Then dAngle = Math.PI - dAngle 'quadrant II= pi/2 to pi
            If dx < 0.0 Then
                If dy < 0.0 Then dAngle = Math.PI + dAngle 'quadrant III= pi to pi*1.5
                If dy > 0.0 Then dAngle = (Math.PI * 2) - dAngle ' quadrant IV=3pi/2 to pi*2
            End If
            Return dAngle
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Shoelace formula: sums half cross products of consecutive vertices plus the closing edge
    ''' from last to first, so the ring need not repeat its first vertex (a repeated one adds zero).
    ''' Counter-clockwise order gives a positive result, e.g. (0,0),(1,0),(1,1),(0,1) gives
    ''' 0+0.5+0.5+0=1, and clockwise gives -1. Fewer than two points give 0.
    ''' </summary>
    Public Shared Function CalcTotalArea(ByVal pts As List(Of dPT3d)) As Double
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' get signed 2d area of polygon
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim nTriArea As Double, nArea As Double = 0
        Dim nPts As Integer = pts.Count
        If nPts < 2 Then Return 0

        For pntNumber As Integer = 1 To nPts - 1
            nTriArea = ((pts(pntNumber - 1).X * pts(pntNumber).Y) - (pts(pntNumber - 1).Y * pts(pntNumber).X)) / 2
            nArea += nTriArea
        Next
        nTriArea = ((pts(nPts - 1).X * pts(0).Y) - (pts(nPts - 1).Y * pts(0).X)) / 2
        nArea += nTriArea
        Return nArea
    End Function
    ''' <summary>
    ''' Returns the unsigned area, so vertex order does not matter; text that WKTtoPTS rejects gives
    ''' 0.
    ''' </summary>
    Public Shared Function CalcTotalAreaFromWkt(ByVal sGEOM As String) As Double
        Dim pts As New List(Of dPT3d)
        WKTtoPTS(sGEOM, pts)
        Return Math.Abs(CalcTotalArea(pts))
    End Function
    ''' <summary>
    ''' Only POLYGON text adds the closing edge back to the first vertex; LINESTRING text is
    ''' measured open.
    ''' </summary>
    Public Shared Function CalcTotalLengthFromWkt(ByVal sGEOM As String) As Double
        Dim pts As New List(Of dPT3d), bClosed As Boolean
        If sGEOM.StartsWith("POLYGON") Then bClosed = True
        WKTtoPTS(sGEOM, pts)
        Return CalcTotalLength(pts, bClosed)
    End Function

    ''' <summary>
    ''' Sums segment lengths in XY only, ignoring Z; e.g. (0,0),(3,4) gives 5 open and 10 closed.
    ''' </summary>
    Public Shared Function CalcTotalLength(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As Double
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' get 2d length of polyline
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim nDist As Double = 0
        Dim nPts As Integer = pts.Count
        If nPts < 2 Then Return 0
        For pntNumber As Integer = 1 To nPts - 1
            nDist += GetDist(pts(pntNumber - 1).X, pts(pntNumber - 1).Y, pts(pntNumber).X, pts(pntNumber).Y)
        Next
        If (bClosed) Then nDist += GetDist(pts(nPts - 1).X, pts(nPts - 1).Y, pts(0).X, pts(0).Y)
        Return nDist
    End Function

    ''' <summary>
    ''' Builds one LINESTRING that starts at the first input vertex, then traces iRings concentric
    ''' circles around it at radii 0, dSpacing, 2*dSpacing and so on. Each circle has 73 points at 5
    ''' degree steps from 0 to 360 inclusive, so it ends where it began, and the next circle joins
    ''' it by a straight step north. Ring 0 has radius 0, so its 73 points all sit on the centre,
    ''' and ring points have Z=0. E.g. iRings=2, dSpacing=10 gives 1+73+73 points, with the outer
    ''' circle at radius 10.
    ''' </summary>
    Public Shared Function ConvertGeomtoGridCircles(ByVal sInitialGeom As String, ByVal iRings As Integer, ByVal dSpacing As Double) As String
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' use 1st point of poly geom to draw circles
        ' make sure readable by autocad!
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '
        Dim ptsOld As New List(Of dPT3d)
        Dim numpts As Integer = WKTtoPTS(sInitialGeom, ptsOld), ptOrigin As New dPT3d(ptsOld(0)), ptsNew As New List(Of dPT3d)
        ptsOld.Clear()
        ptsNew.Add(New dPT3d(ptOrigin)) ' ' centre point
        For multRing As Integer = 0 To iRings - 1
            Dim nRingRadius As Double = dSpacing * multRing
            For ringPoints As Integer = 0 To 360 Step 5 ' one ring this run
                '
                Dim ptOnRing As New dPT3d(0, 0, 0)
                BrgDistCalc2D(ptOrigin.X, ptOrigin.Y, asRads(ringPoints), nRingRadius, ptOnRing.X, ptOnRing.Y)
                ptsNew.Add(New dPT3d(ptOnRing))
            Next
        Next
        Return PolyLinetoWKT(ptsNew, False)
    End Function
    ''' <summary>
    ''' Returns the input unchanged if it has fewer than two vertices; otherwise draws a grid as a
    ''' single LINESTRING. Rows run along the bearing from the first vertex to the second, columns
    ''' step dSpacing to the left of that direction, and nLen=dSpacing*iCols is the grid width. The
    ''' path first traces the first, second and first vertex again, then walks each column line out
    ''' and back, then each cross line out and back, so the whole grid is one continuous stroke.
    ''' </summary>
    Public Shared Function ConvertGeomtoGrid(ByVal sInitialGeom As String, ByVal iRows As Integer, ByVal iCols As Integer, ByVal dSpacing As Double, ByVal iCentred As Integer) As String
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' rotate a 2 point input geom to align with between the first 2 points in the current set of points
        ' draw a regular grid based on the supplied spacing
        ' make sure readable by autocad!
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim ptsOld As New List(Of dPT3d), numpts As Integer, nBrg As Double, ptsNew As New List(Of dPT3d), nLen As Double
        numpts = WKTtoPTS(sInitialGeom, ptsOld)
        If numpts < 2 Then Return sInitialGeom
        nBrg = GetBearing(ptsOld(0).X, ptsOld(0).Y, ptsOld(1).X, ptsOld(1).Y)
        nLen = dSpacing * iCols
        Dim ptOffRC As New dPT3d(0, 0, 0) ' offset rows cols
        Dim ptOrigin As New dPT3d(ptsOld(0)) : ptsNew.Add(New dPT3d(ptsOld(0))) : ptsNew.Add(New dPT3d(ptsOld(1))) : ptsNew.Add(New dPT3d(ptsOld(0)))
        ' iCentred=1 moves the origin right by half the width, centring the grid on the first
        ' vertex; 2 moves it by the full width so the grid ends there; 3 swaps rows and columns
        ' and recomputes the width; any other value leaves the origin at the first vertex.
        If iCentred = 1 Then
            BrgDistCalc2D(ptOrigin.X, ptOrigin.Y, nBrg + (Math.PI / 2), nLen / 2, ptOrigin.X, ptOrigin.Y)
        ElseIf iCentred = 2 Then
            BrgDistCalc2D(ptOrigin.X, ptOrigin.Y, nBrg + (Math.PI / 2), nLen, ptOrigin.X, ptOrigin.Y)
        ElseIf iCentred = 3 Then
            Dim iTmp As Integer = iRows : iRows = iCols : iCols = iTmp : nLen = dSpacing * iCols
        End If
        ' Column iC starts dSpacing*iC to the left of the origin and steps iR*dSpacing along the
        ' bearing for iR=0..iRows, then returns to its base point; e.g. iRows=2, iCols=1,
        ' dSpacing=5 gives two columns, each with three points plus a return.
        For iC As Integer = 0 To iCols ' cols:draw verticals
            BrgDistCalc2D(ptOrigin.X, ptOrigin.Y, nBrg - (Math.PI / 2), dSpacing * iC, ptOffRC.X, ptOffRC.Y)
            Dim n1 As Double = 0, n2 As Double = 0, e1 As Double = 0, e2 As Double = 0
            For iR As Integer = 0 To iRows ' rows for every col:verticals
                BrgDistCalc2D(ptOffRC.X, ptOffRC.Y, nBrg, iR * dSpacing, n1, n2)
                ptsNew.Add(New dPT3d(n1, n2, 0))
            Next
            ptsNew.Add(New dPT3d(ptOffRC.X, ptOffRC.Y, 0))
        Next
        ' Back at the origin, each row iR=1..iRows is drawn by stepping out along the bearing,
        ' across the full width to the left, and back; the example above gives 3 + 2*4 + 1 + 3*2 =
        ' 18 vertices. Points after the first three have Z=0.
        ptsNew.Add(New dPT3d(ptOrigin.X, ptOrigin.Y, 0))
        '
        For iR As Integer = 1 To iRows ' in between each row - cols
            Dim n1 As Double = 0, n2 As Double = 0, e1 As Double = 0, e2 As Double = 0
            BrgDistCalc2D(ptOrigin.X, ptOrigin.Y, nBrg, dSpacing * iR, n1, n2)
            ptsNew.Add(New dPT3d(n1, n2, 0))
            BrgDistCalc2D(n1, n2, nBrg - (Math.PI / 2), nLen, e1, e2)
            ptsNew.Add(New dPT3d(e1, e2, 0))
            ptsNew.Add(New dPT3d(n1, n2, 0))
        Next
        Return PolyLinetoWKT(ptsNew, False)
    End Function
    ''' <summary>
    ''' Seeds the box from the first and last nodes, which the dRECT3d constructor copies so the
    ''' input stays untouched, then widens it in X and Y by every node. An empty list gives a zero
    ''' box at the origin; corner Z values come from the seed nodes and are not updated.
    ''' </summary>
    Public Shared Function GetNodeListRectangle(ByVal myNodes As List(Of dPT3d)) As dRECT3d
        '*****************************************************
        'get bounding rectangle of node list
        '*****************************************************
        If myNodes.Count < 1 Then Return New dRECT3d(New dPT3d(0, 0, 0), New dPT3d(0, 0, 0))
        Dim myRect As New dRECT3d(myNodes.First, myNodes.Last)
        For Each pt1 In myNodes
            If pt1.X < myRect.pLL.X Then myRect.pLL.X = pt1.X
            If pt1.Y < myRect.pLL.Y Then myRect.pLL.Y = pt1.Y
            If pt1.X > myRect.pUR.X Then myRect.pUR.X = pt1.X
            If pt1.Y > myRect.pUR.Y Then myRect.pUR.Y = pt1.Y
        Next
        Return myRect
    End Function

    ''' <summary>
    ''' Starts from copies of r1's corners and widens them by r2, so neither input rectangle is
    ''' altered.
    ''' </summary>
    Public Shared Function GetRectUnion(ByVal r1 As dRECT3d, ByVal r2 As dRECT3d) As dRECT3d
        '*****************************************************
        'get union from two rects
        '*****************************************************
        Dim myRect As New dRECT3d(r1.pLL, r1.pUR)
        If r2.pLL.X < myRect.pLL.X Then myRect.pLL.X = r2.pLL.X
        If r2.pLL.Y < myRect.pLL.Y Then myRect.pLL.Y = r2.pLL.Y
        If r2.pUR.X > myRect.pUR.X Then myRect.pUR.X = r2.pUR.X
        If r2.pUR.Y > myRect.pUR.Y Then myRect.pUR.Y = r2.pUR.Y
        Return myRect
    End Function

    ''' <summary>
    ''' Finds the point halfway along the open length with offset 0, e.g. (0,0),(10,0),(10,10) has
    ''' length 20 and gives (10,0).
    ''' </summary>
    Public Shared Function PolyLineMidPoint(ByVal pts As List(Of dPT3d)) As dPT3d
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' get MidPoint
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim nLen As Double = CalcTotalLength(pts, False)
        Return CalcXYDownLine(pts, nLen / 2, 0)
    End Function

    ''' <summary>
    ''' Intersects the two infinite lines through each pair of points. With elev at pi/2 its sine is
    ''' 1, so (sin1,sin2) and (sin3,sin4) are unit direction vectors in the bearing convention, and
    ''' D, their dot product, is the cosine of the angle between the lines. N1 and N2 project the
    ''' gap between start points onto each direction, rs1 and ts2 solve for the distance along each
    ''' line to the meeting point, and the two results are averaged into pipt, which must already
    ''' exist because only its X and Y are written.
    ''' </summary>
    Public Shared Function int2l(ByVal pl1a As dPT3d, ByVal pl1b As dPT3d, ByVal pl2a As dPT3d, ByVal pl2b As dPT3d, ByVal pipt As dPT3d) As Boolean
        Dim TINY As Double = 0.00001
        Dim elev1 As Double = Math.PI / 2
        Dim elev2 As Double = Math.PI / 2
        Dim ang1, ang2 As Double
        Dim sin1, sin2, sin3, sin4 As Double
        Dim rs1, ts2 As Double
        Dim ix, iy As Double
        ang1 = GetBearing(pl1a.X, pl1a.Y, pl1b.X, pl1b.Y)
        ang2 = GetBearing(pl2a.X, pl2a.Y, pl2b.X, pl2b.Y)
        sin1 = Math.Sin(elev1) * Math.Sin(ang1)
        sin2 = Math.Sin(elev1) * Math.Cos(ang1)
        sin3 = Math.Sin(elev2) * Math.Sin(ang2)
        sin4 = Math.Sin(elev2) * Math.Cos(ang2)
        Dim D As Double = (sin1 * sin3) + (sin2 * sin4)
        Dim N1 As Double = (sin1 * (pl2a.X - pl1a.X)) + (sin2 * (pl2a.Y - pl1a.Y))
        Dim N2 As Double = (sin3 * (pl1a.X - pl2a.X)) + (sin4 * (pl1a.Y - pl2a.Y))
        ' When the lines are within about 0.18 degrees of parallel or antiparallel, 1-D*D falls
        ' below 1e-5, so the function returns False and leaves pipt unchanged.
        If (1 - (D * D)) < TINY Then Return False
        rs1 = ((D * N2) + N1) / (1 - (D * D))
        ts2 = ((D * N1) + N2) / (1 - (D * D))
        ix = pl1a.X + (sin1 * rs1) : Dim ix2 As Double = pl2a.X + (sin3 * ts2)
        iy = pl1a.Y + (sin2 * rs1) : Dim iy2 As Double = pl2a.Y + (sin4 * ts2)
        pipt.X = (ix + ix2) * 0.5
        pipt.Y = (iy + iy2) * 0.5
        Return True
    End Function
    ''' <summary>
    ''' Checks only the bounding box of p1-p2, widened by 0.001 on each side; for a point already on
    ''' the line through p1 and p2, this means it lies on the segment within that tolerance.
    ''' </summary>
    Public Shared Function is_between(ByVal t As dPT3d, ByVal p1 As dPT3d, ByVal p2 As dPT3d) As Boolean
        If (t.X < (Math.Min(p1.X, p2.X) - 0.001)) Then Return False
        If (t.X > (Math.Max(p1.X, p2.X) + 0.001)) Then Return False
        If (t.Y < (Math.Min(p1.Y, p2.Y) - 0.001)) Then Return False
        If (t.Y > (Math.Max(p1.Y, p2.Y) + 0.001)) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Segment intersection: finds the crossing of the lines, then keeps it only if it lies within
    ''' both segments' boxes; pipt may already hold the crossing when a box test returns False.
    ''' </summary>
    Public Shared Function real_intersect(ByVal pl1a As dPT3d, ByVal pl1b As dPT3d, ByVal pl2a As dPT3d, ByVal pl2b As dPT3d, ByVal pipt As dPT3d) As Boolean
        If (int2l(pl1a, pl1b, pl2a, pl2b, pipt) = False) Then Return False
        If (is_between(pipt, pl2a, pl2b) = False) Then Return False
        If (is_between(pipt, pl1a, pl1b) = False) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Ray-crossing test: casts a vertical segment 10,000,000 units north from the point and counts
    ''' the polygon edges it crosses, including the closing edge from last to first vertex; an odd
    ''' count means inside. Points outside the polygon's bounding box are rejected before any
    ''' crossing test, and crossings beyond the ray's length are not counted.
    ''' </summary>
    Public Shared Function PointInActualPolygon(ByVal dPT As dPT3d, ByVal pts As List(Of dPT3d)) As Boolean
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' is this point in this poly ?
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim pl1a As New dPT3d(dPT) : Dim pl1b As New dPT3d(dPT.X, dPT.Y + 10000000, dPT.Z) : Dim pl2a As New dPT3d, pl2b As New dPT3d : Dim ptIntersect As New dPT3d
        Dim bRet As Boolean = False : Dim nNumCrosses As Integer = 0
        Dim rect1 As dRECT3d = GetNodeListRectangle(pts)
        If (dPT.X < rect1.pLL.X) Or (dPT.X > rect1.pUR.X) Or (dPT.Y < rect1.pLL.Y) Or (dPT.Y > rect1.pUR.Y) Then Return False
        For iVertexCount As Integer = 1 To pts.Count - 1
            'FOR EVERY POLYGON SEGMENT (pl2)
            pl2a = pts(iVertexCount - 1) : pl2b = pts(iVertexCount)
            If (real_intersect(pl1a, pl1b, pl2a, pl2b, ptIntersect)) Then nNumCrosses += 1
        Next
        pl2a = pts(pts.Count - 1) : pl2b = pts(0)
        If (real_intersect(pl1a, pl1b, pl2a, pl2b, ptIntersect)) Then nNumCrosses += 1
        If (pelritoUtils.isOdd(nNumCrosses)) Then bRet = True
        Return bRet
    End Function

    ''' <summary>
    ''' Scans a record file line by line and returns every line whose _GEOM polygon contains the
    ''' point, each followed by a newline; a missing file gives "". A record with _EXTENTS is first
    ''' filtered by that box, read as RECTANGLE text whose first and last vertices serve as
    ''' lower-left and upper-right, with strict inequalities. A record without _EXTENTS goes
    ''' straight to the full test when its _GEOM starts with POLY and is skipped otherwise.
    ''' </summary>
    Public Shared Function PointInPolygon(ByVal sJFL As String, ByVal dPT As dPT3d) As String
        Dim sOut As String = ""
        If Not (File.Exists(sJFL)) Then Return ""
        Dim rdr As New StreamReader(sJFL)
        While True
            Dim sLine As String = rdr.ReadLine : If sLine Is Nothing Then Exit While
            '
            'what kind of line are we dealing with ?
            '
            Dim sEXT As String = pelritoUtils.ExtractJSONfield("_EXTENTS", sLine), sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine), bRet As Boolean = False
            If (sEXT <> "") Then
                ' Renaming RECTANGLE to LINESTRING lets WKTtoPTS parse the extents, since it
                ' accepts only text starting with POLY or LINE.
                sEXT = sEXT.Replace("RECTANGLE", "LINESTRING")
                Dim pts As New List(Of dPT3d) : WKTtoPTS(sEXT, pts)
                If (dPT.X > pts.First.X And dPT.X < pts.Last.X) Then
                    If (dPT.Y > pts.First.Y And dPT.Y < pts.Last.Y) Then bRet = True
                End If
            ElseIf sGEOM.StartsWith("POLY") Then
                bRet = True
            End If
            If (bRet) Then
                Dim pts As New List(Of dPT3d) : WKTtoPTS(sGEOM, pts)
                If (PointInActualPolygon(dPT, pts)) Then sOut &= sLine & System.Environment.NewLine
            End If
        End While
        Return sOut
    End Function

    ''' <summary>
    ''' Each index line is read as name,x1,y1,x2,y2, and the comparisons treat (x1,y1) as the
    ''' top-left and (x2,y2) as the bottom-right corner; the point must lie strictly inside. For
    ''' each matching box, the record file named name plus ".JFL" in the index file's folder is
    ''' searched with PointInPolygon, and non-empty results are joined, each followed by an extra
    ''' newline. A missing index file gives "".
    ''' </summary>
    Public Shared Function PointInPolygonGroup(ByVal sINX As String, ByVal dPT As dPT3d) As String
        Dim sOut As String = ""
        If Not (File.Exists(sINX)) Then Return ""
        Dim lines As List(Of String) = pelritoUtils.ReadAllLines(sINX)
        For Each sBox As String In lines
            Dim sJFL As String = pelritoUtils.getCSVField(0, sBox, ",")
            Dim dPT1 As New dPT3d(pelritoUtils.getCSVFieldN(1, sBox, ","), pelritoUtils.getCSVFieldN(2, sBox, ","), 0)
            Dim dPT2 As New dPT3d(pelritoUtils.getCSVFieldN(3, sBox, ","), pelritoUtils.getCSVFieldN(4, sBox, ","), 0)
            If (dPT.X > dPT1.X And dPT.X < dPT2.X) Then
                If (dPT.Y > dPT2.Y And dPT.Y < dPT1.Y) Then
                    Dim sJFLPath As String = Path.GetDirectoryName(sINX) & "\" & sJFL & ".JFL"
                    Dim sRes As String = PointInPolygon(sJFLPath, dPT)
                    If (sRes <> "") Then sOut &= sRes & System.Environment.NewLine
                End If
            End If
        Next
        Return sOut
    End Function

    ''' <summary>
    ''' Projects p onto the direction from p1 to p2: dChn is the distance along that direction from
    ''' p1, and dOffset is the perpendicular distance, positive to the right of travel. p2 sets only
    ''' the bearing, so dChn can be negative or beyond p2. E.g. p1=(0,0), p2=(0,10), p=(3,4) gives
    ''' bearing 0, dChn=4, dOffset=3.
    ''' </summary>
    Public Shared Sub CalcChainageBetween2points(ByVal p As dPT3d, ByVal p1 As dPT3d, ByVal p2 As dPT3d, ByRef dChn As Double, ByRef dOffset As Double)
        Dim dEast As Double, dNorth As Double, Brg As Double, sinTheta As Double, CosTheta As Double

        dEast = p.X - p1.X : dNorth = p.Y - p1.Y
        Brg = GetBearing(p1.X, p1.Y, p2.X, p2.Y)
        sinTheta = Math.Sin(Brg) : CosTheta = Math.Cos(Brg)
        dChn = dEast * sinTheta + dNorth * CosTheta : dOffset = dEast * CosTheta - dNorth * sinTheta
    End Sub
    ''' <summary>
    ''' dChn and dOff double as scratch values in the first loop, so on a False return they hold the
    ''' last segment's projection.
    ''' </summary>
    Public Shared Function CalcChainageDownLine(ByVal pts As List(Of dPT3d), ByVal pt As dPT3d, ByRef dChn As Double, ByRef dOff As Double) As Boolean
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'given a polyline and a current point
        'return the chainage and offset from the line
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim nChn As Double, nOff As Double = 9999.9, nSegChn As Double = 0
        '
        ' first loop: offset from each segment
        '
        For nVerts As Integer = 0 To pts.Count - 2
            ' A segment's projection counts only when it falls in [0, segment length) and its
            ' absolute offset beats the best so far; nSegChn adds up earlier segment lengths, so
            ' chainage is measured from the first vertex, and the start value 9999.9 marks no
            ' segment found.
            CalcChainageBetween2points(pt, pts(nVerts), pts(nVerts + 1), dChn, dOff)
            Dim nSegLen As Double = GetDist(pts(nVerts).X, pts(nVerts).Y, pts(nVerts + 1).X, pts(nVerts + 1).Y)
            If (dChn >= 0 And dChn < nSegLen And Math.Abs(dOff) < Math.Abs(nOff)) Then
                nChn = nSegChn + dChn : nOff = dOff ' least offset
            End If
            nSegChn += nSegLen
        Next
        ' When no segment took the point, for example beyond the line's ends or outside a corner,
        ' the nearest vertex is used instead: chainage is the length up to it and the offset is an
        ' unsigned distance. Only vertices nearer than the current best, 9999.9 when no segment
        ' matched, qualify, so with none of them, or with an empty list, the function returns
        ' False.
        If (nOff > 9999) Then
            ' calc offset to closest vertex if no,offset then chn =0
            nSegChn = 0 : Dim vert = -1 ' sanity 
            For nVerts As Integer = 0 To pts.Count - 1
                Dim nDist As Double = GetDist(pt.X, pt.Y, pts(nVerts).X, pts(nVerts).Y)
                If (nDist < nOff) Then nOff = nDist : vert = nVerts
            Next
            If (vert < 0) Then Return False
            For nVerts As Integer = 1 To vert
                Dim nSegLen As Double = GetDist(pts(nVerts - 1).X, pts(nVerts - 1).Y, pts(nVerts).X, pts(nVerts).Y)
                nSegChn += nSegLen
            Next
            nChn = nSegChn : nOff = GetDist(pt.X, pt.Y, pts(vert).X, pts(vert).Y)
        End If
        dChn = nChn : dOff = nOff : Return True
    End Function
    ''' <summary>
    ''' Inverse of CalcChainageDownLine: walks the segments until the running length passes dChn,
    ''' moves the remainder along that segment's bearing, then moves dOff to its right. Needs at
    ''' least two points, and chainage before the start or past the end extrapolates along the first
    ''' or last segment. E.g. (0,0),(10,0) with dChn=4, dOff=2 gives (4,0) and then (4,-2), since
    ''' the right of eastward travel is south.
    ''' </summary>
    Public Shared Function CalcXYDownLine(ByVal pts As List(Of dPT3d), ByVal dChn As Double, ByVal dOff As Double) As dPT3d
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'given a polyline and a chainage and offset
        'return the X, Y
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim nSegChn As Double = 0, nSegLen As Double = 0, nRmdr As Double, nBrg As Double
        Dim nVerts As Integer
        Dim myPT As New dPT3d(0, 0, 0) ' centreline
        '
        ' get brg/len for relevant segment
        '
        For nVerts = 0 To pts.Count - 2
            nSegLen = GetDist(pts(nVerts).X, pts(nVerts).Y, pts(nVerts + 1).X, pts(nVerts + 1).Y)
            If ((nSegChn + nSegLen) > dChn) Then Exit For
            nSegChn += nSegLen
        Next
        ' A loop that runs to completion leaves nVerts at Count-1 and nSegChn at the whole
        ' length, so both are pulled back to the start of the last segment.
        If (nVerts > pts.Count - 2) Then nVerts = pts.Count - 2 : nSegChn -= nSegLen
        myPT.X = pts(nVerts).X
        myPT.Y = pts(nVerts).Y
        nRmdr = dChn - nSegChn : nBrg = GetBearing(pts(nVerts).X, pts(nVerts).Y, pts(nVerts + 1).X, pts(nVerts + 1).Y)
        BrgDistCalc2D(myPT.X, myPT.Y, nBrg, nRmdr, myPT.X, myPT.Y)
        BrgDistCalc2D(myPT.X, myPT.Y, nBrg + (Math.PI / 2), dOff, myPT.X, myPT.Y)
        Return myPT
    End Function
    ''' <summary>
    ''' Returns the nearest list point itself, not a copy, so changes to the result alter the list;
    ''' ties keep the earliest, and an empty list or points all 99999999 or more away give a new
    ''' point at the origin.
    ''' </summary>
    Public Shared Function FindClosestNode(ByVal pts As List(Of dPT3d), ByVal pt As dPT3d) As dPT3d
        Dim nDist As Double = 99999999, node As New dPT3d(0, 0, 0)
        For i As Integer = 0 To pts.Count - 1
            Dim dDist = GetDist(pt.X, pt.Y, pts(i).X, pts(i).Y)
            If (dDist < nDist) Then
                nDist = dDist : node = pts(i)
            End If
        Next
        Return node
    End Function

    ''' <summary>
    ''' Plain average of the vertices, not the area centroid, so a repeated closing vertex counts
    ''' twice; an empty list gives the origin.
    ''' </summary>
    Public Shared Function PolyCentre(ByVal pts As List(Of dPT3d)) As dPT3d
        Dim centre As New dPT3d(0, 0, 0)
        If pts.Count = 0 Then Return centre
        For Each pt In pts
            centre.X += pt.X : centre.Y += pt.Y : centre.Z += pt.Z
        Next
        centre.X /= pts.Count : centre.Y /= pts.Count : centre.Z /= pts.Count
        Return centre
    End Function
    ''' <summary>
    ''' Drops Z by reparsing: a POINT keeps X and Y, and other geometry keeps the text before the
    ''' first "(" as its type and rewrites each vertex as X Y with three decimals.
    ''' </summary>
    Public Shared Function To2D(ByVal sGEOM As String) As String
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'remove z coords
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim smyGEOM As String = ""
        If (sGEOM.StartsWith("POINT")) Then
            Dim pt As New dPT3d(sGEOM)
            smyGEOM = "POINT(" & pt.X & " " & pt.Y.ToString("0.000") & ")"
        Else
            Dim pts As New List(Of dPT3d) : WKTtoPTS(sGEOM, pts)
            smyGEOM = pelritoUtils.getCSVField(0, sGEOM, "(") : smyGEOM &= "("
            For Each pt As dPT3d In pts
                smyGEOM &= pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & ","
            Next
            ' Trim removes the trailing comma; when WKTtoPTS rejects the text, the list is empty
            ' and no vertices are written.
            smyGEOM = smyGEOM.Trim(","c) & ")"
        End If
        Return smyGEOM
    End Function
    ''' <summary>
    ''' When fewer than two nodes are given, it returns False with newnodes cleared; otherwise
    ''' newnodes holds the offset result and True is returned.
    ''' </summary>
    Public Shared Function ApplyOffset(ByVal nodes As List(Of dPT3d), ByVal dOffset As Double, ByVal newnodes As List(Of dPT3d)) As Boolean
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'take a list of xy's and offset the line parralel distance (+ve to right, -ve to left of travel direction)
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        newnodes.Clear() : Dim nLine As Integer = 1 : If nodes.Count < 2 Then Return False
        Dim nodeA As New dPT3d, nodeB As New dPT3d, nodeC As dPT3d, nodeD As dPT3d : Dim newLine As New List(Of dPT3d), newNodeA As dPT3d, newNodeB As dPT3d
        ' plot parrallel lines for every segment
        For nLine = 1 To nodes.Count - 1
            newLine.Clear() : nodeA = nodes(nLine - 1) : nodeB = nodes(nLine)
            Dim Brg As Double = GetBearing(nodeA.X, nodeA.Y, nodeB.X, nodeB.Y), Dist As Double = GetDist(nodeA.X, nodeA.Y, nodeB.X, nodeB.Y)
            newNodeA = New dPT3d : newNodeB = New dPT3d
            BrgDistCalc2D(nodeA.X, nodeA.Y, Brg + (Math.PI / 2), dOffset, newNodeA.X, newNodeA.Y)
            BrgDistCalc2D(nodeB.X, nodeB.Y, Brg + (Math.PI / 2), dOffset, newNodeB.X, newNodeB.Y)
            newnodes.Add(newNodeA) : newnodes.Add(newNodeB)
        Next
        ' now work out the intersections
        Dim newNodeInt As dPT3d
        nodeC = New dPT3d : nodeD = New dPT3d
        nLine = 1
        ' Compares the segment from index nLine-1 to nLine with the one from nLine+1 to nLine+2;
        ' when they cross within both, points nLine and nLine+1 are replaced by the crossing,
        ' shortening the list by one, which is why the bound is read from Count on each pass.
        While nLine <= newnodes.Count - 3
            nodeA = newnodes(nLine - 1) : nodeB = newnodes(nLine) : nodeC = newnodes(nLine + 1) : nodeD = newnodes(nLine + 2)
            newNodeInt = New dPT3d
            If (real_intersect(nodeA, nodeB, nodeC, nodeD, newNodeInt)) Then
                newnodes.RemoveAt(nLine + 1) : newnodes.RemoveAt(nLine) : newnodes.Insert(nLine, newNodeInt)
            End If
            nLine += 1
        End While
        Return True
    End Function
    ''' <summary>
    ''' Rotates clockwise by dRad about ptOrigin in XY, matching the bearing convention, e.g. (1,0)
    ''' about (0,0) by pi/2 gives (0,-1); Z is copied from pt unchanged.
    ''' </summary>
    Public Shared Function RotatePoint(ByVal pt As dPT3d, ByVal ptOrigin As dPT3d, ByVal dRad As Double) As dPT3d
        Dim ptTrans As New dPT3d(pt.X - ptOrigin.X, pt.Y - ptOrigin.Y, pt.Z - ptOrigin.Z), ptTransRot As New dPT3d()
        ptTransRot.X = Math.Cos(dRad) * ptTrans.X + Math.Sin(dRad) * ptTrans.Y
        ptTransRot.Y = Math.Cos(dRad) * ptTrans.Y - Math.Sin(dRad) * ptTrans.X
        ptTransRot.X += ptOrigin.X
        ptTransRot.Y += ptOrigin.Y
        ptTransRot.Z = pt.Z
        Return ptTransRot
    End Function

End Class
