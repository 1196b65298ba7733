' Stand-in for the CAD host's block references, attributes and dynamic block properties, and for
' copying block definitions and dimension styles from another drawing (Database.Insert).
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
            Throw New NotImplementedException("AttributeReference.SetAttributeFromBlock")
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

    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly owner As BlockReference

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            Throw New NotImplementedException("AttributeCollection.AppendAttribute")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException("AttributeCollection.GetEnumerator")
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
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactor As Double = 1
        Public Property BlockTableRecord As ObjectId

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

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Throw New NotImplementedException("BlockReference.AttributeCollection")
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Throw New NotImplementedException("BlockReference.DynamicBlockReferencePropertyCollection")
            End Get
        End Property

        ''' <summary> Block coordinates to world: scale, rotation about Z, then the move to Position. </summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Throw New NotImplementedException("BlockReference.BlockTransform")
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Throw New NotImplementedException("BlockReference.TransformBy")
        End Sub
    End Class

    Partial Public Class Database
        ''' <summary> Copies the block definitions and dimension styles of the source drawing into this one. </summary>
        Public Function Insert(sourceName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            Throw New NotImplementedException("Database.Insert")
        End Function

        ''' <summary> Makes the style's values the drawing's current dimension settings. </summary>
        Public Sub SetDimstyleData(style As DimStyleTableRecord)
            Throw New NotImplementedException("Database.SetDimstyleData")
        End Sub
    End Class

End Namespace
