' Stand-in for the civil-design add-on's TIN surfaces: triangles kept in the drawing, and the
' elevation at a point interpolated in the triangle under it.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.Civil.DatabaseServices

    ''' <summary> Base of the civil surfaces. </summary>
    Public MustInherit Class Surface
        Inherits Entity

        Public Property Name As String = ""
    End Class

    ''' <summary> A surface of triangles; the elevation at a point is interpolated in the triangle under it. </summary>
    Public Class TinSurface
        Inherits Surface

        Friend ReadOnly Triangles As New List(Of Point3d())

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "AECC_TIN_SURFACE"
            End Get
        End Property

        Public Function FindElevationAtXY(x As Double, y As Double) As Double
            Throw New NotImplementedException("TinSurface.FindElevationAtXY")
        End Function
    End Class

End Namespace
