' The stand-in's drawing file: a plain text format of its own (the real binary format can't be had
' here). One object a line: its record name, then "key=value" fields split by "|", e.g.
'     LAYER|name=DESIGN
'     POINT|layer=DESIGN|position=10,10,5
' "h" numbers an object so that others can name it as their "owner"; both may be left out, and
' then entities go to model space and table records to their table. Missing tables, model space
' and the layers that entities name are made when the file is read.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace StandIn

    ''' <summary> The fields of one line of the drawing file. A missing key reads as Nothing. </summary>
    Public Class PropertyBag
        Private ReadOnly values As New List(Of KeyValuePair(Of String, String))
        Private Shared ReadOnly inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        Default Public Property Item(key As String) As String
            Get
                For Each kv As KeyValuePair(Of String, String) In values
                    If kv.Key = key Then Return kv.Value
                Next
                Return Nothing
            End Get
            Set(value As String)
                values.RemoveAll(Function(kv) kv.Key = key)
                If value IsNot Nothing Then values.Add(New KeyValuePair(Of String, String)(key, value))
            End Set
        End Property

        Public ReadOnly Property Keys As IEnumerable(Of String)
            Get
                Return values.Select(Function(kv) kv.Key)
            End Get
        End Property

        Public Function GetDouble(key As String, Optional defaultValue As Double = 0) As Double
            Dim s As String = Item(key)
            If String.IsNullOrEmpty(s) Then Return defaultValue
            Return Double.Parse(s, inv)
        End Function

        Public Sub SetDouble(key As String, value As Double)
            Item(key) = value.ToString("R", inv)
        End Sub

        Public Function GetInt(key As String, Optional defaultValue As Integer = 0) As Integer
            Dim s As String = Item(key)
            If String.IsNullOrEmpty(s) Then Return defaultValue
            Return Integer.Parse(s, inv)
        End Function

        Public Sub SetInt(key As String, value As Integer)
            Item(key) = value.ToString(inv)
        End Sub

        Public Function GetBool(key As String, Optional defaultValue As Boolean = False) As Boolean
            Dim s As String = Item(key)
            If String.IsNullOrEmpty(s) Then Return defaultValue
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Sub SetBool(key As String, value As Boolean)
            Item(key) = If(value, "1", "0")
        End Sub

        Public Function GetPoint(key As String) As Point3d
            Dim s As String = Item(key)
            If String.IsNullOrEmpty(s) Then Return Point3d.Origin
            Return ParsePoint(s)
        End Function

        Public Sub SetPoint(key As String, p As Point3d)
            Item(key) = FormatPoint(p)
        End Sub

        Public Shared Function ParsePoint(s As String) As Point3d
            Dim parts As String() = s.Split(","c)
            Dim x As Double = Double.Parse(parts(0), inv)
            Dim y As Double = Double.Parse(parts(1), inv)
            Dim z As Double = If(parts.Length > 2, Double.Parse(parts(2), inv), 0)
            Return New Point3d(x, y, z)
        End Function

        Public Shared Function FormatPoint(p As Point3d) As String
            Return p.X.ToString("R", inv) & "," & p.Y.ToString("R", inv) & "," & p.Z.ToString("R", inv)
        End Function

        Friend Shared Function Escape(s As String) As String
            Return s.Replace("\", "\\").Replace("|", "\p").Replace(vbLf, "\n").Replace(vbCr, "\r")
        End Function

        Friend Shared Function Unescape(s As String) As String
            Dim sb As New Text.StringBuilder()
            Dim i As Integer = 0
            Do While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    Select Case s(i + 1)
                        Case "p"c : sb.Append("|"c)
                        Case "n"c : sb.Append(vbLf)
                        Case "r"c : sb.Append(vbCr)
                        Case Else : sb.Append(s(i + 1))
                    End Select
                    i += 2
                Else
                    sb.Append(s(i))
                    i += 1
                End If
            Loop
            Return sb.ToString()
        End Function

        Friend Function ToLine() As String
            Return String.Join("|", values.Select(Function(kv) kv.Key & "=" & Escape(kv.Value)))
        End Function

        Friend Shared Function FromFields(fields As IEnumerable(Of String)) As PropertyBag
            Dim bag As New PropertyBag()
            For Each f As String In fields
                Dim eq As Integer = f.IndexOf("="c)
                If eq > 0 Then bag(f.Substring(0, eq).Trim()) = Unescape(f.Substring(eq + 1))
            Next
            Return bag
        End Function
    End Class

    Public NotInheritable Class DrawingFile

        Private Shared factoryCache As Dictionary(Of String, Type)

        ''' <summary> Every object type of the stand-in that has a record name, found once by reflection. </summary>
        Private Shared Function Factories() As Dictionary(Of String, Type)
            If factoryCache Is Nothing Then
                Dim d As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                For Each t As Type In GetType(DBObject).Assembly.GetTypes()
                    If GetType(DBObject).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso
                       t.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing) IsNot Nothing Then
                        Dim o As DBObject = DirectCast(Activator.CreateInstance(t, True), DBObject)
                        If o.RecordName IsNot Nothing AndAlso Not d.ContainsKey(o.RecordName) Then d(o.RecordName) = t
                    End If
                Next
                factoryCache = d
            End If
            Return factoryCache
        End Function

        Public Shared Sub Write(db As Database, writer As TextWriter)
            writer.WriteLine("# stand-in drawing: one object a line, fields split by |")
            For Each o As DBObject In db.Objects
                If o.IsErased OrElse o.RecordName Is Nothing Then Continue For
                If o.Owner IsNot Nothing AndAlso (o.Owner.IsErased OrElse o.Owner.Db Is Nothing) Then Continue For
                Dim bag As New PropertyBag()
                bag("h") = o.Handle.ToString()
                If o.Owner IsNot Nothing Then bag("owner") = o.Owner.Handle.ToString()
                o.Save(bag)
                writer.WriteLine(o.RecordName & "|" & bag.ToLine())
            Next
            If Not db.Dimstyle.IsNull Then writer.WriteLine("DATABASE|dimstyle=" & db.Dimstyle.Target.Handle.ToString())
        End Sub

        Public Shared Sub Read(db As Database, reader As TextReader)
            Dim byHandle As New Dictionary(Of String, DBObject)
            Dim dimstyleHandle As String = Nothing
            Dim line As String = reader.ReadLine()
            Dim lineNumber As Integer = 0
            Do While line IsNot Nothing
                lineNumber += 1
                Dim text As String = line.Trim()
                If text.Length > 0 AndAlso Not text.StartsWith("#") Then
                    Dim fields As String() = text.Split("|"c)
                    Dim kind As String = fields(0).Trim()
                    Dim bag As PropertyBag = PropertyBag.FromFields(fields.Skip(1))
                    Dim obj As DBObject
                    Select Case kind.ToUpperInvariant()
                        Case "DATABASE"
                            dimstyleHandle = bag("dimstyle")
                            obj = Nothing
                        Case "BLOCKTABLE"
                            obj = EnsureTable(db, db.BlockTable)
                        Case "LAYERTABLE"
                            obj = EnsureTable(db, db.LayerTable)
                        Case "DIMSTYLETABLE"
                            obj = EnsureTable(db, db.DimStyleTable)
                        Case Else
                            Dim t As Type = Nothing
                            If Not Factories().TryGetValue(kind, t) Then
                                Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.BadDwgFile, "Line " & lineNumber & ": unknown record " & kind)
                            End If
                            obj = DirectCast(Activator.CreateInstance(t, True), DBObject)
                            obj.Load(bag)
                            Dim owner As DBObject = Nothing
                            If bag("owner") IsNot Nothing Then
                                If Not byHandle.TryGetValue(bag("owner"), owner) Then
                                    Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.BadDwgFile, "Line " & lineNumber & ": unknown owner " & bag("owner"))
                                End If
                            Else
                                owner = DefaultOwner(db, obj)
                            End If
                            Dim table As SymbolTable = TryCast(owner, SymbolTable)
                            If table IsNot Nothing AndAlso TypeOf obj Is SymbolTableRecord AndAlso table.Has(DirectCast(obj, SymbolTableRecord).Name) Then
                                ' A record that is already there (model space, layer 0) is kept.
                                obj = table(DirectCast(obj, SymbolTableRecord).Name).Target
                            Else
                                db.AddObject(obj, owner)
                                If owner IsNot Nothing Then owner.AcceptChild(obj)
                                obj.Loaded(bag, byHandle)
                            End If
                    End Select
                    If obj IsNot Nothing AndAlso bag("h") IsNot Nothing Then byHandle(bag("h")) = obj
                End If
                line = reader.ReadLine()
            Loop
            EnsureDefaults(db)
            Dim ds As DBObject = Nothing
            If dimstyleHandle IsNot Nothing AndAlso byHandle.TryGetValue(dimstyleHandle, ds) Then
                db.Dimstyle = ds.ObjectId
            ElseIf db.Dimstyle.IsNull AndAlso db.DimStyleTable.Records.Count > 0 Then
                db.Dimstyle = db.DimStyleTable.Records(0).ObjectId
            End If
            ' Layers named by entities but not defined in the file are made.
            For Each e As Entity In db.Objects.OfType(Of Entity)().ToList()
                If Not String.IsNullOrEmpty(e.Layer) AndAlso Not db.LayerTable.Has(e.Layer) Then
                    db.LayerTable.Add(New LayerTableRecord With {.Name = e.Layer})
                End If
            Next
        End Sub

        Private Shared Function EnsureTable(db As Database, table As SymbolTable) As DBObject
            If table.Db Is Nothing Then db.AddObject(table, Nothing)
            Return table
        End Function

        Private Shared Sub EnsureDefaults(db As Database)
            EnsureTable(db, db.BlockTable)
            EnsureTable(db, db.LayerTable)
            EnsureTable(db, db.DimStyleTable)
            If Not db.BlockTable.Has(BlockTableRecord.ModelSpace) Then db.BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            If Not db.LayerTable.Has("0") Then db.LayerTable.Add(New LayerTableRecord With {.Name = "0"})
        End Sub

        Private Shared Function DefaultOwner(db As Database, obj As DBObject) As DBObject
            EnsureDefaults(db)
            If TypeOf obj Is Entity Then Return db.ModelSpace
            If TypeOf obj Is LayerTableRecord Then Return db.LayerTable
            If TypeOf obj Is BlockTableRecord Then Return db.BlockTable
            If TypeOf obj Is DimStyleTableRecord Then Return db.DimStyleTable
            Return Nothing
        End Function

    End Class

End Namespace
