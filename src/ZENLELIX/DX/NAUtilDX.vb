Namespace Global.ZENLELIX.NAUtil.DX

    Public NotInheritable Class xMath
        ''' <summary>
        ''' c = a x b made unit (1-based 3-vectors). False, and c unchanged, when |a x b| is below inTol.
        ''' </summary>
        Public Shared Function CrossProduct(ByVal a() As Double, ByVal b() As Double, ByRef c() As Double, ByVal inTol As Double) As Boolean
            Dim x As Double = a(2) * b(3) - a(3) * b(2), y As Double = a(3) * b(1) - a(1) * b(3), z As Double = a(1) * b(2) - a(2) * b(1)
            Dim l As Double = Math.Sqrt(x * x + y * y + z * z)
            If l < inTol Then Return False
            c(1) = x / l : c(2) = y / l : c(3) = z / l
            Return True
        End Function
    End Class

    ''' <summary>T is 1-based 3 x 3 with the local axes in its columns; (x0, y0, z0) is the local origin.</summary>
    Public NotInheritable Class xTransform
        Public Shared Sub TransformPointLocaltoGlobal(ByVal x0 As Double, ByVal y0 As Double, ByVal z0 As Double, ByVal T(,) As Double, ByVal xl As Double, ByVal yl As Double, ByVal zl As Double, ByRef xg As Double, ByRef yg As Double, ByRef zg As Double)
            xg = x0 + T(1, 1) * xl + T(1, 2) * yl + T(1, 3) * zl
            yg = y0 + T(2, 1) * xl + T(2, 2) * yl + T(2, 3) * zl
            zg = z0 + T(3, 1) * xl + T(3, 2) * yl + T(3, 3) * zl
        End Sub
        Public Shared Sub TransformPointGlobaltoLocal(ByVal x0 As Double, ByVal y0 As Double, ByVal z0 As Double, ByVal T(,) As Double, ByVal xg As Double, ByVal yg As Double, ByVal zg As Double, ByRef xl As Double, ByRef yl As Double, ByRef zl As Double)
            xl = T(1, 1) * (xg - x0) + T(2, 1) * (yg - y0) + T(3, 1) * (zg - z0)
            yl = T(1, 2) * (xg - x0) + T(2, 2) * (yg - y0) + T(3, 2) * (zg - z0)
            zl = T(1, 3) * (xg - x0) + T(2, 3) * (yg - y0) + T(3, 3) * (zg - z0)
        End Sub
    End Class

    Public NotInheritable Class xMathCurve
        ''' <summary>inValue snapped to the nearest multiple of inLeastCount.</summary>
        Public Shared Function ModifyCoordinate(ByVal inLeastCount As Double, ByVal inValue As Double) As Double
            Return Math.Round(inValue / inLeastCount) * inLeastCount
        End Function
    End Class

End Namespace
