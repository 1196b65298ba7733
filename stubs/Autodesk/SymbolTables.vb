' Stand-in for the CAD host's symbol tables (blocks, layers, dimension styles) and their records.
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Records As New List(Of SymbolTableRecord)

        Private Function Live() As IEnumerable(Of SymbolTableRecord)
            Return Records.Where(Function(r) Not r.IsErased)
        End Function

        Public Function Has(name As String) As Boolean
            Return Live().Any(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Has(id As ObjectId) As Boolean
            Return Live().Any(Function(r) r.ObjectId = id)
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim rec As SymbolTableRecord = Live().FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
                If rec Is Nothing Then Throw New Exception(ErrorStatus.KeyNotFound, "No record named " & name)
                Return rec.ObjectId
            End Get
        End Property

        ''' <summary>
        ''' This stub adds the record without the checks AutoCAD makes: AutoCAD throws
        ''' eDuplicateRecordName for a name the table already holds and eNotOpenForWrite when the
        ''' table was not opened for write, while here neither case is caught and a second record of
        ''' the same name is simply added.
        ''' </summary>
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Db Is Nothing Then Throw New Exception(ErrorStatus.NotInDatabase, "Table is not in a database")
            Records.Add(record)
            Return Db.AddObject(record, Me)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Live().Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function

        Friend Overrides Sub AcceptChild(child As DBObject)
            Records.Add(DirectCast(child, SymbolTableRecord))
        End Sub

        Friend Overrides Sub RemoveChild(child As DBObject)
            Records.Remove(TryCast(child, SymbolTableRecord))
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            bag("name") = Name
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            Name = bag("name")
        End Sub
    End Class

    Public Class BlockTable
        Inherits SymbolTable

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "BLOCKTABLE"
            End Get
        End Property
    End Class

    Public Class LayerTable
        Inherits SymbolTable

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "LAYERTABLE"
            End Get
        End Property
    End Class

    Public Class DimStyleTable
        Inherits SymbolTable

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "DIMSTYLETABLE"
            End Get
        End Property
    End Class

    ''' <summary> A block definition (model space is one): the entities it holds. </summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"

        Friend ReadOnly Entities As New List(Of Entity)
        ''' <summary> A dynamic block's properties with their defaults, which its references start from. </summary>
        Friend ReadOnly DynamicProperties As New DynamicBlockReferencePropertyCollection()

        ''' <summary>
        ''' Unlike AutoCAD, which throws eNotOpenForWrite when the block was not opened for write,
        ''' this stub appends whatever the open mode.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            If Db Is Nothing Then Throw New Exception(ErrorStatus.NotInDatabase, "Block is not in a database")
            Entities.Add(entity)
            Return Db.AddObject(entity, Me)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "BLOCK"
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            If DynamicProperties.Count > 0 Then bag("dynamic") = DynamicProperties.Format()
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            If bag("dynamic") IsNot Nothing Then DynamicProperties.Parse(bag("dynamic"))
        End Sub

        Friend Overrides Sub AcceptChild(child As DBObject)
            Entities.Add(DirectCast(child, Entity))
        End Sub

        Friend Overrides Sub RemoveChild(child As DBObject)
            Entities.Remove(TryCast(child, Entity))
        End Sub
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Public Property IsLocked As Boolean
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "LAYER"
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag.SetBool("locked", IsLocked)
            bag.SetBool("frozen", IsFrozen)
            bag.SetBool("off", IsOff)
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            IsLocked = bag.GetBool("locked")
            IsFrozen = bag.GetBool("frozen")
            IsOff = bag.GetBool("off")
        End Sub
    End Class

    ''' <summary> A dimension style: the sizes and units the plug-in reads and sets. </summary>
    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord

        Public Property Dimtxt As Double = 2.5
        Public Property Dimasz As Double = 2.5
        Public Property Dimexe As Double = 1.25
        Public Property Dimexo As Double = 0.625
        Public Property Dimgap As Double = 0.625
        Public Property Dimdec As Integer = 4
        Public Property Dimlfac As Double = 1

        ''' <summary> Copies the style values (not the name) from another style. </summary>
        Public Sub CopyFrom(other As DBObject)
            ' This stub copies only these seven values, while AutoCAD's CopyFrom on a dimension
            ' style copies all of its dimension variables.
            Dim s As DimStyleTableRecord = DirectCast(other, DimStyleTableRecord)
            Dimtxt = s.Dimtxt
            Dimasz = s.Dimasz
            Dimexe = s.Dimexe
            Dimexo = s.Dimexo
            Dimgap = s.Dimgap
            Dimdec = s.Dimdec
            Dimlfac = s.Dimlfac
        End Sub

        Friend Overrides ReadOnly Property RecordName As String
            Get
                Return "DIMSTYLE"
            End Get
        End Property

        Friend Overrides Sub Save(bag As StandIn.PropertyBag)
            MyBase.Save(bag)
            bag.SetDouble("dimtxt", Dimtxt)
            bag.SetDouble("dimasz", Dimasz)
            bag.SetDouble("dimexe", Dimexe)
            bag.SetDouble("dimexo", Dimexo)
            bag.SetDouble("dimgap", Dimgap)
            bag("dimdec") = Dimdec.ToString(Globalization.CultureInfo.InvariantCulture)
            bag.SetDouble("dimlfac", Dimlfac)
        End Sub

        Friend Overrides Sub Load(bag As StandIn.PropertyBag)
            MyBase.Load(bag)
            Dimtxt = bag.GetDouble("dimtxt", Dimtxt)
            Dimasz = bag.GetDouble("dimasz", Dimasz)
            Dimexe = bag.GetDouble("dimexe", Dimexe)
            Dimexo = bag.GetDouble("dimexo", Dimexo)
            Dimgap = bag.GetDouble("dimgap", Dimgap)
            Dimdec = CInt(bag.GetDouble("dimdec", Dimdec))
            Dimlfac = bag.GetDouble("dimlfac", Dimlfac)
        End Sub
    End Class

End Namespace
