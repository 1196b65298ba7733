' Stand-in for the CAD host's block references, attributes and dynamic block properties, and for
' copying block definitions and dimension styles from another drawing (Database.Insert).
' Dynamic properties here are named values that a block definition lists with their defaults and
' each reference keeps for itself; the stand-in does not redraw the block from them.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class AttributeDefinition
        Inherits DBText

        Public Property Tag As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag("tag") = Tag
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Tag = If(bag("tag"), "")
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText

        Public Property Tag As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property

        ''' <summary> Takes the definition's tag, text and look, placed by the block's transform. </summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag
            TextString = definition.TextString
            Position = definition.Position
            AlignmentPoint = definition.AlignmentPoint
            Height = definition.Height
            Rotation = definition.Rotation
            HorizontalMode = definition.HorizontalMode
            VerticalMode = definition.VerticalMode
            Normal = definition.Normal
            TextStyleId = definition.TextStyleId
            Layer = definition.Layer
            ColorIndex = definition.ColorIndex
            Linetype = definition.Linetype
            TransformBy(blockTransform)
        End Sub

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag("tag") = Tag
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Tag = If(bag("tag"), "")
        End Sub
    End Class

    ''' <summary> The attributes of a block reference; enumerating gives their ids. </summary>
    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly owner As BlockReference

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        ''' <summary> Puts the attribute into the drawing, owned by the block reference. </summary>
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            If owner.Db Is Nothing Then Throw New Exception(ErrorStatus.NotInDatabase, "Block reference is not in a database")
            owner.Attributes.Add(attribute)
            Return owner.Db.AddObject(attribute, owner)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return owner.Attributes.Where(Function(a) Not a.IsErased).Select(Function(a) a.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public Class DynamicBlockReferenceProperty
        Public ReadOnly Property PropertyName As String
        Public Property Value As Object

        Friend Sub New(name As String, value As Object)
            PropertyName = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Named values; in the drawing file one field "dynamic=Name=value;Name=value" (numbers).
    ''' </summary>
    Public Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of DynamicBlockReferenceProperty)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Friend Function Format() As String
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Return String.Join(";", Items.Select(Function(p) p.PropertyName & "=" & Convert.ToDouble(p.Value, inv).ToString("R", inv)))
        End Function

        Friend Sub Parse(text As String)
            Items.Clear()
            For Each pair As String In text.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim eq As Integer = pair.LastIndexOf("="c)
                Items.Add(New DynamicBlockReferenceProperty(pair.Substring(0, eq).Trim(),
                          Double.Parse(pair.Substring(eq + 1), Globalization.CultureInfo.InvariantCulture)))
            Next
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactor As Double = 1
        Public Property BlockTableRecord As ObjectId

        Friend ReadOnly Attributes As New List(Of AttributeReference)
        Private attributeItems As AttributeCollection
        Private dynamicItems As DynamicBlockReferencePropertyCollection

        Friend Sub New()
        End Sub

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        ''' <summary> The block definition, Nothing when the id names none. </summary>
        Private Function Definition() As Global.Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
            If BlockTableRecord.IsNull OrElse BlockTableRecord.IsErased Then Return Nothing
            Return TryCast(BlockTableRecord.Target, Global.Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
        End Function

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                If attributeItems Is Nothing Then attributeItems = New AttributeCollection(Me)
                Return attributeItems
            End Get
        End Property

        ''' <summary> Made from the definition's properties and their defaults when first asked for. </summary>
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                If dynamicItems Is Nothing Then
                    dynamicItems = New DynamicBlockReferencePropertyCollection()
                    Dim def As Global.Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Definition()
                    If def IsNot Nothing Then
                        For Each p As DynamicBlockReferenceProperty In def.DynamicProperties.Items
                            dynamicItems.Items.Add(New DynamicBlockReferenceProperty(p.PropertyName, p.Value))
                        Next
                    End If
                End If
                Return dynamicItems
            End Get
        End Property

        ''' <summary> Block coordinates to world: scale, rotation about Z, then the move to Position. </summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim c As Double = Math.Cos(Rotation) * ScaleFactor, s As Double = Math.Sin(Rotation) * ScaleFactor
                Return New Matrix3d(New Double(3, 3) {{c, -s, 0, Position.X}, {s, c, 0, Position.Y}, {0, 0, ScaleFactor, Position.Z}, {0, 0, 0, 1}})
            End Get
        End Property

        ''' <summary> Moves, turns and scales the reference and its attributes. </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            Rotation = DBText.NormalizeAngle(Rotation + transform.PlanRotation())
            ScaleFactor *= transform.PlanScale()
            For Each a As AttributeReference In Attributes
                a.TransformBy(transform)
            Next
        End Sub

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            Dim def As Global.Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Definition()
            If def IsNot Nothing Then bag("block") = def.Name
            bag.SetPoint("position", Position)
            bag.SetDouble("rotation", Rotation)
            bag.SetDouble("scale", ScaleFactor)
            If dynamicItems IsNot Nothing AndAlso dynamicItems.Count > 0 Then bag("dynamic") = dynamicItems.Format()
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Position = bag.GetPoint("position")
            Rotation = bag.GetDouble("rotation")
            ScaleFactor = bag.GetDouble("scale", 1)
            If bag("dynamic") IsNot Nothing Then
                dynamicItems = New DynamicBlockReferencePropertyCollection()
                dynamicItems.Parse(bag("dynamic"))
            End If
        End Sub

        ''' <summary> The block is named by its definition's name. </summary>
        Friend Overrides Sub Loaded(bag As StandIn.PropertyBag, byHandle As Dictionary(Of String, DBObject))
            If bag("block") IsNot Nothing AndAlso Db.BlockTable.Has(bag("block")) Then BlockTableRecord = Db.BlockTable(bag("block"))
        End Sub

        Friend Overrides Sub AcceptChild(child As DBObject)
            If TypeOf child Is AttributeReference Then Attributes.Add(DirectCast(child, AttributeReference))
        End Sub

        Friend Overrides Sub RemoveChild(child As DBObject)
            Attributes.Remove(TryCast(child, AttributeReference))
        End Sub
    End Class

    Partial Public Class Database
        ''' <summary> The current dimension settings, as SetDimstyleData last set them. </summary>
        Friend ReadOnly DimensionSettings As New DimStyleTableRecord()

        ''' <summary>
        ''' Copies the layers, dimension styles and block definitions (with their entities) of the
        ''' source drawing that this one lacks; the source's model space, if it holds anything,
        ''' becomes a block named sourceName, whose id is returned (else the null id). A name that
        ''' no symbol may bear (a path, say) is refused, as the host does.
        ''' </summary>
        Public Function Insert(sourceName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            If sourceName.IndexOfAny("<>/\"":;?*|,=`".ToCharArray()) >= 0 Then Throw New Exception(ErrorStatus.InvalidInput, "Invalid block name: " & sourceName)
            Dim bag As StandIn.PropertyBag = Nothing
            For Each layer As SymbolTableRecord In source.LayerTable.Records.Where(Function(r) Not r.IsErased)
                If Not LayerTable.Has(layer.Name) Then LayerTable.Add(DirectCast(CopyOf(layer, bag), SymbolTableRecord))
            Next
            For Each style As SymbolTableRecord In source.DimStyleTable.Records.Where(Function(r) Not r.IsErased)
                If Not DimStyleTable.Has(style.Name) Then DimStyleTable.Add(DirectCast(CopyOf(style, bag), SymbolTableRecord))
            Next
            Dim made As ObjectId = ObjectId.Null
            For Each block As BlockTableRecord In source.BlockTable.Records.Where(Function(r) Not r.IsErased).ToList()
                Dim entities As List(Of Entity) = block.Entities.Where(Function(e) Not e.IsErased).ToList()
                Dim isModel As Boolean = block.Name = BlockTableRecord.ModelSpace
                If isModel AndAlso entities.Count = 0 Then Continue For
                Dim name As String = If(isModel, sourceName, block.Name)
                If BlockTable.Has(name) Then Continue For
                Dim copy As BlockTableRecord = DirectCast(CopyOf(block, bag), BlockTableRecord)
                copy.Name = name
                Dim id As ObjectId = BlockTable.Add(copy)
                If isModel Then made = id
                For Each e As Entity In entities
                    Dim part As Entity = DirectCast(CopyOf(e, bag), Entity)
                    copy.AppendEntity(part)
                    part.Loaded(bag, New Dictionary(Of String, DBObject))
                Next
            Next
            Return made
        End Function

        ''' <summary> A new object of the same kind with the same drawing-file fields (bag: those fields). </summary>
        Private Shared Function CopyOf(original As DBObject, ByRef bag As StandIn.PropertyBag) As DBObject
            bag = New StandIn.PropertyBag()
            original.Save(bag)
            Dim copy As DBObject = DirectCast(Activator.CreateInstance(original.GetType(), True), DBObject)
            copy.Load(bag)
            Return copy
        End Function

        ''' <summary> Makes the style's values the drawing's current dimension settings. </summary>
        Public Sub SetDimstyleData(style As DimStyleTableRecord)
            DimensionSettings.CopyFrom(style)
        End Sub
    End Class

End Namespace
