' Stand-in for the civil-design add-on's TIN surfaces: triangles kept in the drawing, and the
' elevation at a point interpolated in the triangle under it. In the drawing file a surface is
'     TINSURFACE|name=DESIGN|triangles=x,y,z;x,y,z;x,y,z/x,y,z;x,y,z;x,y,z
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

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "TINSURFACE"
            End Get
        End Property

        ''' <summary>
        ''' The plane of the first triangle that holds (x, y) in plan, edges included; off every
        ''' triangle it throws PointNotOnEntityException.
        ''' </summary>
        Public Function FindElevationAtXY(x As Double, y As Double) As Double
            Const eps As Double = 0.000000001
            For Each t As Point3d() In Triangles
                Dim a As Point3d = t(0), b As Point3d = t(1), c As Point3d = t(2)
                Dim area As Double = (b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)
                If Math.Abs(area) < eps Then Continue For
                ' Barycentric weights of b and c; a takes the rest.
                Dim wb As Double = ((x - a.X) * (c.Y - a.Y) - (c.X - a.X) * (y - a.Y)) / area
                Dim wc As Double = ((b.X - a.X) * (y - a.Y) - (x - a.X) * (b.Y - a.Y)) / area
                Dim wa As Double = 1 - wb - wc
                If wa >= -eps AndAlso wb >= -eps AndAlso wc >= -eps Then Return wa * a.Z + wb * b.Z + wc * c.Z
            Next
            Throw New PointNotOnEntityException("The point " & x & "," & y & " is not on the surface " & Name & ".")
        End Function

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                If Triangles.Count = 0 Then Return Nothing
                Return Extents3d.Around(Triangles.SelectMany(Function(t) t))
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag("name") = Name
            bag("triangles") = String.Join("/", Triangles.Select(Function(t) String.Join(";", t.Select(Function(p) StandIn.PropertyBag.FormatPoint(p)))))
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Name = If(bag("name"), "")
            For Each tri As String In If(bag("triangles"), "").Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim pts As Point3d() = tri.Split(";"c).Select(Function(s) StandIn.PropertyBag.ParsePoint(s.Trim())).ToArray()
                If pts.Length <> 3 Then Throw New FormatException("A triangle needs three points: " & tri)
                Triangles.Add(pts)
            Next
        End Sub
    End Class

End Namespace
