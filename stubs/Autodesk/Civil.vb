' Stand-in for the civil-design add-on's API (Autodesk.Civil): COGO points, point groups with
' number-range queries, point styles and TIN surfaces, kept in the same in-memory drawing as the
' other objects and written to the stand-in's drawing file with them.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Namespace Autodesk.Civil

    ''' <summary> Thrown when a surface is asked for an elevation outside it. </summary>
    Public Class PointNotOnEntityException
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Civil.ApplicationServices

    Public NotInheritable Class CivilApplication
        ''' <summary> The civil view of the active document's drawing. </summary>
        Public Shared ReadOnly Property ActiveDocument As CivilDocument
            Get
                Return New CivilDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database)
            End Get
        End Property
    End Class

    Public Class CivilDocument
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public ReadOnly Property CogoPoints As CogoPointCollection
            Get
                Return New CogoPointCollection(db)
            End Get
        End Property

        Public ReadOnly Property PointGroups As PointGroupCollection
            Get
                Return New PointGroupCollection(db)
            End Get
        End Property

        Public ReadOnly Property Styles As StylesRoot
            Get
                Return New StylesRoot(db)
            End Get
        End Property

        Public Function GetSurfaceIds() As ObjectIdCollection
            Return New ObjectIdCollection(db.ModelSpaceEntities().OfType(Of Surface)().Select(Function(s) s.ObjectId))
        End Function
    End Class

    Public Class StylesRoot
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public ReadOnly Property PointStyles As PointStyleCollection
            Get
                Return New PointStyleCollection(db)
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Civil.DatabaseServices

    ''' <summary> A COGO point: a numbered survey point with a description. </summary>
    Public Class CogoPoint
        Inherits Entity

        Public Property PointNumber As UInteger
        Public Property RawDescription As String = ""
        Public Property LabelStyleId As ObjectId
        Private loc As Point3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "AECC_COGO_POINT"
            End Get
        End Property

        Public ReadOnly Property Location As Point3d
            Get
                Return loc
            End Get
        End Property

        Public Property Easting As Double
            Get
                Return loc.X
            End Get
            Set(value As Double)
                loc = New Point3d(value, loc.Y, loc.Z)
            End Set
        End Property

        Public Property Northing As Double
            Get
                Return loc.Y
            End Get
            Set(value As Double)
                loc = New Point3d(loc.X, value, loc.Z)
            End Set
        End Property

        ''' <summary> Location.Z follows it; NaN means no elevation. </summary>
        Public Property Elevation As Double
            Get
                Return loc.Z
            End Get
            Set(value As Double)
                loc = New Point3d(loc.X, loc.Y, value)
            End Set
        End Property

        Friend Sub SetLocation(p As Point3d)
            loc = p
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            loc = loc.TransformBy(transform)
        End Sub

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Dim z As Double = If(Double.IsNaN(loc.Z), 0, loc.Z)
                Dim p As New Point3d(loc.X, loc.Y, z)
                Return New Extents3d(p, p)
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag("number") = PointNumber.ToString(Globalization.CultureInfo.InvariantCulture)
            bag.SetPoint("location", loc)
            bag("description") = RawDescription
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            PointNumber = UInteger.Parse(bag("number"), Globalization.CultureInfo.InvariantCulture)
            loc = bag.GetPoint("location")
            RawDescription = If(bag("description"), "")
        End Sub
    End Class

    Public Class CogoPointCollection
        Implements IEnumerable

        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Friend Function Points() As IEnumerable(Of CogoPoint)
            Return db.ModelSpaceEntities().OfType(Of CogoPoint)()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Points().Count()
            End Get
        End Property

        ''' <summary> Adds a point at the location; it takes the next free point number. </summary>
        Public Function Add(location As Point3d, useNextPointNumber As Boolean) As ObjectId
            ' The useNextPointNumber argument is ignored in this stub, unlike Civil 3D, which uses
            ' it to choose how the new point is numbered. Here the new point always takes the
            ' lowest unused number counting from 1, so with points 1, 2 and 4 in the drawing it
            ' gets 3. Erased points do not count as used.
            Dim used As New HashSet(Of UInteger)(Points().Select(Function(p) p.PointNumber))
            Dim n As UInteger = 1
            Do While used.Contains(n)
                n += 1UI
            Loop
            Dim pt As New CogoPoint With {.PointNumber = n}
            pt.SetLocation(location)
            Return db.ModelSpace.AppendEntity(pt)
        End Function

        Public Function GetPointByPointNumber(pointNumber As UInteger) As ObjectId
            Dim pt As CogoPoint = Points().FirstOrDefault(Function(p) p.PointNumber = pointNumber)
            If pt Is Nothing Then Throw New ArgumentException("No COGO point number " & pointNumber)
            Return pt.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Points().Select(Function(p) p.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public MustInherit Class PointGroupQuery
    End Class

    ''' <summary> Point numbers as ranges, e.g. "1-3,5-6". </summary>
    Public Class StandardPointGroupQuery
        Inherits PointGroupQuery

        Public Property IncludeNumbers As String = ""

        ''' <summary> True when the number lies in one of the ranges. </summary>
        Friend Function Includes(n As UInteger) As Boolean
            For Each part As String In If(IncludeNumbers, "").Split(","c)
                Dim p As String = part.Trim()
                If p.Length = 0 Then Continue For
                Dim dash As Integer = p.IndexOf("-"c)
                If dash > 0 Then
                    Dim a As UInteger = UInteger.Parse(p.Substring(0, dash).Trim())
                    Dim b As UInteger = UInteger.Parse(p.Substring(dash + 1).Trim())
                    If n >= a AndAlso n <= b Then Return True
                ElseIf UInteger.Parse(p) = n Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary> A named group of COGO points; the all-points group holds every point. </summary>
    Public Class PointGroup
        Inherits DBObject

        Public Property Name As String
        Public Property Description As String = ""
        Public Property PointLabelStyleId As ObjectId
        Friend IsAllPoints As Boolean
        Private styleId As ObjectId
        ' A style read from the drawing file after the group: its handle, found once the file is read.
        Private styleHandle As String
        Private fileObjects As Dictionary(Of String, DBObject)
        Private query As New StandardPointGroupQuery()
        Private numbers As UInteger()

        Public Property PointStyleId As ObjectId
            Get
                Dim style As DBObject = Nothing
                If styleHandle IsNot Nothing AndAlso fileObjects.TryGetValue(styleHandle, style) Then
                    styleId = style.ObjectId
                    styleHandle = Nothing
                End If
                Return styleId
            End Get
            Set(value As ObjectId)
                styleId = value
                styleHandle = Nothing
            End Set
        End Property

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "POINTGROUP"
            End Get
        End Property

        Public Sub SetQuery(query As PointGroupQuery)
            ' This stub accepts only a StandardPointGroupQuery and throws an InvalidCastException
            ' for any other query type. Civil 3D also accepts custom point group queries.
            Me.query = DirectCast(query, StandardPointGroupQuery)
        End Sub

        ''' <summary> Takes the points that the query names now. </summary>
        Public Sub Update()
            numbers = New CogoPointCollection(Db).Points().Select(Function(p) p.PointNumber).
                Where(Function(n) IsAllPoints OrElse query.Includes(n)).OrderBy(Function(n) n).ToArray()
        End Sub

        Public Function GetPointNumbers() As UInteger()
            If IsAllPoints OrElse numbers Is Nothing Then Update()
            Return numbers.ToArray()
        End Function

        Public ReadOnly Property PointsCount As Integer
            Get
                Return GetPointNumbers().Length
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            bag("name") = Name
            bag("description") = Description
            bag.SetBool("all", IsAllPoints)
            bag("include") = query.IncludeNumbers
            If Not PointStyleId.IsNull Then bag("style") = PointStyleId.Target.Handle.ToString()
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            Name = bag("name")
            Description = If(bag("description"), "")
            IsAllPoints = bag.GetBool("all")
            query.IncludeNumbers = If(bag("include"), "")
        End Sub

        Friend Overrides Sub Loaded(bag As StandIn.PropertyBag, byHandle As Dictionary(Of String, DBObject))
            styleHandle = bag("style")
            fileObjects = byHandle
        End Sub
    End Class

    Public Class PointGroupCollection
        Implements IEnumerable

        Public Const AllPointsName As String = "_All Points"
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
            If Not Groups().Any(Function(g) g.IsAllPoints) Then
                db.AddObject(New PointGroup With {.Name = AllPointsName, .IsAllPoints = True, .Description = "Все точки"}, Nothing, False)
            End If
        End Sub

        Private Function Groups() As IEnumerable(Of PointGroup)
            Return db.Objects.OfType(Of PointGroup)().Where(Function(g) Not g.IsErased)
        End Function

        Public ReadOnly Property AllPointsPointGroupId As ObjectId
            Get
                Return Groups().First(Function(g) g.IsAllPoints).ObjectId
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Groups().Count()
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Groups().Any(Function(g) g.Name = name)
        End Function

        Public Function Add(name As String) As ObjectId
            Return db.AddObject(New PointGroup With {.Name = name}, Nothing)
        End Function

        Public Sub UpdateAllPointGroups()
            For Each g As PointGroup In Groups().ToList()
                g.Update()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Groups().Select(Function(g) g.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Autodesk.Civil.DatabaseServices.Styles

    Public Enum PointMarkerDisplayType
        UseDefaultMarker = 0
        UseCustomMarker = 1
        UseSymbolForMarker = 2
    End Enum

    Public Enum CustomMarkerType
        CustomMarkerDot = 0
        CustomMarkerNone = 1
        CustomMarkerPlus = 2
        CustomMarkerX = 3
        CustomMarkerVertical = 4
    End Enum

    Public Enum CustomMarkerSuperimposeType
        None = 0
        Circle = 1
        Square = 2
        SquareCircle = 3
    End Enum

    Public Class DisplayStyle
        Public Property Color As Autodesk.AutoCAD.Colors.Color
        Public Property Visible As Boolean
    End Class

    Public Class PointStyle
        Inherits DBObject

        Public Property Name As String
        Public Property MarkerType As PointMarkerDisplayType
        Public Property CustomMarkerStyle As CustomMarkerType
        Public Property CustomMarkerSuperimposeStyle As CustomMarkerSuperimposeType
        Private ReadOnly plan As New DisplayStyle()
        Private ReadOnly model As New DisplayStyle()

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "POINTSTYLE"
            End Get
        End Property

        Public Function GetMarkerDisplayStylePlan() As DisplayStyle
            Return plan
        End Function

        Public Function GetMarkerDisplayStyleModel() As DisplayStyle
            Return model
        End Function

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            bag("name") = Name
            bag("marker") = MarkerType.ToString()
            bag("custom") = CustomMarkerStyle.ToString()
            bag("superimpose") = CustomMarkerSuperimposeStyle.ToString()
            If plan.Color IsNot Nothing Then bag.SetInt("color", plan.Color.ColorIndex)
            bag.SetBool("planvisible", plan.Visible)
            bag.SetBool("modelvisible", model.Visible)
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            Name = bag("name")
            If bag("marker") IsNot Nothing Then MarkerType = CType([Enum].Parse(GetType(PointMarkerDisplayType), bag("marker")), PointMarkerDisplayType)
            If bag("custom") IsNot Nothing Then CustomMarkerStyle = CType([Enum].Parse(GetType(CustomMarkerType), bag("custom")), CustomMarkerType)
            If bag("superimpose") IsNot Nothing Then CustomMarkerSuperimposeStyle = CType([Enum].Parse(GetType(CustomMarkerSuperimposeType), bag("superimpose")), CustomMarkerSuperimposeType)
            If bag("color") IsNot Nothing Then plan.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(bag.GetInt("color")))
            plan.Visible = bag.GetBool("planvisible")
            model.Visible = bag.GetBool("modelvisible")
        End Sub
    End Class

    Public Class PointStyleCollection
        Implements IEnumerable

        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Private Function Styles() As IEnumerable(Of PointStyle)
            Return db.Objects.OfType(Of PointStyle)().Where(Function(s) Not s.IsErased)
        End Function

        Public Function Contains(name As String) As Boolean
            Return Styles().Any(Function(s) s.Name = name)
        End Function

        Public Function Add(name As String) As ObjectId
            Return db.AddObject(New PointStyle With {.Name = name}, Nothing)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Styles().Select(Function(s) s.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

End Namespace
