' Planar geometry helpers that treat X as easting and Y as northing, with bearings in radians
' measured clockwise from north (+Y). Geometry travels as simple WKT text or as List(Of dPT3d).
' WKTtoPTS and WKTtoPT read WKT in, and PTtoWKT and PolyLinetoWKT write it back out, while
' GetBearing and BrgDistCalc2D form the bearing/distance pair that the grid, offset, chainage and
' ring routines build on. Higher-level methods chain these: for example, PointInPolygonGroup reads
' an index file, calls PointInPolygon per listed file, which calls PointInActualPolygon, which
' uses real_intersect, int2l and is_between. No mutable state is shared; results leave through
' return values, ByRef arguments or caller-supplied lists.
Namespace pelrito
Public Class pelritoMaths

    ''' <summary>
    ''' Plain mutable 2D point; the parameterless constructor gives the origin.
    ''' </summary>
    Class dPT

        Public X As Double
        Public Y As Double

        Public Sub New(ByVal Xin As Double, ByVal Yin As Double)
            X = Xin
            Y = Yin
        End Sub

        Public Sub New()
            X = 0.0
            Y = 0.0
        End Sub
    End Class

    ''' <summary>
    ''' Mutable 3D point used by every routine here; fields are public and are often written
    ''' directly through ByRef arguments, as in BrgDistCalc2D(..., ptOut.X, ptOut.Y).
    ''' </summary>
    Class dPT3d

        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal Xin As Double, ByVal Yin As Double, ByVal Zin As Double)
            X = Xin
            Y = Yin
            Z = Zin
        End Sub

        Public Sub New()
            X = 0.0
            Y = 0.0
            Z = 0.0
        End Sub

        ''' <summary>
        ''' Text forms use ToString("0.000") for three decimals or ToString("0") for rounded whole
        ''' numbers, joined with commas.
        ''' </summary>
        Public Function asXY() As String
            Return X.ToString("0.000") & "," & Y.ToString("0.000")
        End Function

        Public Function asXYZ() As String
            Return Me.asXY & "," & Z.ToString("0.000")
        End Function

        Public Function asXYZ0dp() As String
            Return X.ToString("0") & "," & Y.ToString("0") & "," & Z.ToString("0")
        End Function

        Public Function asXY0dp() As String
            Return X.ToString("0") & "," & Y.ToString("0")
        End Function

        Public Function asWKT() As String
            Return PTtoWKT(Me)
        End Function

        ''' <summary>
        ''' Copies the three coordinates into this instance, so later edits to dPtCopy do not reach
        ''' it.
        ''' </summary>
        Public Sub clone(ByVal dPtCopy As dPT3d)
            X = dPtCopy.X
            Y = dPtCopy.Y
            Z = dPtCopy.Z
        End Sub
        Public Sub New(ByVal dPtCopy As dPT3d)
            clone(dPtCopy)
        End Sub

        ''' <summary>
        ''' Parses a WKT string through WKTtoPT; when WKTtoPT returns Nothing (an unrecognised
        ''' prefix), the point keeps its default 0,0,0 because the fields are only assigned on
        ''' success.
        ''' </summary>
        Public Sub New(ByVal sWKT As String)
            Dim nPt As dPT3d = WKTtoPT(sWKT)
            If Not (nPt Is Nothing) Then
                X = nPt.X
                Y = nPt.Y
                Z = nPt.Z
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Axis-aligned box held as lower-left and upper-right corners.
    ''' </summary>
    Class dRECT3d
        Public pLL As dPT3d
        Public pUR As dPT3d
        ''' <summary>
        ''' The corners are fresh copies, so GetNodeListRectangle and GetRectUnion can widen the box
        ''' in place without altering the points passed in.
        ''' </summary>
        Public Sub New(ByVal pLL As dPT3d, ByVal pUR As dPT3d)
            Me.pLL = New dPT3d(pLL.X, pLL.Y, pLL.Z)
            Me.pUR = New dPT3d(pUR.X, pUR.Y, pUR.Z)
        End Sub
        Public Function asXYZ() As String
            Return pLL.asXYZ & "," & pUR.asXYZ
        End Function

    End Class

    ''' <summary>
    ''' Threshold below which lengths are treated as zero by osculate and harpic.
    ''' </summary>
    Const TINY = 0.000000001

    ''' <summary>
    ''' Moves from (e1,n1) by hdist along bearing radha: the easting gains sin and the northing
    ''' gains cos, so bearing 0 goes north and PI/2 goes east. Example: from (0,0) with bearing PI/2
    ''' and distance 5 the result is (5,0).
    ''' </summary>
    Shared Sub BrgDistCalc2D(ByVal e1 As Double, ByVal n1 As Double, ByVal radha As Double, ByVal hdist As Double, ByRef nE As Double, ByRef nN As Double)
        nE = e1 + Math.Sin(radha) * hdist
        nN = n1 + Math.Cos(radha) * hdist
    End Sub
    ''' <summary>
    ''' Same as BrgDistCalc2D but for screen pixels, where Y grows downwards, so the cosine term is
    ''' subtracted. Bearing 0 moves up the screen.
    ''' </summary>
    Shared Sub pixBrgDistCalc2D(ByVal e1 As Integer, ByVal n1 As Integer, ByVal radha As Double, ByVal hdist As Double, ByRef nE As Double, ByRef nN As Double)
        nE = e1 + Math.Sin(radha) * hdist
        nN = n1 - Math.Cos(radha) * hdist
    End Sub
    ''' <summary>
    ''' 57.29577951308232 is 180/PI, so 90 degrees becomes PI/2.
    ''' </summary>
    Shared Function asRads(ByVal dDegs As Double) As Double
        Return dDegs / 57.29577951308232
    End Function
    Shared Function asDegs(ByVal dRads As Double) As Double
        Return dRads * 57.29577951308232
    End Function
    ''' <summary>
    ''' For POINT, the "POINT(" prefix and every ")" are removed and fields 0, 1 and 2 of the
    ''' space-separated remainder become X, Y and Z. For LINESTRING and POLYGON, everything up to
    ''' the first "(" is dropped and only the first comma-separated vertex is read, giving the start
    ''' vertex. Any other prefix returns Nothing.
    ''' </summary>
    Shared Function WKTtoPT(ByVal sGeom As String) As dPT3d
        Dim dPT As New dPT3d
        If sGeom.StartsWith("POINT") Then
            sGeom = sGeom.Replace("POINT(", "")
            sGeom = sGeom.Replace(")", "")
            dPT.X = pelritoUtils.getCSVFieldN(0, sGeom, " ")
            dPT.Y = pelritoUtils.getCSVFieldN(1, sGeom, " ")
            dPT.Z = pelritoUtils.getCSVFieldN(2, sGeom, " ")
            Return dPT
        ElseIf sGeom.StartsWith("LINESTRING") Or sGeom.StartsWith("POLYGON") Then
            Dim i As Integer = sGeom.IndexOf("(")
            sGeom = sGeom.Substring(i + 1)
            sGeom = pelritoUtils.getCSVField(0, sGeom, ",")

            dPT.X = pelritoUtils.getCSVFieldN(0, sGeom, " ")
            dPT.Y = pelritoUtils.getCSVFieldN(1, sGeom, " ")
            dPT.Z = pelritoUtils.getCSVFieldN(2, sGeom, " ")
            Return dPT
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills dptArray (cleared first) with every vertex and returns how many were read; an
    ''' unsupported prefix or empty body returns 0 with the list left empty.
    ''' </summary>
    Shared Function WKTtoPTS(ByVal sGeom As String, ByVal dptArray As List(Of dPT3d)) As Integer
        dptArray.Clear()

        If Not (sGeom.StartsWith("POLY") Or sGeom.StartsWith("LINE")) Then
            Return 0
        End If
        ' Removing every ")" lets the remainder be split on commas into vertices and each vertex
        ' on single spaces into coordinates.
        sGeom = sGeom.Replace("LINESTRING(", "")
        sGeom = sGeom.Replace("POLYGON(", "")
        sGeom = sGeom.Replace(")", "")
        If sGeom = "" Then
            Return 0
        End If
        Dim arrstr As String() = sGeom.Split(",")
        Dim iNum As Integer = arrstr.Length

        For i As Integer = 0 To iNum - 1 Step 1
            Dim dPT As New dPT3d
            Dim le As String() = arrstr(i).Split(" ")
            dPT.X = pelritoUtils.ToDouble(le(0))
            dPT.Y = pelritoUtils.ToDouble(le(1))
            ' Z is optional; a two-value vertex keeps the Z of 0 set by the dPT3d constructor.
            If le.Length >= 3 Then
                dPT.Z = pelritoUtils.ToDouble(le(2))
            End If
            dptArray.Add(dPT)
        Next

        Return dptArray.Count
    End Function

    ''' <summary>
    ''' Writes X Y Z with three decimals, the form WKTtoPT reads back.
    ''' </summary>
    Shared Function PTtoWKT(ByVal pt As pelrito.pelritoMaths.dPT3d) As String
        Dim sWKT As String = "POINT(" & pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & " " & pt.Z.ToString("0.000") & ")"
        Return sWKT
    End Function

    ''' <summary>
    ''' Builds one LINESTRING or POLYGON with single parentheses, vertices separated by commas. The
    ''' trailing comma is trimmed, so an empty list yields "LINESTRING()" or "POLYGON()".
    ''' </summary>
    Shared Function PolyLinetoWKT(ByVal pts As List(Of dPT3d), ByVal bIsPolyGon As Boolean) As String
        Dim sWKT As String = "LINESTRING("
        If bIsPolyGon Then
            sWKT = "POLYGON("
        End If
        For Each pt As pelrito.pelritoMaths.dPT3d In pts
            sWKT += pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & " " & pt.Z.ToString("0.000") & ","
        Next
        sWKT = sWKT.TrimEnd(",")
        sWKT += ")"
        Return sWKT
    End Function


    Shared Function GetDist(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dx As Double = x1 - x2
        Dim dy As Double = y1 - y2
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Shared Function GetDist3d(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Double
        Dim dx As Double = x1 - x2
        Dim dy As Double = y1 - y2
        Dim dz As Double = z1 - z2
        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function

    ''' <summary>
    ''' Returns the bearing from point 1 to point 2 in radians, clockwise from north, in the range 0
    ''' to under 2*PI. Axis-aligned cases are handled first so Atan never sees a zero divisor;
    ''' coincident points give 0.
    ''' </summary>
    Shared Function GetBearing(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Try
            If dx = 0 Then
                If dy = 0 Then
                    GetBearing = 0.0
                ElseIf dy > 0 Then
                    GetBearing = 0
                ElseIf dy < 0 Then
                    GetBearing = Math.PI
                End If
                Return GetBearing
            ElseIf dy = 0 Then
                If dx > 0 Then
                    GetBearing = Math.PI / 2.0
                ElseIf dx < 0 Then
                    GetBearing = 3.0 * Math.PI / 2.0
                End If
                Return GetBearing
            End If
            ' Atan of dx/dy is folded to 0..PI/2, then placed in its quadrant. Example: dx=1,
            ' dy=-1 gives PI/4, and the dx>0, dy<0 rule turns it into 3*PI/4 (135 degrees,
            ' south-east). dx=-1, dy=1 gives 2*PI-PI/4 = 7*PI/4.
            Dim dBearing As Double = Math.Abs(Math.Atan(dx / dy))
            If dx > 0 And dy < 0 Then dBearing = Math.PI - dBearing
            If dx < 0 Then
                If dy < 0 Then dBearing = Math.PI + dBearing
                If dy > 0 Then dBearing = 2.0 * Math.PI - dBearing
            End If

            Return dBearing

        Catch ex As Exception

            Return 0.0
        End Try

    End Function

    'same as Area PointCollection but uses the (new) dPT class. 
    Shared Function CalcTotalArea(ByVal pts As List(Of dPT3d)) As Double

        ' Shoelace sum of signed triangle areas, closed by the last-to-first term. Anticlockwise
        ' rings are positive: (0,0),(1,0),(1,1),(0,1) gives 0 + 0.5 + 0.5 + 0 = 1. A ring that
        ' repeats its first vertex at the end contributes a zero closing term, so either form
        ' gives the same area. Fewer than two points give 0.
        Dim iLength As Integer = pts.Count
        Dim dArea As Double = 0.0
        If iLength < 2 Then
            Return 0.0
        End If

        For i As Integer = 1 To iLength - 1 Step 1
            Dim dThisArea As Double = (pts(i - 1).X * pts(i).Y - pts(i - 1).Y * pts(i).X) / 2.0
            dArea = dArea + dThisArea
        Next i
        Dim dEndArea As Double = (pts(iLength - 1).X * pts(0).Y - pts(iLength - 1).Y * pts(0).X) / 2.0
        dArea = dArea + dEndArea
        Return dArea
    End Function

    Shared Function CalcTotalAreaFromWkt(ByVal sGEOM As String) As Double
        Dim pts As New List(Of pelritoMaths.dPT3d)
        WKTtoPTS(sGEOM, pts)
        ' The signed shoelace value is stored in the function name and then made positive, so the
        ' result does not depend on vertex order.
        CalcTotalAreaFromWkt = CalcTotalArea(pts)
        Return Math.Abs(CalcTotalAreaFromWkt)
    End Function

    Shared Function CalcTotalLengthFromWkt(ByVal sGEOM As String) As Double
        Dim bClosed As Boolean
        Dim pts As New List(Of pelritoMaths.dPT3d)
        ' Only POLYGON text adds the closing segment from the last vertex back to the first;
        ' LINESTRING is measured open.
        If sGEOM.StartsWith("POLYGON") Then
            bClosed = True
        End If
        WKTtoPTS(sGEOM, pts)
        CalcTotalLengthFromWkt = CalcTotalLength(pts, bClosed)

    End Function

    ''' <summary>
    ''' Sums 2D segment lengths (Z is ignored); fewer than two points give 0.
    ''' </summary>
    Shared Function CalcTotalLength(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As Double

        Dim dTotal As Double = 0.0
        Dim iLength As Integer = pts.Count
        If iLength < 2 Then
            Return 0.0
        End If
        For i As Integer = 1 To iLength - 1 Step 1
            dTotal += GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
        Next
        If bClosed Then
            dTotal += GetDist(pts(iLength - 1).X, pts(iLength - 1).Y, pts(0).X, pts(0).Y)
        End If
        Return dTotal
    End Function

    ''' <summary>
    ''' Produces one LINESTRING of concentric rings around a centre: the POINT itself, or the first
    ''' vertex of a line or polygon. Each ring visits bearings 0 to 360 in 5-degree steps, which is
    ''' 73 points, with the first and last coinciding. Example: iRings=2 and dSpacing=10 give 73
    ''' points at radius 10 then 73 at radius 20, plus the centre at the start for non-point input,
    ''' so 147 vertices.
    ''' </summary>
    Shared Function ConvertGeomtoGridCircles(ByVal sInitialGeom As String, ByVal iRings As Integer, ByVal dSpacing As Double) As String
        Dim pt As pelritoMaths.dPT3d
        Dim bIsPolYGon As Boolean = True

        Dim pts As New List(Of pelritoMaths.dPT3d)

        If sInitialGeom.StartsWith("POINT") Then
            pt = New pelritoMaths.dPT3d(sInitialGeom)
            bIsPolYGon = False
        Else
            ' For non-point input pts(0) needs at least one parsed vertex; an empty result makes
            ' the index access throw.
            Dim ipos As Integer = WKTtoPTS(sInitialGeom, pts)
            pt = New pelritoMaths.dPT3d(pts(0))
            bIsPolYGon = True
        End If
        'at this point pt is the Centre, and pts are the orginal polygon points

        Dim nrings As New List(Of pelritoMaths.dPT3d)
        ' The original vertices are no longer needed once the centre is copied; only nrings is
        ' written out.
        pts.Clear()

        If bIsPolYGon Then
            nrings.Add(New pelritoMaths.dPT3d(pt))
        End If

        For r = 1 To iRings Step 1
            Dim radius As Double = dSpacing * r
            For b = 0 To 360 Step 5
                Dim ptOut As New pelritoMaths.dPT3d(0.0, 0.0, 0.0)
                BrgDistCalc2D(pt.X, pt.Y, pelritoMaths.asRads(b), radius, ptOut.X, ptOut.Y)
                nrings.Add(New pelritoMaths.dPT3d(ptOut))
            Next
        Next
        Return PolyLinetoWKT(nrings, False)
    End Function

    ''' <summary>
    ''' Builds a rectangular grid as one LINESTRING aligned to the bearing from the first to the
    ''' second vertex. Rows run along that bearing and columns step off to the left of it (bearing
    ''' minus PI/2). Input with no vertices is returned unchanged.
    ''' </summary>
    Shared Function ConvertGeomtoGrid(ByVal sInitialGeom As String, ByVal iRows As Integer, ByVal iCols As Integer, ByVal dSpacing As Double, ByVal iCentred As Integer) As String

        Dim pts As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)
        Dim newpts As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)

        Dim ipos As Integer = WKTtoPTS(sInitialGeom, pts)
        If ipos = 0 Then
            Return sInitialGeom
        ElseIf ipos = 1 Then
            ' A single vertex gets a partner 100 units north, so the grid bearing becomes 0.
            pts.Add(New pelritoMaths.dPT3d(pts.First.X, pts.First.Y + 100, pts.First.Z))
        End If

        Dim dGridBearing As Double = GetBearing(pts(0).X, pts(0).Y, pts(1).X, pts(1).Y)

        ' Total width across the columns, used both for centring and for the length of each row
        ' line.
        Dim dOffset2ndAxis As Double = dSpacing * iCols

        Dim dxy As New pelritoMaths.dPT3d(0.0, 0.0, 0.0)
        Dim dRowStart As New pelritoMaths.dPT3d(pts(0))
        ' The output opens with the baseline p0, p1 and back to p0 before the grid itself.
        newpts.Add(New pelritoMaths.dPT3d(pts(0)))
        newpts.Add(New pelritoMaths.dPT3d(pts(1)))
        newpts.Add(New pelritoMaths.dPT3d(pts(0)))
        If iCentred = 1 Then ' it's centred so we have to move it accroding to the rows and Cols
            'The centre Cell of a grid of:
            'R=2, C=2 will be at the start point
            'R=3, C=2 ?? this is starting from the middle of the bottom/first row;  The Coordinate 0,0 will be (approx) 1/2 a cell length from the bottom line.
            'R=2, C=3 ?? is starting from the centre of the first (left) column; The Coordinate 0,0 will be (approx) 1/2 a cell length from the left edge.
            'R=3, C=3 is starting at the centre spot; Coordinate 0,0
            BrgDistCalc2D(dRowStart.X, dRowStart.Y, dGridBearing + (Math.PI / 2), dOffset2ndAxis / 2, dRowStart.X, dRowStart.Y) 'First Move sideways 1/2 the extent
        ElseIf iCentred = 2 Then
            'The centre (1/3 and 2/3 point) Cell of a grid of:
            'R=2, C=2 will be over at between the start and the end
            'R=3, C=2 ?? this is starting from the end of the first row;  The Coordinate 0,0 will be (approx) 1 cell length from the bottom.
            'R=2, C=3 ?? is starting from the second column ; The Coordinate 0,0 will be (approx) 1 cell length  from the left edge.
            'R=3, C=3 is starting next col along, end of row one and will Cooord 0,0 will be 1 cell from the left edge and the bottom
            BrgDistCalc2D(dRowStart.X, dRowStart.Y, dGridBearing + (Math.PI / 2), dOffset2ndAxis, dRowStart.X, dRowStart.Y)
        ElseIf iCentred = 3 Then
            ' Mode 3 swaps the row and column counts and recomputes the width from the new column
            ' count, so the grid is laid out transposed from the same start point.
            Dim iTemp As Integer = iRows
            iRows = iCols
            iCols = iTemp
            dOffset2ndAxis = dSpacing * iCols
        End If
        'We currently have the corrected starting point to build along
        For dCol As Integer = 0 To iCols Step 1
            ' Each column line starts on the row-0 line, dSpacing*dCol to the left of the start,
            ' runs out along the grid bearing through every row and returns to its base. The hop
            ' from one column base to the next therefore also traces the row-0 line.
            BrgDistCalc2D(dRowStart.X, dRowStart.Y, dGridBearing - (Math.PI / 2), dSpacing * dCol, dxy.X, dxy.Y)
            Dim px As Double = 0.0
            Dim py As Double = 0.0
            Dim pxnext As Double = 0.0
            Dim pynext As Double = 0.0
            For dRow As Integer = 0 To iRows Step 1
                BrgDistCalc2D(dxy.X, dxy.Y, dGridBearing, dRow * dSpacing, px, py)
                newpts.Add(New pelritoMaths.dPT3d(px, py, 0))
            Next
            newpts.Add(New pelritoMaths.dPT3d(dxy.X, dxy.Y, 0))
        Next

        ' Rows 1..iRows are drawn as out-and-back spokes from the start's column edge across the
        ' full width. Example: iRows=2, iCols=3 gives 3 opening points, 4 columns of 4 points each
        ' and 1+2*3 row points, which is 26 vertices.
        newpts.Add(New pelritoMaths.dPT3d(dRowStart.X, dRowStart.Y, 0))
        For dRow As Integer = 1 To iRows Step 1
            Dim px As Double = 0.0
            Dim py As Double = 0.0
            Dim pxnext As Double = 0.0
            Dim pynext As Double = 0.0

            BrgDistCalc2D(dRowStart.X, dRowStart.Y, dGridBearing, dSpacing * dRow, px, py)
            newpts.Add(New pelritoMaths.dPT3d(px, py, 0))

            BrgDistCalc2D(px, py, dGridBearing - (Math.PI / 2), dOffset2ndAxis, pxnext, pynext)
            newpts.Add(New pelritoMaths.dPT3d(pxnext, pynext, 0))
            newpts.Add(New pelritoMaths.dPT3d(px, py, 0))
        Next

        Return PolyLinetoWKT(newpts, False)
    End Function


    ''' <summary>
    ''' Widens the box from copies of the first and last nodes over every node, in X and Y only; Z
    ''' of the corners stays that of the first and last node. An empty list gives a zero box at the
    ''' origin.
    ''' </summary>
    Shared Function GetNodeListRectangle(ByVal myNodes As List(Of pelritoMaths.dPT3d)) As pelritoMaths.dRECT3d
        If myNodes.Count < 1 Then
            Return New pelritoMaths.dRECT3d(New pelritoMaths.dPT3d(0, 0, 0), New pelritoMaths.dPT3d(0, 0, 0))
        End If

        Dim rect As pelritoMaths.dRECT3d = New pelritoMaths.dRECT3d(myNodes.First, myNodes.Last)
        For Each ptn As pelritoMaths.dPT3d In myNodes
            If ptn.X < rect.pLL.X Then rect.pLL.X = ptn.X
            If ptn.Y < rect.pLL.Y Then rect.pLL.Y = ptn.Y
            If ptn.X > rect.pUR.X Then rect.pUR.X = ptn.X
            If ptn.Y > rect.pUR.Y Then rect.pUR.Y = ptn.Y
        Next
        Return rect
    End Function

    ''' <summary>
    ''' Starts from a copy of r1, so neither input is modified; only X and Y are compared.
    ''' </summary>
    Shared Function GetRectUnion(ByVal r1 As pelritoMaths.dRECT3d, ByVal r2 As pelritoMaths.dRECT3d) As pelritoMaths.dRECT3d
        Dim rr As New pelritoMaths.dRECT3d(r1.pLL, r1.pUR)
        If r2.pLL.X < rr.pLL.X Then rr.pLL.X = r2.pLL.X
        If r2.pLL.Y < rr.pLL.Y Then rr.pLL.Y = r2.pLL.Y
        If r2.pUR.X > rr.pUR.X Then rr.pUR.X = r2.pUR.X
        If r2.pUR.Y > rr.pUR.Y Then rr.pUR.Y = r2.pUR.Y
        Return rr
    End Function

    ''' <summary>
    ''' Finds the point halfway along the open length. Needs at least two points, since
    ''' CalcXYDownLine reads pts(i+1).
    ''' </summary>
    Shared Function PolyLineMidPoint(ByVal pts As List(Of pelritoMaths.dPT3d)) As pelritoMaths.dPT3d
        Dim dChainage As Double = CalcTotalLength(pts, False)
        Dim pX As New pelritoMaths.dPT3d(0, 0, 0)
        pX = CalcXYDownLine(pts, dChainage / 2, 0)
        Return pX
    End Function

    'returns intersect (if any) of two vectors
    Shared Function int2l(ByVal pl1a As pelritoMaths.dPT3d, ByVal pl1b As pelritoMaths.dPT3d, ByVal pl2a As pelritoMaths.dPT3d, ByVal pl2b As pelritoMaths.dPT3d, ByVal pipt As pelritoMaths.dPT3d) As Boolean
        'modified to work with dPT
        Dim dTem As Double
        Dim dBra As Double
        Dim dX As Double
        Dim dY As Double
        Dim dC As Double
        Dim dS As Double
        Dim dD As Double

        Dim dTol As Double = 0.00001
        Dim d270 As Double = Math.PI * 0.5
        Dim d90 As Double = Math.PI * 0.5

        dBra = GetBearing(pl1a.X, pl1a.Y, pl1b.X, pl1b.Y)
        dTem = GetBearing(pl2a.X, pl2a.Y, pl2b.X, pl2b.Y)

        dX = Math.Sin(d270) * Math.Sin(dBra)
        dY = Math.Sin(d270) * Math.Cos(dBra)
        dC = Math.Sin(d90) * Math.Sin(dTem)
        dS = Math.Sin(d90) * Math.Cos(dTem)
        dD = dX * dC + dY * dS

        ' dra and drb project the vector between the two start points onto each line's direction.
        ' The closest-approach parameters a and b come from the two normal equations a = b*dD +
        ' dra and b = a*dD + drb.
        Dim dra As Double = dX * (pl2a.X - pl1a.X) + dY * (pl2a.Y - pl1a.Y)
        Dim drb As Double = dC * (pl1a.X - pl2a.X) + dS * (pl1a.Y - pl2a.Y)

        ' 1 - dD*dD is the squared sine of the angle between the lines, so lines within about 0.18
        ' degrees of parallel (sine about 0.0032) return False and leave pipt untouched.
        If 1.0 - dD * dD < dTol Then Return False 'parallel lines

        Dim a As Double = (dD * drb + dra) / (1.0 - dD * dD)
        Dim b As Double = (dD * dra + drb) / (1.0 - dD * dD)

        Dim ax As Double = pl1a.X + dX * a
        Dim bx As Double = pl2a.X + dC * b
        ' In 2D the two closest points coincide, so averaging them gives the crossing point and
        ' absorbs rounding differences.
        pipt.X = (ax + bx) * 0.5 'mid point X3d bisect
        ax = pl1a.Y + dY * a
        bx = pl2a.Y + dS * b
        pipt.Y = (ax + bx) * 0.5
        Return True
    End Function

    'tests if a point (x,y) lies between the bounding box of two points
    Shared Function is_between(ByVal t As pelritoMaths.dPT3d, ByVal p1 As pelritoMaths.dPT3d, ByVal p2 As pelritoMaths.dPT3d) As Boolean
        ' The 0.001 margin keeps points on horizontal or vertical segments, whose box has zero
        ' width, from being rejected by rounding.
        Dim fudge As Double = 0.001
        If t.X < Math.Min(p1.X, p2.X) - fudge Then Return False
        If t.X > Math.Max(p1.X, p2.X) + fudge Then Return False
        If t.Y < Math.Min(p1.Y, p2.Y) - fudge Then Return False
        If t.Y > Math.Max(p1.Y, p2.Y) + fudge Then Return False
        Return True
    End Function

    'tests if the point of intersection between 2 planer segments exists at all
    'within the bounding box of both line segments. Avoids calling is_between
    ' and int2l separately (improved class)

    Shared Function real_intersect(ByVal pl1a As pelritoMaths.dPT3d, ByVal pl1b As pelritoMaths.dPT3d, ByVal pl2a As pelritoMaths.dPT3d, ByVal pl2b As pelritoMaths.dPT3d, ByVal pipt As pelritoMaths.dPT3d) As Boolean
        ' A crossing of the infinite lines counts only if it lies within the bounding boxes of
        ' both segments. pipt is still overwritten when int2l succeeds but a box test then fails.
        If Not int2l(pl1a, pl1b, pl2a, pl2b, pipt) Then Return False
        If Not is_between(pipt, pl2a, pl2b) Then Return False
        If Not is_between(pipt, pl1a, pl1b) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Ray-crossing test: a vertical ray runs upward from the point and each edge it crosses,
    ''' including the closing edge from the last vertex to the first, is counted. pelritoUtils.isOdd
    ''' on the count decides the result.
    ''' </summary>
    Shared Function PointInActualPolygon(ByVal dPT As pelritoMaths.dPT3d, ByVal pts As List(Of pelritoMaths.dPT3d)) As Boolean
        'adapted to work with DataTypes in pelritoMaths
        Dim mypt As New pelritoMaths.dPT3d(dPT)
        ' The ray ends 10,000,000 units north, so only edges within that distance above the point
        ' can be counted.
        Dim point2 As New pelritoMaths.dPT3d(dPT.X, dPT.Y + 10000000.0, dPT.Z)
        Dim hitCount As Integer = 0
        Dim pt1 As New pelritoMaths.dPT3d
        Dim pt2 As New pelritoMaths.dPT3d
        Dim pint = New pelritoMaths.dPT3d
        Dim bReturn As Boolean = False

        ' Points outside the vertex bounding box are rejected before any edges are tested.
        Dim prect As pelritoMaths.dRECT3d = GetNodeListRectangle(pts)
        If dPT.X < prect.pLL.X Then Return False
        If dPT.X > prect.pUR.X Then Return False
        If dPT.Y < prect.pLL.Y Then Return False
        If dPT.Y > prect.pUR.Y Then Return False

        hitCount = 0
        For i As Integer = 1 To pts.Count - 1
            pt1 = pts(i - 1)
            pt2 = pts(i)

            If real_intersect(mypt, point2, pt1, pt2, pint) Then
                hitCount += 1
            End If
        Next i

        pt1 = pts(pts.Count - 1)
        pt2 = pts(0)

        If real_intersect(mypt, point2, pt1, pt2, pint) Then
            hitCount += 1
        End If

        If pelritoUtils.isOdd(hitCount) Then bReturn = True

        Return bReturn

    End Function

    ''' <summary>
    ''' Scans a text file one JSON record per line and returns every line whose _GEOM contains the
    ''' point, each followed by a newline; a missing file gives "".
    ''' </summary>
    Shared Function PointInPolygon(ByVal sJFL As String, ByVal dPT As pelritoMaths.dPT3d) As String
        'tests whether dPT lies in the polygons listed in sJFL (a JFL as exported by SketchTo)
        'not checking _PATH

        Dim sMatches As String = ""
        If Not System.IO.File.Exists(sJFL) Then
            Return ""
        End If

        Using sr As New System.IO.StreamReader(sJFL)
            While True

                Dim sLine As String = sr.ReadLine()

                If sLine Is Nothing Then
                    Exit While
                End If

                Dim sExtent As String = pelritoUtils.ExtractJSONfield("_EXTENTS", sLine)
                Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)

                Dim bShouldTestInThis As Boolean = False
                ' When _EXTENTS is present, its RECTANGLE text is read as a LINESTRING whose first
                ' and last vertices are taken as the minimum and maximum corners. The point must
                ' lie strictly inside them before the geometry is tested, whatever its type.
                ' Without extents, only geometries starting with POLY are tested.
                If Not (sExtent = "") Then
                    sExtent = sExtent.Replace("RECTANGLE", "LINESTRING")
                    Dim dpts As New List(Of pelritoMaths.dPT3d)
                    WKTtoPTS(sExtent, dpts)
                    If dPT.X > dpts.First.X And dPT.X < dpts.Last.X Then
                        If dPT.Y > dpts.First.Y And dPT.Y < dpts.Last.Y Then
                            'its inside the extent
                            bShouldTestInThis = True
                        End If
                    End If
                ElseIf sGEOM.StartsWith("POLY") Then
                    bShouldTestInThis = True
                End If


                If bShouldTestInThis Then
                    Dim pts As New List(Of pelritoMaths.dPT3d)
                    WKTtoPTS(sGEOM, pts)
                    If PointInActualPolygon(dPT, pts) Then
                        sMatches += sLine & System.Environment.NewLine
                    End If
                End If
            End While
        End Using
        Return sMatches
    End Function

    ''' <summary>
    ''' Each index line holds a file name and four numbers. X must lie strictly between fields 1 and
    ''' 3, and Y strictly above field 4 and below field 2, before the file of that name with ".JFL"
    ''' in the index's folder is scanned by PointInPolygon.
    ''' </summary>
    Shared Function PointInPolygonGroup(ByVal sINX As String, ByVal dPT As pelritoMaths.dPT3d) As String
        'tests whether dPT lies in the polygons listed in the JFLs listed in sINX (an INX as exported by SketchTo)
        'not checking _PATH

        Dim sMatches As String = ""
        If Not System.IO.File.Exists(sINX) Then
            Return ""
        End If

        'read in the INX file and test each range to see if teh point is iin it
        Dim lsIn As List(Of String) = pelritoUtils.ReadAllLines(sINX)
        For Each sInLine As String In lsIn
            Dim sJFLName As String = pelritoUtils.getCSVField(0, sInLine, ",")
            Dim pMin As New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(1, sInLine, ","), pelritoUtils.getCSVFieldN(2, sInLine, ","), 0.0)
            Dim pMax As New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(3, sInLine, ","), pelritoUtils.getCSVFieldN(4, sInLine, ","), 0.0)

            If dPT.X > pMin.X And dPT.X < pMax.X Then
                If dPT.Y > pMax.Y And dPT.Y < pMin.Y Then
                    'within this extent
                    Dim sJFLPath As String = System.IO.Path.GetDirectoryName(sINX) & "\" & sJFLName & ".JFL"
                    Dim sMatchHere As String = PointInPolygon(sJFLPath, dPT)
                    If Not (sMatchHere = "") Then
                        ' Each file's block of matches already ends with a newline, so the extra
                        ' one leaves a blank line between files.
                        sMatches += sMatchHere + System.Environment.NewLine
                    End If
                End If
            End If

        Next


        Return sMatches
    End Function

    ''' <summary>
    ''' Projects p onto the direction p1 to p2. dChn is the distance along it from p1 (negative
    ''' before p1, unbounded past p2) and dOffset is the perpendicular distance, positive to the
    ''' right. Example: for a line heading north from the origin, p=(1,5) gives dChn 5 and dOffset
    ''' 1.
    ''' </summary>
    Shared Sub CalcChainageBetween2points(ByVal p As dPT3d, ByVal p1 As dPT3d, ByVal p2 As dPT3d, ByRef dChn As Double, ByRef dOffset As Double)
        'given two points Pa Pb and a point P returns the chaingae and True and false offset of Point from the Line Pa Pb

        Dim a As Double

        Dim dPaPX As Double = p.X - p1.X
        Dim dPaPY As Double = p.Y - p1.Y

        'bearing of Pa Pb
        a = pelritoMaths.GetBearing(p1.X, p1.Y, p2.X, p2.Y)
        Dim dsinA As Double = Math.Sin(a)
        Dim dcosA As Double = Math.Cos(a)

        dChn = dPaPX * dsinA + dPaPY * dcosA
        dOffset = dPaPX * dcosA - dPaPY * dsinA

    End Sub

    ''' <summary>
    ''' Picks, among the segments whose projection falls in [0, segment length), the one with the
    ''' smallest absolute offset, and adds the lengths of the segments before it. Example: for
    ''' (0,0),(10,0),(10,10) and pt (12,5), the first segment projects to 12 and is skipped; the
    ''' second gives 5 along and offset 2, so dChn=15 and dOff=2.
    ''' </summary>
    Shared Function CalcChainageDownLine(ByVal pts As List(Of dPT3d), ByVal pt As dPT3d, ByRef dChn As Double, ByRef dOff As Double) As Boolean

        Dim dBestChn As Double
        Dim dBestOffset As Double = 9999.9
        Dim dChnageSoFar As Double = 0.0
        Dim dSegLen As Double
        For i = 0 To pts.Count - 2
            CalcChainageBetween2points(pt, pts(i), pts(i + 1), dChn, dOff)
            dSegLen = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)

            If dChn >= 0 And dChn < dSegLen Then 'could it be this segment ?
                If Math.Abs(dOff) < Math.Abs(dBestOffset) Then
                    dBestChn = dChnageSoFar + dChn
                    dBestOffset = dOff
                End If
            End If
            dChnageSoFar += dSegLen
        Next
        ' The 9999.9 seed survives when no segment accepted the point, for example when it lies
        ' beyond either end. The fallback then snaps to the nearest vertex from index 1 on, giving
        ' that vertex's running length as the chainage and an unsigned distance as the offset.
        If dBestOffset > 9999 Then
            'something went wrong , try something different
            dChnageSoFar = 0.0
            Dim dIndex As Integer = -1
            For i = 1 To pts.Count - 1
                Dim dThisLen As Double = GetDist(pt.X, pt.Y, pts(i).X, pts(i).Y)
                If dThisLen < dBestOffset Then
                    dBestOffset = dThisLen
                    dIndex = i
                End If
            Next
            ' False only when no vertex lies within 9999.9, including lists of fewer than two
            ' points.
            If dIndex < 0 Then
                Return False
            End If
            'now get the chainae from the start of the polygon
            For i = 1 To dIndex Step 1
                dSegLen = GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
                dChnageSoFar = dChnageSoFar + dSegLen
            Next
            dBestChn = dChnageSoFar

            dBestOffset = GetDist(pt.X, pt.Y, pts(dIndex).X, pts(dIndex).Y)
        End If

        dChn = dBestChn
        dOff = dBestOffset
        Return True

    End Function

    ''' <summary>
    ''' Inverse of CalcChainageDownLine: walks the segments until the running length passes dChn,
    ''' moves the remainder along that segment's bearing, then moves dOff to the right (bearing plus
    ''' PI/2). Example: (0,0),(10,0),(10,10) with dChn 15 and dOff 2 stops on the second segment,
    ''' moves 5 north to (10,5) and 2 east to (12,5).
    ''' </summary>
    Shared Function CalcXYDownLine(ByVal pts As List(Of dPT3d), ByVal dChn As Double, ByVal dOff As Double) As dPT3d

        Dim px As New pelritoMaths.dPT3d(0, 0, 0)
        Dim dLengthOfPreviousSeg As Double
        Dim dLengthOfThisSeg As Double
        Dim i As Integer
        Dim dBearing As Double

        dLengthOfPreviousSeg = 0
        dLengthOfThisSeg = 0
        For i = 0 To pts.Count - 2
            dLengthOfThisSeg = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
            If dLengthOfPreviousSeg + dLengthOfThisSeg > dChn Then 'only right for 1st 2nd (3rd) etc seg
                Exit For
            End If

            dLengthOfPreviousSeg += dLengthOfThisSeg
        Next
        ' Keeps i on a real segment after the loop runs to completion; with fewer than two points
        ' this makes i negative and the index access throws.
        If i > pts.Count - 2 Then i = pts.Count - 2

        px.X = pts(i).X
        px.Y = pts(i).Y
        Dim dChnageDownLine As Double = dChn - dLengthOfPreviousSeg
        dBearing = GetBearing(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
        BrgDistCalc2D(px.X, px.Y, dBearing, dChnageDownLine, px.X, px.Y)
        BrgDistCalc2D(px.X, px.Y, dBearing + Math.PI / 2, dOff, px.X, px.Y)

        'Mid point in polygon for the graph editor
        Return px

    End Function

    ''' <summary>
    ''' Returns the nearest node in 2D as the list's own object, not a copy, so changing it changes
    ''' the list. The first of equally near nodes wins, and an empty list gives a new point at the
    ''' origin.
    ''' </summary>
    Shared Function FindClosestNode(ByVal pts As List(Of dPT3d), ByVal pt As dPT3d) As dPT3d

        Dim dLen As Double
        Dim dBestLen As Double = 99999999.9
        Dim dBestPT As New dPT3d(0, 0, 0)

        For i = 0 To pts.Count - 1
            dLen = pelritoMaths.GetDist(pt.X, pt.Y, pts(i).X, pts(i).Y)
            If dLen < dBestLen Then
                dBestLen = dLen
                dBestPT = pts(i)
            End If
        Next
        Return dBestPT

    End Function

    ''' <summary>
    ''' Plain average of the vertices, not the area centroid, so a ring that repeats its first
    ''' vertex counts that vertex twice. An empty list gives the origin.
    ''' </summary>
    Shared Function PolyCentre(ByVal pts As List(Of dPT3d)) As dPT3d
        Dim ptOUT As New pelritoMaths.dPT3d(0, 0, 0)
        If pts.Count = 0 Then Return ptOUT
        For Each pt As pelritoMaths.dPT3d In pts
            ptOUT.X += pt.X
            ptOUT.Y += pt.Y
            ptOUT.Z += pt.Z
        Next
        ptOUT.X = ptOUT.X / pts.Count
        ptOUT.Y = ptOUT.Y / pts.Count
        ptOUT.Z = ptOUT.Z / pts.Count
        Return ptOUT
    End Function

    ''' <summary>
    ''' Rewrites the geometry without Z: a POINT through the dPT3d parser, anything else by keeping
    ''' the text before the first "(" and rewriting every parsed vertex as X Y with three decimals.
    ''' </summary>
    Shared Function To2D(ByVal sGEOM As String) As String
        Dim sOut As String = ""
        If sGEOM.StartsWith("POINT") Then
            Dim pt As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(sGEOM)
            sOut = "POINT(" & pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & ")"
        Else
            Dim pts As List(Of dPT3d) = New List(Of dPT3d)
            WKTtoPTS(sGEOM, pts)
            sOut = pelritoUtils.getCSVField(0, sGEOM, "(") & "("
            For Each pt As pelritoMaths.dPT3d In pts
                sOut += pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & ","
            Next
            sOut = sOut.Trim(",")
            sOut += ")"
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Shifts every segment by dOffset to the right of its direction (negative shifts left) and
    ''' writes two nodes per segment into newnodes. Joins where neighbouring shifted segments cross
    ''' are then trimmed. Fewer than two nodes give False and an empty list; new nodes have Z of 0.
    ''' </summary>
    Shared Function ApplyOffset(ByVal nodes As List(Of dPT3d), ByVal dOffset As Double, ByVal newnodes As List(Of dPT3d)) As Boolean
        newnodes.Clear()
        Dim i As Integer = 1
        If nodes.Count < 2 Then
            Return False
        End If
        Dim ptprevA As New pelritoMaths.dPT3d
        Dim ptprevB As New pelritoMaths.dPT3d
        Dim lsThreePoints As New List(Of pelritoMaths.dPT3d)
        For i = 1 To nodes.Count - 1
            lsThreePoints.Clear()
            ptprevA = nodes(i - 1)
            ptprevB = nodes(i)
            Dim dBrg As Double = pelritoMaths.GetBearing(ptprevA.X, ptprevA.Y, ptprevB.X, ptprevB.Y)
            Dim dDist As Double = pelritoMaths.GetDist(ptprevA.X, ptprevA.Y, ptprevB.X, ptprevB.Y)
            Dim ptnewA As New pelritoMaths.dPT3d
            Dim ptnewB As New pelritoMaths.dPT3d
            pelritoMaths.BrgDistCalc2D(ptprevA.X, ptprevA.Y, dBrg + Math.PI / 2, dOffset, ptnewA.X, ptnewA.Y)
            pelritoMaths.BrgDistCalc2D(ptprevB.X, ptprevB.Y, dBrg + Math.PI / 2, dOffset, ptnewB.X, ptnewB.Y)
            newnodes.Add(ptnewA)
            newnodes.Add(ptnewB)
        Next

        Dim ptnnA As New pelritoMaths.dPT3d
        Dim ptnnB As New pelritoMaths.dPT3d
        i = 1
        ' Window i-1..i+2 compares one shifted segment with the next. When they truly cross, the
        ' two inner ends are replaced by the crossing. Example: (0,0),(10,0),(10,10) offset by -1
        ' gives (0,1),(10,1),(9,0),(9,10), which trim to (0,1),(9,1),(9,10). Offset +1 gives
        ' (0,-1),(10,-1),(11,0),(11,10), which do not cross within the segments, so all four
        ' remain.
        While i <= newnodes.Count - 3
            ptprevA = newnodes(i - 1)
            ptprevB = newnodes(i)
            ptnnA = newnodes(i + 1)
            ptnnB = newnodes(i + 2)
            Dim pint As New pelritoMaths.dPT3d
            If pelritoMaths.real_intersect(ptprevA, ptprevB, ptnnA, ptnnB, pint) Then
                ' The higher index is removed first so the lower index still points at the right
                ' node.
                newnodes.RemoveAt(i + 1)
                newnodes.RemoveAt(i)
                newnodes.Insert(i, pint)
            End If
            i += 1
        End While

        Return True
    End Function

    ''' <summary>
    ''' Rotates clockwise about ptOrigin in XY by dRad, matching the bearing convention; Z is kept.
    ''' Example: (0,1) about the origin by PI/2 becomes (1,0).
    ''' </summary>
    Shared Function RotatePoint(ByVal pt As pelritoMaths.dPT3d, ByVal ptOrigin As pelritoMaths.dPT3d, ByVal dRad As Double) As pelritoMaths.dPT3d
        Dim ptr As New pelritoMaths.dPT3d(pt.X - ptOrigin.X, pt.Y - ptOrigin.Y, pt.Z - ptOrigin.Z)
        Dim ptrot As New pelritoMaths.dPT3d
        ptrot.X = Math.Cos(dRad) * ptr.X + Math.Sin(dRad) * ptr.Y
        ptrot.Y = Math.Cos(dRad) * ptr.Y - Math.Sin(dRad) * ptr.X
        ptrot.X += ptOrigin.X
        ptrot.Y += ptOrigin.Y
        ptrot.Z = pt.Z
        Return ptrot
    End Function

    ''' <summary>
    ''' Returns the MINX, MINY, MAXX or MAXY of the points. -1 both starts the search and is
    ''' returned for an empty list or an unknown sFunc, and a running value of -1 is treated as not
    ''' yet set.
    ''' </summary>
    Private Shared Function GetSingleGeomExtentParam(ByVal dPTs As List(Of pelritoMaths.dPT3d), ByVal sFunc As String) As Double
        Dim dRet As Double = -1
        For Each dPT As pelritoMaths.dPT3d In dPTs
            Select Case sFunc
                Case "MINX"
                    If dRet = -1 Or dPT.X < dRet Then
                        dRet = dPT.X
                    End If
                Case "MINY"
                    If dRet = -1 Or dPT.Y < dRet Then
                        dRet = dPT.Y
                    End If
                Case "MAXX"
                    If dRet = -1 Or dPT.X > dRet Then
                        dRet = dPT.X
                    End If
                Case "MAXY"
                    If dRet = -1 Or dPT.Y > dRet Then
                        dRet = dPT.Y
                    End If
            End Select
        Next
        Return dRet
    End Function

    ''' <summary>
    ''' Derives a value from the geometry for a field name and returns sCurrentValue unchanged for
    ''' names it does not handle. dPT is parsed up front and is the first vertex for lines and
    ''' polygons, or the origin for text WKTtoPT does not recognise.
    ''' </summary>
    Shared Function CalulateGeometryField(ByVal sFieldName As String, ByVal sGEOM As String, ByVal sCurrentValue As String) As String
        Dim sVal As String = sCurrentValue
        Dim dPT As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(sGEOM)
        Dim dPTS As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)
        Dim bIsPoly As Boolean = False
        If sFieldName.Contains("Start") Or sFieldName.Contains("End") Or sFieldName.Contains("CentralEasting") Or sFieldName.Contains("CentralNorthing") Or sFieldName.Contains("Extent 1") Or sFieldName.Contains("Extent 2") Or sFieldName.Contains("Centroid") Then
            ' For anything that is neither POLYGON nor LINESTRING, any name containing Easting or
            ' Northing becomes PointEasting or PointNorthing. So "StartEasting" on a POINT returns
            ' the point's X.
            If sGEOM.Contains("POLYGON") Or sGEOM.Contains("LINESTRING") Then
                If sGEOM.Contains("POLYGON") Then
                    bIsPoly = True
                End If
            Else
                If sFieldName.Contains("Easting") Then
                    sFieldName = "PointEasting"
                End If
                If sFieldName.Contains("Northing") Then
                    sFieldName = "PointNorthing"
                End If
            End If
        End If

        Select Case sFieldName
            Case "PointEasting"
                sVal = dPT.X.ToString("0.000")
            Case "PointNorthing"
                sVal = dPT.Y.ToString("0.000")
            ' Polygons report the minimum X of their vertices; lines report the X of the first
            ' vertex.
            Case "StartEasting", "Extent 1 Easting"

                WKTtoPTS(sGEOM, dPTS)
                If bIsPoly Then
                    sVal = GetSingleGeomExtentParam(dPTS, "MINX").ToString("0.000")
                Else
                    sVal = dPTS.First.X.ToString("0.000")
                End If
            Case "StartNorthing", "Extent 1 Northing"
                WKTtoPTS(sGEOM, dPTS)
                If bIsPoly Then
                    sVal = GetSingleGeomExtentParam(dPTS, "MINY").ToString("0.000")
                Else
                    sVal = dPTS.First.Y.ToString("0.000")
                End If
            ' Polygons report the maximum X; lines report the X of the last vertex.
            Case "EndEasting", "Extent 2 Easting"
                WKTtoPTS(sGEOM, dPTS)
                If bIsPoly Then
                    sVal = GetSingleGeomExtentParam(dPTS, "MAXX").ToString("0.000")
                Else
                    sVal = dPTS.Last.X.ToString("0.000")
                End If
            Case "EndNorthing", "Extent 2 Northing"

                WKTtoPTS(sGEOM, dPTS)
                If bIsPoly Then
                    sVal = GetSingleGeomExtentParam(dPTS, "MAXY").ToString("0.000")
                Else
                    sVal = dPTS.Last.Y.ToString("0.000")
                End If
            ' Polygons use the vertex average from PolyCentre, while lines use the point halfway
            ' along their length.
            Case "CentralEasting", "Centroid Easting"

                WKTtoPTS(sGEOM, dPTS)
                If bIsPoly Then
                    dPT = PolyCentre(dPTS)
                Else
                    dPT = PolyLineMidPoint(dPTS)
                End If
                sVal = dPT.X.ToString("0.000")
            Case "CentralNorthing", "Centroid Northing"

                WKTtoPTS(sGEOM, dPTS)
                If bIsPoly Then
                    dPT = PolyCentre(dPTS)
                Else
                    dPT = PolyLineMidPoint(dPTS)
                End If
                sVal = dPT.Y.ToString("0.000")
        End Select

        Return sVal
    End Function

    ''' <summary>
    ''' Computes a unit direction (s along X, c along Y) at pt2 from its two neighbours, weighting
    ''' each neighbouring chord by the squared length of the other chord. It returns 0 and leaves s
    ''' and c unnormalised when that weighted sum is shorter than TINY, for example when all three
    ''' points coincide.
    ''' </summary>
    Private Shared Function osculate(ByVal pt1 As pelritoMaths.dPT3d, ByVal pt2 As pelritoMaths.dPT3d, ByVal pt3 As pelritoMaths.dPT3d, ByRef s As Double, ByRef c As Double) As Integer
        'start and end point, osculating points, vectors of directions
        Dim x10, y10, x21, y21, det, u, v, adirs As Double


        x10 = pt2.X - pt1.X
        y10 = pt2.Y - pt1.Y
        x21 = pt3.X - pt2.X
        y21 = pt3.Y - pt2.Y

        det = 2 * (x10 * y21 - x21 * y10)

        v = x21 * x21 + y21 * y21
        u = x10 * x10 + y10 * y10
        c = v * y10 + u * y21
        s = v * x10 + u * x21

        adirs = Math.Sqrt(c * c + s * s)
        If adirs < TINY Then
            Return 0
        End If
        c = c / adirs
        s = s / adirs

        Return 1
    End Function

    ''' <summary>
    ''' Appends pt1, a run of curve points and pt2 to pts, leaving pt1 along (s1,c1) and arriving at
    ''' pt2 along (s2,c2). p is an estimated curve length from the chord and the two directions, and
    ''' is returned. X and Y are cubic in the distance seg, and Z steps linearly from pt1.Z.
    ''' </summary>
    Private Shared Function harpic(ByVal pt1 As pelritoMaths.dPT3d, ByVal s1 As Double, ByVal c1 As Double, ByVal m1 As Double, ByVal pt2 As pelritoMaths.dPT3d, ByVal s2 As Double, ByVal c2 As Double, ByVal m2 As Double, ByRef nlins As Integer, ByVal pts As List(Of pelritoMaths.dPT3d), ByVal MAXSEGS As Integer) As Double
        Dim x10, y10, z10, q As Double
        Dim b, d, e, p, a, z2, s, x, y, seg, z, m As Double
        Dim n As Integer

        x10 = pt2.X - pt1.X
        y10 = pt2.Y - pt1.Y
        z10 = pt2.Z - pt1.Z
        q = 7.0 - s1 * s2 - c1 * c2
        b = x10 * (s1 + s2) + y10 * (c1 + c2)
        d = x10 * x10 + y10 * y10
        p = 3.0 / q * (Math.Sqrt(b * b + 2.0 * q * d) - b)
        x = 0.0
        y = 0.0
        e = 0.0
        seg = 0.0
        s = 0.0
        z2 = pt1.Z
        z = 0.0
        n = 0


        ' s is still 0 here, so n is always MAXSEGS-1 and nlins MAXSEGS. With MAXSEGS 10 that
        ' gives 9 interior points spaced p/10, so 11 points per call, or just pt1 and pt2 when p
        ' is under TINY.
        If s > TINY Then
            n = Math.Floor(p / s)
        Else
            n = MAXSEGS - 1
        End If

        nlins = n + 1
        If nlins > MAXSEGS Then
            nlins = MAXSEGS - 1
            n = nlins
        End If

        s = p / nlins
        pts.Add(pt1)

        If p < TINY Then
            p = 0.0
        Else
            a = (3.0 / (p * p)) * ((2.0 / p) * x10 - (s1 + s2))
            b = (3.0 / (p * p)) * ((2.0 / p) * y10 - (c1 + c2))
            z = (z10 * s) / p

            While n > 0
                seg = seg + s
                e = seg * seg

                Dim ptout As New pelritoMaths.dPT3d
                ptout.X = pt1.X + s1 * seg + (s2 - s1) * e / (2.0 * p) + a * e * ((p / 2.0) - (seg / 3.0))
                ptout.Y = pt1.Y + c1 * seg + (c2 - c1) * e / (2.0 * p) + b * e * ((p / 2.0) - (seg / 3.0))
                z2 = z2 + z
                ptout.Z = z2
                pts.Add(ptout)
                n = n - 1
            End While
        End If
        pts.Add(pt2)

        Return p
    End Function

    ''' <summary>
    ''' Linear interpolation by the fraction i/iMax. Example: v1=10, v2=20, i=1, iMax=4 gives 12.5.
    ''' An iMax of 0 divides by zero in Double arithmetic.
    ''' </summary>
    Private Function WeightedAv(ByVal v1 As Double, ByVal v2 As Double, ByVal i As Integer, ByVal iMax As Integer) As Double
        'returns the vaule of v1 + (v2-v1) x (i / iMax)
        Dim d As Double = System.Convert.ToDouble(i) / System.Convert.ToDouble(iMax)
        Dim dDif As Double = (v2 - v1)
        Dim dret As Double = v1 + dDif * d
        Return dret
    End Function

    ''' <summary>
    ''' Treats the first four points as a closed loop 0-1-2-3-0 and smooths each side with harpic.
    ''' The end directions come from osculate on the neighbouring points, wrapping around the loop.
    ''' dpts needs at least four points. Each call appends its own start and end, so corners appear
    ''' twice in a row; with four non-degenerate sides the result has 44 points.
    ''' </summary>
    Shared Function GenerateSmoothedEllipse(ByVal dpts As List(Of pelritoMaths.dPT3d)) As List(Of pelritoMaths.dPT3d)
        Dim ptsout As New List(Of pelritoMaths.dPT3d)
        Dim s12, c12, s23, c23, m12, m23 As Double
        Dim nlins As Integer

        s12 = 0.0
        c12 = 0.0
        ' The start direction at a corner uses the corner before it, and the end direction uses
        ' the corner after the side's end, so neighbouring sides share a tangent at each corner.
        osculate(dpts(3), dpts(0), dpts(1), s12, c12)
        osculate(dpts(0), dpts(1), dpts(2), s23, c23)
        nlins = 0
        Call harpic(dpts(0), s12, c12, m12, dpts(1), s23, c23, m23, nlins, ptsout, 10)

        osculate(dpts(0), dpts(1), dpts(2), s12, c12)
        osculate(dpts(1), dpts(2), dpts(3), s23, c23)
        nlins = 0
        Call harpic(dpts(1), s12, c12, m12, dpts(2), s23, c23, m23, nlins, ptsout, 10)

        osculate(dpts(1), dpts(2), dpts(3), s12, c12)
        osculate(dpts(2), dpts(3), dpts(0), s23, c23)
        nlins = 0
        Call harpic(dpts(2), s12, c12, m12, dpts(3), s23, c23, m23, nlins, ptsout, 10)

        osculate(dpts(2), dpts(3), dpts(0), s12, c12)
        osculate(dpts(3), dpts(0), dpts(1), s23, c23)
        nlins = 0
        Call harpic(dpts(3), s12, c12, m12, dpts(0), s23, c23, m23, nlins, ptsout, 10)


        Return ptsout

    End Function

End Class

End Namespace
