' Stand-in for the CAD host's entities (points, texts, polylines, lines): their geometry, their
' transformation and their bounds, worked out in memory.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Enum LineWeight
        ByLayer = -1
        ByBlock = -2
        ByLineWeightDefault = -3
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
    End Enum

    Public MustInherit Class Entity
        Inherits DBObject

        Public Property Layer As String = "0"
        ''' <summary> 256 = by layer. </summary>
        Public Property ColorIndex As Integer = 256
        Public Property Linetype As String = "ByLayer"
        Public Property LinetypeScale As Double = 1
        Public Property LineWeight As LineWeight = LineWeight.ByLayer

        ''' <summary> The DXF name that selection filters compare with DxfCode.Start. </summary>
        Friend MustOverride ReadOnly Property DxfName As String

        ''' <summary> Entities that the plug-ins move or turn override this. </summary>
        Public Overridable Sub TransformBy(transform As Matrix3d)
            ' Any entity without an override throws NotSupportedException in this stub, whereas
            ' AutoCAD's Entity.TransformBy transforms every kind of entity.
            Throw New NotSupportedException("TransformBy: " & [GetType]().Name)
        End Sub

        ''' <summary> Nothing when the entity has no extent. </summary>
        Public Overridable ReadOnly Property Bounds As Extents3d?
            Get
                ' AutoCAD works out geometric extents for each entity, but in this stub an entity
                ' that does not override Bounds has none.
                Return Nothing
            End Get
        End Property

        ''' <summary> The point a window selection tests (inside the window = selected). </summary>
        Friend Overridable ReadOnly Property SelectionPoints As IEnumerable(Of Point3d)
            Get
                Dim b As Extents3d? = Bounds
                If b.HasValue Then Return {b.Value.MinPoint, b.Value.MaxPoint}
                Return {}
            End Get
        End Property

        ''' <summary> The drawing's defaults for a new entity: layer "0", colour, linetype and weight by layer. </summary>
        Public Sub SetDatabaseDefaults(db As Database)
            ' The db argument is ignored and fixed values are set. AutoCAD's SetDatabaseDefaults
            ' takes the drawing's current layer, colour, linetype, linetype scale and lineweight
            ' instead.
            Layer = "0"
            ColorIndex = 256
            Linetype = "ByLayer"
            LinetypeScale = 1
            LineWeight = LineWeight.ByLayer
        End Sub

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return DxfName
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            bag("layer") = Layer
            bag.SetInt("color", ColorIndex)
            If Linetype <> "ByLayer" Then bag("linetype") = Linetype
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            Layer = If(bag("layer"), "0")
            ColorIndex = bag.GetInt("color", 256)
            Linetype = If(bag("linetype"), "ByLayer")
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity

        Public Property Position As Point3d

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POINT"
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Return New Extents3d(Position, Position)
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag.SetPoint("position", Position)
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Position = bag.GetPoint("position")
        End Sub
    End Class

    ''' <summary>
    ''' Single-line text. A character is taken as 0.8 of the height wide, so Bounds follow the text
    ''' and its height; left/base text hangs on Position, any other justification on AlignmentPoint.
    ''' </summary>
    Public Class DBText
        Inherits Entity

        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 2.5
        Public Property Rotation As Double
        Public Property TextString As String = ""
        Public Property HorizontalMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Public Property VerticalMode As TextVerticalMode = TextVerticalMode.TextBase
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property TextStyleId As ObjectId

        Friend Const CharacterWidth As Double = 0.8

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Friend ReadOnly Property IsLeftBase As Boolean
            Get
                Return HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return If(TextString, "").Length * CharacterWidth * Height
            End Get
        End Property

        ''' <summary> Corner of the text box (left, base) seen from the anchor, in the text's own axes. </summary>
        Private Function AnchorOffset() As Vector2d
            Dim dx As Double = 0, dy As Double = 0
            ' TextAlign and TextFit keep dx = 0 here, so they sit at AlignmentPoint like left
            ' text, and TextBottom keeps dy = 0 like TextBase. In AutoCAD, aligned and fit text
            ' spans from Position to AlignmentPoint, and bottom text lies below the baseline.
            Select Case HorizontalMode
                Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid
                    dx = -Width / 2
                Case TextHorizontalMode.TextRight
                    dx = -Width
            End Select
            Select Case VerticalMode
                Case TextVerticalMode.TextVerticalMid
                    dy = -Height / 2
                Case TextVerticalMode.TextTop
                    dy = -Height
            End Select
            If HorizontalMode = TextHorizontalMode.TextMid Then dy = -Height / 2
            Return New Vector2d(dx, dy)
        End Function

        ''' <summary> Recomputes Position from AlignmentPoint for justified text. </summary>
        Public Sub AdjustAlignment(db As Database)
            If IsLeftBase Then Return
            Dim o As Vector2d = AnchorOffset()
            ' db is ignored, and the offset comes from the assumed character width, whereas
            ' AutoCAD measures the text with its style's font.
            Dim c As Double = Math.Cos(Rotation), s As Double = Math.Sin(Rotation)
            Position = New Point3d(AlignmentPoint.X + o.X * c - o.Y * s, AlignmentPoint.Y + o.X * s + o.Y * c, AlignmentPoint.Z)
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            AlignmentPoint = AlignmentPoint.TransformBy(transform)
            ' Normal is left untouched, unlike AutoCAD's DBText, which transforms its normal as
            ' well.
            Rotation = NormalizeAngle(Rotation + transform.PlanRotation())
            Height *= transform.PlanScale()
        End Sub

        Friend Shared Function NormalizeAngle(a As Double) As Double
            a = a Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Dim anchor As Point3d = If(IsLeftBase, Position, AlignmentPoint)
                Dim o As Vector2d = AnchorOffset()
                Dim c As Double = Math.Cos(Rotation), s As Double = Math.Sin(Rotation)
                Dim corners As New List(Of Point3d)
                For Each v As Vector2d In {New Vector2d(o.X, o.Y), New Vector2d(o.X + Width, o.Y), New Vector2d(o.X, o.Y + Height), New Vector2d(o.X + Width, o.Y + Height)}
                    corners.Add(New Point3d(anchor.X + v.X * c - v.Y * s, anchor.Y + v.X * s + v.Y * c, anchor.Z))
                Next
                Return Extents3d.Around(corners)
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag("text") = TextString
            bag.SetPoint("position", Position)
            If Not IsLeftBase Then bag.SetPoint("alignment", AlignmentPoint)
            bag.SetDouble("height", Height)
            bag.SetDouble("rotation", Rotation)
            bag("hmode") = HorizontalMode.ToString()
            bag("vmode") = VerticalMode.ToString()
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            TextString = If(bag("text"), "")
            Position = bag.GetPoint("position")
            AlignmentPoint = If(bag("alignment") Is Nothing, Position, bag.GetPoint("alignment"))
            Height = bag.GetDouble("height", 2.5)
            Rotation = bag.GetDouble("rotation")
            If bag("hmode") IsNot Nothing Then HorizontalMode = CType([Enum].Parse(GetType(TextHorizontalMode), bag("hmode")), TextHorizontalMode)
            If bag("vmode") IsNot Nothing Then VerticalMode = CType([Enum].Parse(GetType(TextVerticalMode), bag("vmode")), TextVerticalMode)
        End Sub
    End Class

    ''' <summary> Lightweight polyline: 2D vertices with widths at an elevation. </summary>
    Public Class Polyline
        Inherits Entity

        Private Structure Vertex
            Public Point As Point2d
            Public Bulge As Double
            Public StartWidth As Double
            Public EndWidth As Double
        End Structure

        Private ReadOnly vertices As New List(Of Vertex)
        Public Property Elevation As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            vertices.Insert(index, New Vertex With {.Point = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Private Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(vertices(index).Point.X, vertices(index).Point.Y, Elevation)
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Bulges and widths are kept as they are, whereas AutoCAD's polyline scales the widths
            ' with the matrix and reverses the bulges when it mirrors.
            For i As Integer = 0 To vertices.Count - 1
                Dim v As Vertex = vertices(i)
                Dim p As Point3d = New Point3d(v.Point.X, v.Point.Y, Elevation).TransformBy(transform)
                v.Point = New Point2d(p.X, p.Y)
                vertices(i) = v
            Next
            If vertices.Count > 0 Then Elevation = New Point3d(0, 0, Elevation).TransformBy(transform).Z
        End Sub

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                If vertices.Count = 0 Then Return Nothing
                ' Only the vertices count here, so a bulged segment's arc and the segment widths
                ' are left out of the box, unlike AutoCAD.
                Return Extents3d.Around(Enumerable.Range(0, vertices.Count).Select(Function(i) GetPoint3dAt(i)))
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag.SetDouble("elevation", Elevation)
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            bag("vertices") = String.Join(";", vertices.Select(Function(v) String.Join(",", {v.Point.X, v.Point.Y, v.Bulge, v.StartWidth, v.EndWidth}.Select(Function(d) d.ToString("R", inv)))))
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Elevation = bag.GetDouble("elevation")
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(bag("vertices")) Then Return
            For Each v As String In bag("vertices").Split(";"c)
                Dim d As Double() = v.Split(","c).Select(Function(x) Double.Parse(x, inv)).ToArray()
                AddVertexAt(vertices.Count, New Point2d(d(0), d(1)), If(d.Length > 2, d(2), 0), If(d.Length > 3, d(3), 0), If(d.Length > 4, d(4), 0))
            Next
        End Sub
    End Class

    Public Class Line
        Inherits Entity

        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1
            EndPoint = pointer2
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform)
            EndPoint = EndPoint.TransformBy(transform)
        End Sub

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Return Extents3d.Around({StartPoint, EndPoint})
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag.SetPoint("start", StartPoint)
            bag.SetPoint("end", EndPoint)
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            StartPoint = bag.GetPoint("start")
            EndPoint = bag.GetPoint("end")
        End Sub
    End Class

End Namespace
