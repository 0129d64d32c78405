' Provides geometry and colour helpers: hit tests of a point against lines, segments, triangles
' and rectangles, line and segment intersections, clipping a line to a rectangle, and a
' contrasting highlight colour, plus conversion between a String and a zero-terminated byte
' buffer. The point helpers take either loose Single coordinates or TypePoint values read through
' dX and dY. The TypePoint routines build on each other: IntersectLineRect calls PointInRect,
' IntersectRayLine and DisTypePoints, and IntersectRayLine calls PointOnSegmentEx. Every routine
' wraps its body in the same Try whose filtered Catch logs through modOTError.LogError, so a
' function that fails that way returns its type's default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modUtility
Imports AlbeTix.modOTFileUtils


Public Module modGraphUtils
    Public Const FLT_CEIL As Single = 3.402823466E+38
    Public Const FLT_FLOOR As Single = -3.402823466E+38

    ''' <summary>
    ''' Matches the Win32 GetWindowLong index for a window's parent or owner handle.
    ''' </summary>
    Public Const GWL_HWNDPARENT As Short = (-8)
    Public Const BOX_DIM As Short = 3

    Public Const SELECTEDCOLOR As Integer = &HFFFFFF40

    ''' <summary>
    ''' Tests whether (x, y) lies within fTolerance of the infinite line through (x0, y0) and (x1,
    ''' y1). It uses the perpendicular distance |a·x + b·y + c| / sqrt(a² + b²), with a = y0 − y1, b
    ''' = x1 − x0 and c = x0·y1 − x1·y0. For the line (0,0)-(10,0) and the point (5,2), the distance
    ''' is 20 / 10 = 2, which fails a tolerance of 1. A point beyond either end can still match.
    ''' </summary>
    Public Function PointOnLine(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal fTolerance As Single) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            ' Coincident endpoints would make the square root zero and then divide by it, so this
            ' case needs an exact match with that single point and ignores the tolerance.
            If x1 = x0 And y1 = y0 Then
                PointOnLine = x = x0 And y = y0
                Exit Function
            Else
                Dim dfPointDistance As Double

                dfPointDistance = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))

                PointOnLine = (dfPointDistance <= fTolerance)

                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Like PointOnLine, but the point must first lie inside the segment's bounding box, widened by
    ''' fTolerance on each side. For the segment (0,0)-(10,0), the point (12,0) and a tolerance of
    ''' 1, x must be within -1..11, so the result is False even though the line distance is 0.
    ''' </summary>
    Public Function PointOnSegment(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal fTolerance As Single) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            If x0 = x1 And y0 = y1 Then
                PointOnSegment = x = x0 And y = y0
                Exit Function
            Else
                ' When the box test fails, the result is never assigned and stays at the Boolean
                ' default of False.
                If (x >= System.Math.Min(x0, x1) - fTolerance And x <= System.Math.Max(x0, x1) + fTolerance) And (y >= System.Math.Min(y0, y1) - fTolerance And y <= System.Math.Max(y0, y1) + fTolerance) Then
                    Dim fPointDistance As Single

                    fPointDistance = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))

                    PointOnSegment = (fPointDistance <= fTolerance)
                End If

                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Double-precision TypePoint form of PointOnSegment; the points are passed ByRef but only
    ''' read. IntersectRayLine calls it with a tolerance of 0.005.
    ''' </summary>
    Public Function PointOnSegmentEx(ByRef tyP As TypePoint, ByRef tyP1 As TypePoint, ByRef tyP2 As TypePoint, ByVal dTolerance As Double) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            If tyP1.dX = tyP2.dX And tyP1.dY = tyP2.dY Then
                PointOnSegmentEx = tyP.dX = tyP1.dX And tyP.dY = tyP1.dY
                Exit Function
            Else
                Dim dDistance As Double
                Dim dLX1 As Double, dLY1 As Double, dLX2 As Double, dLY2 As Double

                dLX1 = System.Math.Min(tyP1.dX, tyP2.dX)
                dLX2 = System.Math.Max(tyP1.dX, tyP2.dX)
                dLY1 = System.Math.Min(tyP1.dY, tyP2.dY)
                dLY2 = System.Math.Max(tyP1.dY, tyP2.dY)

                If (tyP.dX >= dLX1 - dTolerance And tyP.dX <= dLX2 + dTolerance And tyP.dY >= dLY1 - dTolerance And tyP.dY <= dLY2 + dTolerance) Then

                    dDistance = Math.Abs(((tyP1.dY - tyP2.dY) * tyP.dX + (tyP2.dX - tyP1.dX) * tyP.dY + (tyP1.dX * tyP2.dY - tyP2.dX * tyP1.dY)) / Math.Sqrt((tyP2.dX - tyP1.dX) * (tyP2.dX - tyP1.dX) + (tyP2.dY - tyP1.dY) * (tyP2.dY - tyP1.dY)))

                    PointOnSegmentEx = (dDistance <= dTolerance)
                Else
                    PointOnSegmentEx = False
                End If

                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Rounds both X values to whole numbers and moves fY1 so the segment keeps its slope, which
    ''' fSlope holds as dx/dy. fY1 becomes fY0 + (rounded X1 − rounded X0) / fSlope, and recomputing
    ''' fY0 from that new fY1 gives back its old value. Example: (0.4, 0)-(2.6, 2) gives fSlope 1.1
    ''' and rounded X values 0 and 3, so fY1 becomes 3 / 1.1 ≈ 2.727 and fY0 stays 0.
    ''' </summary>
    Public Sub RoundLineX(ByRef fX0 As Single, ByRef fY0 As Single, ByRef fX1 As Single, ByRef fY1 As Single)
        Dim sStack As String

        sStack = String.Empty

        Try
            ' Equal Y values would make fSlope divide by zero. Equal rounded X values cover the
            ' vertical case, including raw X values that are equal, which would leave fSlope as a
            ' zero divisor below.
            If (fY1 = fY0 Or Math.Round(fX1) = Math.Round(fX0)) Then
                ' Math.Round sends halves to the nearest even number, so 2.5 becomes 2.
                fX0 = Math.Round(fX0)
                fX1 = Math.Round(fX1)
                Exit Sub
            Else
                Dim fSlope As Double

                fSlope = (fX1 - fX0) / (fY1 - fY0)

                fX0 = Math.Round(fX0)
                fX1 = Math.Round(fX1)

                fY1 = (fX1 - fX0 + fY0 * fSlope) / fSlope
                fY0 = (fX0 - fX1 + fY1 * fSlope) / fSlope

                Exit Sub
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' The point is inside only when the three edge cross products are nonzero and share a sign,
    ''' which holds for either vertex order. A point on an edge or corner gives a zero and counts as
    ''' outside. For the triangle (0,0),(4,0),(0,4) and the point (1,1), the values are 4, 4 and 8,
    ''' so the result is True.
    ''' </summary>
    Public Function PointInsideTriangle(ByVal fX As Single, ByVal fY As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim fP21 As Single
            Dim fP32 As Single
            Dim fP13 As Single

            fP21 = (fY - fY1) * (fX2 - fX1) - (fX - fX1) * (fY2 - fY1)
            fP32 = (fY - fY3) * (fX1 - fX3) - (fX - fX3) * (fY1 - fY3)
            fP13 = (fY - fY2) * (fX3 - fX2) - (fX - fX2) * (fY3 - fY2)

            If (fP21 * fP13 > 0 And fP13 * fP32 > 0) Then
                PointInsideTriangle = True
                Exit Function
            Else
                PointInsideTriangle = False
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Writes one character code per byte into the caller's existing buffer, then a zero byte. A
    ''' buffer whose UBound is u holds u + 1 bytes, so up to u characters fit, with the zero at
    ''' index u.
    ''' </summary>
    Public Sub StringToByteArray(ByVal sVal As String, ByRef abyVal() As Byte)
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim lIndex As Integer

            ' Longer strings are cut to u − 1 characters. With u = 5, a seven-character string
            ' keeps four characters and gets its zero at index 4.
            If (Len(sVal) > UBound(abyVal)) Then
                sVal = Mid(sVal, 1, UBound(abyVal) - 1)
            End If

            For lIndex = 1 To Len(sVal)
                abyVal(lIndex - 1) = Asc(Mid(sVal, lIndex, 1))
            Next

            ' After the loop, lIndex is one past the string length, so the zero lands right after
            ' the last character, or at index 0 for an empty string.
            abyVal(lIndex - 1) = 0

            Exit Sub
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds text from bytes with Chr until the first zero byte, reversing StringToByteArray.
    ''' The loop stops at UBound − 1 and never reads the last element, which still covers every
    ''' character StringToByteArray can store.
    ''' </summary>
    Public Function ByteArrayToString(ByRef abyVal() As Byte) As String
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim lIndex As Integer, sResult As String

            sResult = ""

            For lIndex = 0 To UBound(abyVal) - 1
                If (abyVal(lIndex) = 0) Then
                    Exit For
                Else
                    sResult = sResult & Chr(abyVal(lIndex))
                End If
            Next

            ByteArrayToString = sResult
            Exit Function
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' tyR1 must be the low corner and tyR2 the high corner in both X and Y; if they are swapped,
    ''' no point passes. bBorders set to False counts points on an edge as outside, which is how
    ''' IntersectLineRect calls it.
    ''' </summary>
    Public Function PointInRect(ByRef tyP As TypePoint, ByRef tyR1 As TypePoint, ByRef tyR2 As TypePoint, ByVal bBorders As Boolean) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            If (bBorders) Then
                PointInRect = tyP.dX >= tyR1.dX And tyP.dX <= tyR2.dX And tyP.dY >= tyR1.dY And tyP.dY <= tyR2.dY
                Exit Function
            Else
                PointInRect = tyP.dX > tyR1.dX And tyP.dX < tyR2.dX And tyP.dY > tyR1.dY And tyP.dY < tyR2.dY
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Straight-line distance, narrowed to Single; for (0,0) and (3,4) it is 5.
    ''' </summary>
    Public Function DisTypePoints(ByRef p1 As TypePoint, ByRef p2 As TypePoint) As Single
        Dim sStack As String

        sStack = String.Empty

        Try
            DisTypePoints = Math.Sqrt(Math.Abs(System.Math.Pow(p2.dX - p1.dX, 2) + System.Math.Pow(p2.dY - p1.dY, 2)))

            Exit Function
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' The hit lies at fraction r = dRTop / dBot along A and s = dSTop / dBot along B, and both
    ''' must fall within 0..1. For A (0,0)-(2,2) and B (0,2)-(2,0), dRTop = dSTop = -4 and dBot =
    ''' -8, so r = s = 0.5 and tyIP becomes (1,1). tyIP is written only when the result is True.
    ''' </summary>
    Public Function IntersectLineLine(ByRef tyA1 As TypePoint, ByRef tyA2 As TypePoint, ByRef tyB1 As TypePoint, ByRef tyB2 As TypePoint, ByRef tyIP As TypePoint) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim dRTop As Double, dSTop As Double, dBot As Double
            Dim dRtn As Double, dSln As Double

            dRTop = (tyB2.dX - tyB1.dX) * (tyA1.dY - tyB1.dY) - (tyB2.dY - tyB1.dY) * (tyA1.dX - tyB1.dX)
            dSTop = (tyA2.dX - tyA1.dX) * (tyA1.dY - tyB1.dY) - (tyA2.dY - tyA1.dY) * (tyA1.dX - tyB1.dX)
            dBot = (tyB2.dY - tyB1.dY) * (tyA2.dX - tyA1.dX) - (tyB2.dX - tyB1.dX) * (tyA2.dY - tyA1.dY)

            ' dBot is zero for parallel or collinear directions or a zero-length segment. Such
            ' pairs report no intersection instead of dividing by zero.
            If (dBot <> 0) Then
                dRtn = dRTop / dBot
                dSln = dSTop / dBot

                If ((dRtn >= 0 And dRtn <= 1) And (dSln >= 0 And dSln <= 1)) Then
                    tyIP.dX = tyA1.dX + dRtn * (tyA2.dX - tyA1.dX)
                    tyIP.dY = tyA1.dY + dRtn * (tyA2.dY - tyA1.dY)

                    IntersectLineLine = True
                    Exit Function
                Else
                    IntersectLineLine = False
                    Exit Function
                End If
            Else
                IntersectLineLine = False
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' The same setup without the 0..1 checks, so it intersects the two infinite lines and returns
    ''' True for any non-parallel pair.
    ''' </summary>
    Public Function IntersectRayRay(ByRef tyA1 As TypePoint, ByRef tyA2 As TypePoint, ByRef tyB1 As TypePoint, ByRef tyB2 As TypePoint, ByRef tyIP As TypePoint) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim dRTop As Double, dBot As Double
            Dim dRtn As Double, dSln As Double

            dRTop = (tyB2.dX - tyB1.dX) * (tyA1.dY - tyB1.dY) - (tyB2.dY - tyB1.dY) * (tyA1.dX - tyB1.dX)
            dSln = (tyA2.dX - tyA1.dX) * (tyA1.dY - tyB1.dY) - (tyA2.dY - tyA1.dY) * (tyA1.dX - tyB1.dX)
            dBot = (tyB2.dY - tyB1.dY) * (tyA2.dX - tyA1.dX) - (tyB2.dX - tyB1.dX) * (tyA2.dY - tyA1.dY)

            If (dBot <> 0) Then
                dRtn = dRTop / dBot

                tyIP.dX = tyA1.dX + dRtn * (tyA2.dX - tyA1.dX)
                tyIP.dY = tyA1.dY + dRtn * (tyA2.dY - tyA1.dY)

                IntersectRayRay = True
                Exit Function
            Else
                IntersectRayRay = False
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Treats A as an infinite line and accepts the crossing point only if it lies within 0.005 of
    ''' segment B. tyIP is overwritten whenever the lines are not parallel, even when the result is
    ''' False.
    ''' </summary>
    Public Function IntersectRayLine(ByRef tyA1 As TypePoint, ByRef tyA2 As TypePoint, ByRef tyB1 As TypePoint, ByRef tyB2 As TypePoint, ByRef tyIP As TypePoint) As Boolean
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim dRTop As Double, dBot As Double
            Dim dRtn As Double, dSln As Double

            dRTop = (tyB2.dX - tyB1.dX) * (tyA1.dY - tyB1.dY) - (tyB2.dY - tyB1.dY) * (tyA1.dX - tyB1.dX)
            dSln = (tyA2.dX - tyA1.dX) * (tyA1.dY - tyB1.dY) - (tyA2.dY - tyA1.dY) * (tyA1.dX - tyB1.dX)
            dBot = (tyB2.dY - tyB1.dY) * (tyA2.dX - tyA1.dX) - (tyB2.dX - tyB1.dX) * (tyA2.dY - tyA1.dY)

            If dBot <> 0 Then
                dRtn = dRTop / dBot

                tyIP.dX = tyA1.dX + dRtn * (tyA2.dX - tyA1.dX)
                tyIP.dY = tyA1.dY + dRtn * (tyA2.dY - tyA1.dY)

                IntersectRayLine = PointOnSegmentEx(tyIP, tyB1, tyB2, 0.005)
                Exit Function
            Else
                IntersectRayLine = False
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Clips tyP1-tyP2 to the box from tyR1 (low corner) to tyR2 (high corner). An endpoint
    ''' strictly inside is kept; an outside endpoint is replaced by the nearest edge hit of the line
    ''' through both points. Hits come from that whole line, not only the part between the
    ''' endpoints. Example: for the box (0,0)-(10,10), tyP1 (-5,5) and tyP2 (5,5), the line hits
    ''' (0,5) and (10,5), so tyPI1 becomes (0,5) and tyPI2 stays (5,5).
    ''' </summary>
    Public Function IntersectLineRect(ByRef tyP1 As TypePoint, ByRef tyP2 As TypePoint, ByRef tyR1 As TypePoint, ByRef tyR2 As TypePoint, ByRef tyPI1 As TypePoint, ByRef tyPI2 As TypePoint) As Boolean
        Dim sStack As String
        Dim sNumIntersect As Short

        sStack = String.Empty

        Try
            Dim tyRect(4) As TypePoint
            Dim tyPI(3) As TypePoint
            Dim bIntersect(3) As Boolean
            Dim bPointInRect1 As Boolean, bPointInRect2 As Boolean
            Dim iSeg As Short, iClose As Short
            Dim dDistance As Double, dClosest As Double

            bPointInRect1 = PointInRect(tyP1, tyR1, tyR2, False)
            bPointInRect2 = PointInRect(tyP2, tyR1, tyR2, False)

            If (bPointInRect1 And bPointInRect2) Then
                tyPI1.dX = tyP1.dX
                tyPI1.dY = tyP1.dY
                tyPI2.dX = tyP2.dX
                tyPI2.dY = tyP2.dY

                IntersectLineRect = True
                Exit Function
            End If

            ' The fifth corner repeats the first, so edge iSeg always runs from tyRect(iSeg) to
            ' tyRect(iSeg + 1).
            tyRect(0).dX = tyR1.dX
            tyRect(0).dY = tyR1.dY
            tyRect(1).dX = tyR1.dX
            tyRect(1).dY = tyR2.dY
            tyRect(2).dX = tyR2.dX
            tyRect(2).dY = tyR2.dY
            tyRect(3).dX = tyR2.dX
            tyRect(3).dY = tyR1.dY
            tyRect(4).dX = tyR1.dX
            tyRect(4).dY = tyR1.dY
            For iSeg = 0 To 3
                bIntersect(iSeg) = IntersectRayLine(tyP1, tyP2, tyRect(iSeg), tyRect(iSeg + 1), tyPI(iSeg))
                If (bIntersect(iSeg)) Then
                    sNumIntersect = sNumIntersect + 1
                End If
            Next

            ' With no edge hit, tyPI1 and tyPI2 are left unchanged.
            If (sNumIntersect = 0) Then
                IntersectLineRect = False
                Exit Function
            End If

            ' iClose records the edge that supplied tyPI1; -1 excludes nothing when tyP1 is
            ' inside.
            iClose = -1
            If Not bPointInRect1 Then
                dClosest = System.Single.MaxValue
                For iSeg = 0 To 3
                    If bIntersect(iSeg) Then
                        dDistance = DisTypePoints(tyP1, tyPI(iSeg))
                        If dDistance < dClosest Then
                            dClosest = dDistance
                            tyPI1.dX = tyPI(iSeg).dX
                            tyPI1.dY = tyPI(iSeg).dY
                            iClose = iSeg
                        End If
                    End If
                Next iSeg
            Else
                tyPI1.dX = tyP1.dX
                tyPI1.dY = tyP1.dY
            End If

            If Not bPointInRect2 Then
                dClosest = System.Single.MaxValue
                For iSeg = 0 To 3
                    ' tyPI2 comes from a different edge than tyPI1 unless only one edge was hit,
                    ' in which case both outputs share that point.
                    If bIntersect(iSeg) And (sNumIntersect = 1 Or iSeg <> iClose) Then
                        dDistance = DisTypePoints(tyP2, tyPI(iSeg))
                        If dDistance < dClosest Then
                            dClosest = dDistance
                            tyPI2.dX = tyPI(iSeg).dX
                            tyPI2.dY = tyPI(iSeg).dY
                        End If
                    End If
                Next iSeg
            Else
                tyPI2.dX = tyP2.dX
                tyPI2.dY = tyP2.dY
            End If

            IntersectLineRect = True
            Exit Function
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Pushes each input byte to the opposite extreme: below 128 becomes 255, otherwise 0. The
    ''' result swaps the lowest and third bytes and sets the top byte to &amp;HFF, so the returned
    ''' Integer is negative.
    ''' </summary>
    Public Function HighLightColor(ByVal lColor As Integer) As Integer
        Dim sStack As String

        sStack = String.Empty

        Try
            Dim lR As Integer, lG As Integer, lB As Integer

            lColor = lColor And &HFFFFFF

            lR = ((lColor \ &H10000) Mod &H100)
            lG = ((lColor \ &H100) Mod &H100)
            lB = ((lColor \ &H1) Mod &H100)

            lB = CInt(IIf(lB < 128, 255, 0))
            lG = CInt(IIf(lG < 128, 255, 0))
            lR = CInt(IIf(lR < 128, 255, 0))

            ' These cases replace a pure black or pure white result. An input of &HFFFFFF gives
            ' &HFFFF0000. An input of &H000000 sets every channel to 255, then lR becomes &H40,
            ' giving &HFFFFFF40, the value of SELECTEDCOLOR.
            If (lR = 0 And lG = 0 And lB = 0) Then
                lB = 255
            ElseIf (lB = 255 And lG = 255 And lR = 255) Then
                lR = &H40
            End If

            HighLightColor = &HFF000000 + lB * &H10000 + lG * &H100 + lR

            Exit Function
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
End Module
