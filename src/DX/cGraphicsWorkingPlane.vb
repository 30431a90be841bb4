' Describes a plane through three points in two forms: a local frame of axes, and the implicit
' equation A·x + B·y + C·z + D = 0. The constructor builds the frame first and fills the
' coefficients only if that succeeds. The point test and the line intersection read only the
' coefficients and LengthTol. The two coordinate transforms hand Point1 as the origin and T as the
' rotation to xTransform. If the frame fails, the coefficients stay zero, so PointInPlane and
' FindIntersectionOfLineWithPlane return False.
Imports ZENLELIX.NAUtil.DX
Imports System
Imports ZENLELIX.ZENLELIXCommon
Imports SAP2000v18
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports SharpDX

Namespace DX
<cClassID("a1b7d66f-fba9-4856-a665-5403a7f2a755")>
Public Class cGraphicsWorkingPlane
    Public Point1X As Double
    Public Point1Y As Double
    Public Point1Z As Double
    Public Point2X As Double
    Public Point2Y As Double
    Public Point2Z As Double
    Public Point3X As Double
    Public Point3Y As Double
    Public Point3Z As Double
    ''' <summary>
    ''' (A, B, C) is a normal of the plane but is not scaled to unit length, so distances are
    ''' divided by its length.
    ''' </summary>
    Public ConstA As Double
    Public ConstB As Double
    Public ConstC As Double
    Public ConstD As Double
    ''' <summary>
    ''' The axis arrays and T are read and written at indices 1 to 3 only; slot 0 is never touched.
    ''' </summary>
    Public Axis1() As Double
    Public Axis2() As Double
    Public Axis3() As Double
    Public isValidPlane As Boolean
    ''' <summary>
    ''' Column j of T holds Axis j, so T maps local components to global directions.
    ''' </summary>
    Public T(,) As Double
    Public LengthTol As Double

    Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal z3 As Double, ByVal LenTol As Double)
        Point1X = x1
        Point2X = x2
        Point3X = x3
        Point1Y = y1
        Point2Y = y2
        Point3Y = y3
        Point1Z = z1
        Point2Z = z2
        Point3Z = z3
        LengthTol = LenTol
        ReDim Axis1(3)
        ReDim Axis2(3)
        ReDim Axis3(3)
        ReDim T(3, 3)
        ' The coefficients are computed only when the frame is valid.
        isValidPlane = FindPlaneEquation()
        If isValidPlane Then
            FindPlaneEquation(Point1X, Point1Y, Point1Z, Point2X, Point2Y, Point2Z, Point3X, Point3Y, Point3Z, ConstA, ConstB, ConstC, ConstD)
        End If
    End Sub
    Public Function TransformLocalToGlobalCoordinates(ByVal Xl As Double, ByVal Yl As Double, ByVal Zl As Double, ByRef Xg As Double, ByRef Yg As Double, ByRef Zg As Double) As Boolean
        xTransform.TransformPointLocaltoGlobal(Point1X, Point1Y, Point1Z, T, Xl, Yl, Zl, Xg, Yg, Zg)
        Return True
    End Function
    Public Function TransformGlobalToLocalCoordinates(ByVal Xg As Double, ByVal Yg As Double, ByVal Zg As Double, ByRef Xl As Double, ByRef Yl As Double, ByRef Zl As Double) As Boolean
        xTransform.TransformPointGlobaltoLocal(Point1X, Point1Y, Point1Z, T, Xg, Yg, Zg, Xl, Yl, Zl)
        Return True
    End Function
    Private Function FindPlaneEquation(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal Z3 As Double, ByRef conA As Double, ByRef conB As Double, ByRef conC As Double, ByRef conD As Double) As Boolean
        ' These are the expanded components of (P2 - P1) × (P3 - P1) and the matching offset. For
        ' (0,0,0), (1,0,0) and (0,1,0) they give A = 0, B = 0, C = 1 and D = 0, which is the plane
        ' z = 0.
        conA = y1 * (z2 - Z3) + y2 * (Z3 - z1) + y3 * (z1 - z2)
        conB = z1 * (x2 - x3) + z2 * (x3 - x1) + Z3 * (x1 - x2)
        conC = x1 * (y2 - y3) + x2 * (y3 - y1) + x3 * (y1 - y2)
        conD = -x1 * (y2 * Z3 - y3 * z2) - x2 * (y3 * z1 - y1 * Z3) - x3 * (y1 * z2 - y2 * z1)
        Return True
    End Function
    Public Function PointInPlane(ByVal inx As Double, ByVal iny As Double, ByVal inz As Double) As Boolean
        Dim p As Double
        ' Dividing p by the normal's length c gives the signed distance to the plane. For the
        ' plane z = 0 and the point (0,0,0.5), the distance is 0.5, so the point passes only if
        ' LengthTol is at least 0.5.
        p = ConstA * inx + ConstB * iny + ConstC * inz + ConstD
        Dim c As Double = Math.Sqrt(Math.Pow(ConstA, 2) + Math.Pow(ConstB, 2) + Math.Pow(ConstC, 2))
        ' c is zero when the coefficients were never filled, so an invalid plane rejects every
        ' point.
        If c > 0.0 Then
            If Math.Abs(p / c) <= LengthTol Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function
    Private Function FindPlaneEquation() As Boolean
        Dim L1 As Double
        Dim L2 As Double
        Dim frameFound As Boolean = False

        Axis1(1) = Point2X - Point1X
        Axis1(2) = Point2Y - Point1Y
        Axis1(3) = Point2Z - Point1Z

        Axis2(1) = Point3X - Point1X
        Axis2(2) = Point3Y - Point1Y
        Axis2(3) = Point3Z - Point1Z

        L1 = Math.Sqrt(Math.Pow(Axis1(1), 2) + Math.Pow(Axis1(2), 2) + Math.Pow(Axis1(3), 2))
        L2 = Math.Sqrt(Math.Pow(Axis2(1), 2) + Math.Pow(Axis2(2), 2) + Math.Pow(Axis2(3), 2))

        ' A repeated point gives a zero length. Returning here avoids a division by zero and
        ' leaves T all zero.
        If L1 > 0.0 And L2 > 0.0 Then
            Axis1(1) = Axis1(1) / L1
            Axis1(2) = Axis1(2) / L1
            Axis1(3) = Axis1(3) / L1

            Axis2(1) = Axis2(1) / L2
            Axis2(2) = Axis2(2) / L2
            Axis2(3) = Axis2(3) / L2

            ' Axis3 is Axis1 × Axis2. The second product then replaces Axis2 with Axis3 × Axis1,
            ' which is perpendicular to Axis1 and still lies in the plane. If either call returns
            ' False, T is not filled.
            frameFound = xMath.CrossProduct(Axis1, Axis2, Axis3, 0.000001)
            If frameFound Then
                frameFound = xMath.CrossProduct(Axis3, Axis1, Axis2, 0.000001)
                If frameFound Then
                    ReDim T(3, 3)
                    T(1, 1) = Axis1(1)
                    T(2, 1) = Axis1(2)
                    T(3, 1) = Axis1(3)

                    T(1, 2) = Axis2(1)
                    T(2, 2) = Axis2(2)
                    T(3, 2) = Axis2(3)

                    T(1, 3) = Axis3(1)
                    T(2, 3) = Axis3(2)
                    T(3, 3) = Axis3(3)
                End If
            End If
        Else
            Return False
        End If
        Return frameFound
    End Function
    Public Function FindIntersectionOfLineWithPlane(ByVal Px1 As Double, ByVal pY1 As Double, ByVal Pz1 As Double, ByVal Px2 As Double, ByVal Py2 As Double, ByVal Pz2 As Double, ByRef OutPx As Double, ByRef outPy As Double, ByRef outPz As Double) As Boolean
        Dim factor As Double
        Dim denom As Double
        ' denom is zero when the line is parallel to the plane or the coefficients are unset; in
        ' that case the outputs are not written.
        denom = ConstA * (Px1 - Px2) + ConstB * (pY1 - Py2) + ConstC * (Pz1 - Pz2)
        If denom <> 0.0 Then
            ' factor is where the plane expression reaches zero, measured along P1 to P2. It is
            ' not limited to 0..1, so the whole line is intersected, not just the segment. For z =
            ' 0, P1 = (0,0,2) and P2 = (0,0,-2): denom = 4, factor = 0.5, and the result is
            ' (0,0,0).
            factor = (ConstA * Px1 + ConstB * pY1 + ConstC * Pz1 + ConstD) / denom
            OutPx = Px1 + factor * (Px2 - Px1)
            outPy = pY1 + factor * (Py2 - pY1)
            outPz = Pz1 + factor * (Pz2 - Pz1)
        Else
            Return False
        End If
        Return True

    End Function
    Public Function TransformFromGlobalToScreen(ByVal Inx As Double, ByVal InY As Double, ByVal InZ As Double, ByRef Xp As Double, ByRef Yp As Double, ByRef Zp As Double, ByRef Hp As Double) As Boolean
        Return True
    End Function
    Sub dispose()

        Finalize()
    End Sub
End Class
End Namespace
