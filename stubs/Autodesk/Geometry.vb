' Stand-in for the CAD host's geometry API (Autodesk.AutoCAD.Geometry): the plug-ins cannot have
' the host, so these small types do the same arithmetic for the members the plug-ins call.
Namespace Autodesk.AutoCAD.Geometry

    Public Class Tolerance
        Public Shared ReadOnly Property [Global] As New Tolerance()
        Public ReadOnly Property EqualPoint As Double = 0.0000000001
    End Class

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Function GetDistanceTo(pt As Point2d) As Double
            Return Math.Sqrt((pt.X - X) ^ 2 + (pt.Y - Y) ^ 2)
        End Function

        Public Function GetVectorTo(pt As Point2d) As Vector2d
            Return New Vector2d(pt.X - X, pt.Y - Y)
        End Function

        Public Function IsEqualTo(pt As Point2d) As Boolean
            Return GetDistanceTo(pt) <= Tolerance.[Global].EqualPoint
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property

        ''' <summary> Angle from +X, counterclockwise, in [0, 2π). </summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(Y, X)
                If a < 0 Then a += 2 * Math.PI
                If a >= 2 * Math.PI Then a -= 2 * Math.PI
                Return a
            End Get
        End Property
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function GetDistanceTo(pt As Point3d) As Double
            Return Math.Sqrt((pt.X - X) ^ 2 + (pt.Y - Y) ^ 2 + (pt.Z - Z) ^ 2)
        End Function

        Public Function GetVectorTo(pt As Point3d) As Vector3d
            Return New Vector3d(pt.X - X, pt.Y - Y, pt.Z - Z)
        End Function

        Public Function IsEqualTo(pt As Point3d) As Boolean
            Return GetDistanceTo(pt) <= Tolerance.[Global].EqualPoint
        End Function

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me, 1)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            Return New Vector3d(X / l, Y / l, Z / l)
        End Function

        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim p As Point3d = m.Apply(New Point3d(X, Y, Z), 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
    End Structure

    ''' <summary> A 4x4 affine matrix, row-major, acting on column vectors. </summary>
    Public Structure Matrix3d
        Private m As Double(,)

        Private Function Cells() As Double(,)
            If m Is Nothing Then
                Return New Double(3, 3) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}
            End If
            Return m
        End Function

        ''' <summary>
        ''' This stub takes a 4x4 array, whereas AutoCAD's Matrix3d constructor takes a flat array
        ''' of 16 values.
        ''' </summary>
        Public Sub New(cells As Double(,))
            m = cells
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double(3, 3) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}})
            End Get
        End Property

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double(3, 3) {{1, 0, 0, v.X}, {0, 1, 0, v.Y}, {0, 0, 1, v.Z}, {0, 0, 0, 1}})
        End Function

        ''' <summary> Rotation by angle (counterclockwise looking down the axis) about an axis through center. </summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim r As Double(,) = {
                {t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0},
                {t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0},
                {t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0},
                {0, 0, 0, 1}}
            Dim rot As New Matrix3d(r)
            Return Displacement(New Vector3d(center.X, center.Y, center.Z)) * rot * Displacement(New Vector3d(-center.X, -center.Y, -center.Z))
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x As Double(,) = a.Cells(), y As Double(,) = b.Cells()
            Dim r(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim sum As Double = 0
                    For k As Integer = 0 To 3
                        sum += x(i, k) * y(k, j)
                    Next
                    r(i, j) = sum
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        ''' <summary> Inverse of an affine matrix (Gauss-Jordan on the 4x4). </summary>
        Public Function Inverse() As Matrix3d
            Dim a As Double(,) = CType(Cells().Clone(), Double(,))
            Dim r As Double(,) = Identity.Cells()
            For col As Integer = 0 To 3
                Dim pivot As Integer = col
                For row As Integer = col + 1 To 3
                    If Math.Abs(a(row, col)) > Math.Abs(a(pivot, col)) Then pivot = row
                Next
                If Math.Abs(a(pivot, col)) < 1.0E-300 Then
                    Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "Matrix is singular")
                End If
                For k As Integer = 0 To 3
                    Dim tmp As Double = a(col, k) : a(col, k) = a(pivot, k) : a(pivot, k) = tmp
                    tmp = r(col, k) : r(col, k) = r(pivot, k) : r(pivot, k) = tmp
                Next
                Dim d As Double = a(col, col)
                For k As Integer = 0 To 3
                    a(col, k) /= d
                    r(col, k) /= d
                Next
                For row As Integer = 0 To 3
                    If row <> col Then
                        Dim f As Double = a(row, col)
                        For k As Integer = 0 To 3
                            a(row, k) -= f * a(col, k)
                            r(row, k) -= f * r(col, k)
                        Next
                    End If
                Next
            Next
            Return New Matrix3d(r)
        End Function

        ''' <summary> w = 1 maps a point, w = 0 a vector. </summary>
        Friend Function Apply(p As Point3d, w As Double) As Point3d
            Dim c As Double(,) = Cells()
            Return New Point3d(c(0, 0) * p.X + c(0, 1) * p.Y + c(0, 2) * p.Z + c(0, 3) * w,
                               c(1, 0) * p.X + c(1, 1) * p.Y + c(1, 2) * p.Z + c(1, 3) * w,
                               c(2, 0) * p.X + c(2, 1) * p.Y + c(2, 2) * p.Z + c(2, 3) * w)
        End Function

        ''' <summary> The rotation the matrix applies in the XY plane (angle of the mapped X axis). </summary>
        Friend Function PlanRotation() As Double
            Dim v As Point3d = Apply(New Point3d(1, 0, 0), 0)
            Return New Vector2d(v.X, v.Y).Angle
        End Function

        ''' <summary> Length that a unit X vector gets. </summary>
        Friend Function PlanScale() As Double
            Dim v As Point3d = Apply(New Point3d(1, 0, 0), 0)
            Return Math.Sqrt(v.X * v.X + v.Y * v.Y + v.Z * v.Z)
        End Function
    End Structure

End Namespace
