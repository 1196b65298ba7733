' Stand-in for the CAD host's drawing database (Autodesk.AutoCAD.DatabaseServices): objects and
' their ids, symbol tables, and transactions that roll back what an uncommitted transaction added
' or erased. The drawing lives in memory and is kept in the stand-in's own text file format.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum FileOpenMode
        OpenTryForReadShare = 0
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.IsErased
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return If(Target Is Nothing, Nothing, Target.Database)
            End Get
        End Property

        Public Function GetObject(mode As OpenMode) As DBObject
            If Target Is Nothing Then Throw New Exception(ErrorStatus.NotInDatabase, "Null object id")
            If Target.IsErased Then Throw New Exception(ErrorStatus.WasErased, "Object was erased")
            Return Target
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId) = Me
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Target Is Nothing, 0, Target.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Return If(Target Is Nothing, "(0)", "(" & Target.Handle.ToString() & ")")
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As IEnumerable(Of ObjectId))
            MyBase.New(ids)
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class IntegerCollection
        Inherits List(Of Integer)
    End Class

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(minPoint As Point3d, maxPoint As Point3d)
            Me.MinPoint = minPoint
            Me.MaxPoint = maxPoint
        End Sub

        ''' <summary> The box around the given points. </summary>
        Friend Shared Function Around(points As IEnumerable(Of Point3d)) As Extents3d
            Dim pts As Point3d() = points.ToArray()
            Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                 New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
        End Function
    End Structure

    ''' <summary> Base of every object a drawing holds. </summary>
    Public MustInherit Class DBObject
        Implements IDisposable

        Friend Db As Database
        Friend Handle As Long
        Friend Owner As DBObject
        Private erasedFlag As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return erasedFlag
            End Get
        End Property

        Public Sub UpgradeOpen()
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        ''' <summary> Erases (or restores); inside a transaction the change is undone if it is not committed. </summary>
        Public Sub [Erase](erasing As Boolean)
            If erasedFlag = erasing Then Return
            erasedFlag = erasing
            If Db IsNot Nothing AndAlso erasing Then
                Dim top As Transaction = Db.TransactionManager.TopTransaction
                If top IsNot Nothing Then top.ErasedObjects.Add(Me)
            End If
        End Sub

        Friend Sub Unerase()
            erasedFlag = False
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary> The record name in the stand-in's drawing file (Nothing: not written). </summary>
        Friend Overridable ReadOnly Property RecordName As String
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary> Writes the object's own properties for the drawing file. </summary>
        Friend Overridable Sub Save(bag As StandIn.PropertyBag)
        End Sub

        ''' <summary> Reads back what Save wrote. </summary>
        Friend Overridable Sub Load(bag As StandIn.PropertyBag)
        End Sub

        ''' <summary> Called once an object read from the drawing file is in the database, to resolve the handles it names. </summary>
        Friend Overridable Sub Loaded(bag As StandIn.PropertyBag, byHandle As Dictionary(Of String, DBObject))
        End Sub

        ''' <summary> Takes a child read from the drawing file whose owner is this object. </summary>
        Friend Overridable Sub AcceptChild(child As DBObject)
        End Sub

        ''' <summary> Drops a child whose creation was rolled back. </summary>
        Friend Overridable Sub RemoveChild(child As DBObject)
        End Sub
    End Class

    Public Class TransactionManager
        Friend ReadOnly Stack As New List(Of Transaction)
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Stack.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Stack.Count = 0, Nothing, Stack(Stack.Count - 1))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Objects added or erased while a transaction is open are recorded in it. Commit hands the
    ''' records to the enclosing transaction (or keeps the changes); Abort or Dispose without Commit
    ''' removes what was added and restores what was erased.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly manager As TransactionManager
        Friend ReadOnly AddedObjects As New List(Of DBObject)
        Friend ReadOnly ErasedObjects As New List(Of DBObject)
        Private finished As Boolean

        Friend Sub New(manager As TransactionManager)
            Me.manager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If Not add AndAlso obj.Db IsNot Nothing Then obj.Db.RemoveObject(obj)
        End Sub

        Public Sub Commit()
            If finished Then Return
            finished = True
            Dim i As Integer = manager.Stack.IndexOf(Me)
            If i > 0 Then
                Dim parent As Transaction = manager.Stack(i - 1)
                parent.AddedObjects.AddRange(AddedObjects)
                parent.ErasedObjects.AddRange(ErasedObjects)
            End If
            manager.Stack.Remove(Me)
        End Sub

        Public Sub Abort()
            If finished Then Return
            finished = True
            For Each o As DBObject In ErasedObjects
                o.Unerase()
            Next
            For i As Integer = AddedObjects.Count - 1 To 0 Step -1
                Dim o As DBObject = AddedObjects(i)
                If o.Db IsNot Nothing Then o.Db.RemoveObject(o)
            Next
            manager.Stack.Remove(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    ''' <summary> A drawing: its objects, tables and transactions. </summary>
    Partial Public Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New List(Of DBObject)
        Private nextHandle As Long = 1

        Public ReadOnly Property TransactionManager As TransactionManager
        Friend ReadOnly BlockTable As BlockTable
        Friend ReadOnly LayerTable As LayerTable
        Friend ReadOnly DimStyleTable As DimStyleTable

        ''' <summary> The current dimension style. </summary>
        Public Property Dimstyle As ObjectId

        Public Sub New()
            Me.New(True, False)
        End Sub

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            BlockTable = New BlockTable()
            LayerTable = New LayerTable()
            DimStyleTable = New DimStyleTable()
            If buildDefaultDrawing Then
                AddObject(BlockTable, Nothing)
                AddObject(LayerTable, Nothing)
                AddObject(DimStyleTable, Nothing)
                BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
                LayerTable.Add(New LayerTableRecord With {.Name = "0"})
                Dim standard As New DimStyleTableRecord With {.Name = "Standard"}
                DimStyleTable.Add(standard)
                Dimstyle = standard.ObjectId
            End If
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return DimStyleTable.ObjectId
            End Get
        End Property

        ''' <summary> Model space, where the drawing's entities live. </summary>
        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return DirectCast(BlockTable(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForRead), BlockTableRecord)
            End Get
        End Property

        ''' <summary> Puts a new object into the drawing under its owner, recorded in the open transaction. </summary>
        Friend Function AddObject(obj As DBObject, owner As DBObject, Optional recorded As Boolean = True) As ObjectId
            If obj.Db IsNot Nothing Then Throw New Exception(ErrorStatus.InvalidInput, "Object is already in a database")
            obj.Db = Me
            obj.Handle = nextHandle
            nextHandle += 1
            obj.Owner = owner
            Objects.Add(obj)
            Dim top As Transaction = TransactionManager.TopTransaction
            If top IsNot Nothing AndAlso recorded Then top.AddedObjects.Add(obj)
            Return obj.ObjectId
        End Function

        ''' <summary> Takes an object (and what it owns) out of the drawing. </summary>
        Friend Sub RemoveObject(obj As DBObject)
            If obj.Db IsNot Me Then Return
            For Each child As DBObject In Objects.Where(Function(o) o.Owner Is obj).ToList()
                RemoveObject(child)
            Next
            Objects.Remove(obj)
            If obj.Owner IsNot Nothing Then obj.Owner.RemoveChild(obj)
            obj.Db = Nothing
            obj.Erase()
        End Sub

        ''' <summary> Entities of model space that are not erased. </summary>
        Friend Function ModelSpaceEntities() As IEnumerable(Of Entity)
            Return ModelSpace.Entities.Where(Function(e) Not e.IsErased)
        End Function

        Public ReadOnly Property Extmin As Point3d
            Get
                Dim boxes As List(Of Extents3d) = EntityBoxes()
                If boxes.Count = 0 Then Return New Point3d(1.0E+20, 1.0E+20, 1.0E+20)
                Return New Point3d(boxes.Min(Function(b) b.MinPoint.X), boxes.Min(Function(b) b.MinPoint.Y), boxes.Min(Function(b) b.MinPoint.Z))
            End Get
        End Property

        Public ReadOnly Property Extmax As Point3d
            Get
                Dim boxes As List(Of Extents3d) = EntityBoxes()
                If boxes.Count = 0 Then Return New Point3d(-1.0E+20, -1.0E+20, -1.0E+20)
                Return New Point3d(boxes.Max(Function(b) b.MaxPoint.X), boxes.Max(Function(b) b.MaxPoint.Y), boxes.Max(Function(b) b.MaxPoint.Z))
            End Get
        End Property

        Private Function EntityBoxes() As List(Of Extents3d)
            Return ModelSpaceEntities().Select(Function(e) e.Bounds).Where(Function(b) b.HasValue).Select(Function(b) b.Value).ToList()
        End Function

        ''' <summary> Reads a drawing in the stand-in's text format into this (empty) database. </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New Exception(ErrorStatus.FileNotFound, "File not found: " & fileName)
            Using reader As New IO.StreamReader(fileName, Text.Encoding.UTF8)
                StandIn.DrawingFile.Read(Me, reader)
            End Using
        End Sub

        ''' <summary> Writes the drawing in the stand-in's text format. </summary>
        Public Sub SaveAs(fileName As String, version As Integer)
            Using writer As New IO.StreamWriter(fileName, False, New Text.UTF8Encoding(False))
                StandIn.DrawingFile.Write(Me, writer)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
