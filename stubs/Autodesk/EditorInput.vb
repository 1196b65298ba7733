' Stand-in for the CAD host's command-line input (Autodesk.AutoCAD.EditorInput): every prompt is
' written to the host's output and answered by the next input line. A point is typed "x,y" or
' "x,y,z", a keyword by any prefix of it, Enter takes the default keyword, and "^C" (or the end of
' input) cancels. At a selection prompt a line is "ALL", a window "x1,y1 x2,y2", or a keyword;
' an empty line ends the selection.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports StandIn

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        Modeless = 5027
        Other = 5028
        OK = 5100
        Keyword = -5005
    End Enum

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = -1
    End Enum

    Public Class Keyword
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class KeywordCollection
        Implements IEnumerable

        Private ReadOnly list As New List(Of Keyword)

        ''' <summary> The keyword that Enter gives; Nothing when there is none. </summary>
        Public Property [Default] As String

        Public Sub Add(globalName As String)
            list.Add(New Keyword(globalName))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Sub Clear()
            list.Clear()
        End Sub

        ''' <summary> The keyword an answer names: exact, else the only one it is a prefix of. </summary>
        Friend Function Match(answer As String) As String
            Dim a As String = answer.Trim()
            If a.Length = 0 Then Return Nothing
            For Each k As Keyword In list
                If String.Equals(k.GlobalName, a, StringComparison.OrdinalIgnoreCase) Then Return k.GlobalName
            Next
            Dim hits As List(Of Keyword) = list.Where(Function(k) k.GlobalName.StartsWith(a, StringComparison.OrdinalIgnoreCase)).ToList()
            If hits.Count = 1 Then Return hits(0).GlobalName
            Return Nothing
        End Function

        Friend Function Display() As String
            If list.Count = 0 Then Return ""
            Dim s As String = "[" & String.Join("/", list.Select(Function(k) k.GlobalName)) & "]"
            If [Default] IsNot Nothing Then s &= " <" & [Default] & ">"
            Return s
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public MustInherit Class PromptOptions
        Public Property Message As String
        Public Property AllowNone As Boolean
        Public Property AppendKeywordsToMessage As Boolean
        Private keywordList As New KeywordCollection()

        Public ReadOnly Property Keywords As KeywordCollection
            Get
                Return keywordList
            End Get
        End Property

        ''' <summary> Shares another prompt's keywords. </summary>
        Friend WriteOnly Property KeywordsFrom As KeywordCollection
            Set(value As KeywordCollection)
                keywordList = value
            End Set
        End Property

        Protected Sub New(message As String)
            Me.Message = message
        End Sub

        Friend Overridable Function PromptText() As String
            Dim m As String = If(Message, "").TrimStart(ChrW(10), ChrW(13))
            If Keywords.Count > 0 AndAlso (AppendKeywordsToMessage OrElse TypeOf Me Is PromptKeywordOptions) Then
                m = m.TrimEnd().TrimEnd(":"c) & " " & Keywords.Display() & ": "
            End If
            Return m
        End Function
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions


        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary> A number prompt shows its keywords (and the default) after its message. </summary>
    Public Class PromptDoubleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
            AppendKeywordsToMessage = True
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Inherits PromptOptions

        Public Property MessageForAdding As String

        Public Sub New()
            MyBase.New("")
        End Sub
    End Class

    Public Delegate Function DragCallback(currentPoint As Point3d, ByRef transform As Matrix3d) As SamplerStatus

    Public Class PromptDragOptions
        Inherits PromptOptions

        Public ReadOnly Property Selection As SelectionSet
        Public ReadOnly Property Callback As DragCallback

        Public Sub New(selection As SelectionSet, message As String, callback As DragCallback)
            MyBase.New(message)
            Me.Selection = selection
            Me.Callback = callback
        End Sub
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String

        Friend Sub New(status As PromptStatus, text As String)
            Me.Status = status
            StringResult = text
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Public Property Value As Point3d

        Friend Sub New(status As PromptStatus, text As String, value As Point3d)
            MyBase.New(status, text)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult

        Public Property Value As Double

        Friend Sub New(status As PromptStatus, text As String, value As Double)
            MyBase.New(status, text)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptSelectionResult
        Public Property Status As PromptStatus
        Public Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As List(Of ObjectId)

        Private Sub New(ids As IEnumerable(Of ObjectId))
            Me.ids = ids.Distinct().ToList()
        End Sub

        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Count
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return ids.ToArray()
        End Function
    End Class

    Public Class SelectionTextInputEventArgs
        Inherits EventArgs

        Public ReadOnly Property Input As String

        Public Sub New(input As String)
            Me.Input = input
        End Sub
    End Class

    Public Delegate Sub SelectionTextInputEventHandler(sender As Object, e As SelectionTextInputEventArgs)

    Public Class Editor
        Private ReadOnly doc As ApplicationServices.Document
        Private implied As SelectionSet

        Friend Sub New(doc As ApplicationServices.Document)
            Me.doc = doc
        End Sub

        Public ReadOnly Property Document As ApplicationServices.Document
            Get
                Return doc
            End Get
        End Property

        ''' <summary> The current UCS; points typed at prompts are UCS points. </summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity

        Public Event SelectionTextInput As SelectionTextInputEventHandler

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            HostConsole.Output.Write(message.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf))
            HostConsole.Output.Flush()
        End Sub

        Private Shared Function IsCancel(answer As String) As Boolean
            Return answer Is Nothing OrElse answer.Trim() = HostConsole.CancelWord
        End Function

        Private Shared Function TryParsePoint(answer As String, ByRef pt As Point3d) As Boolean
            Try
                Dim parts As String() = answer.Trim().Split(","c)
                If parts.Length < 2 OrElse parts.Length > 3 Then Return False
                pt = PropertyBag.ParsePoint(answer.Trim())
                Return True
            Catch ex As FormatException
                Return False
            End Try
        End Function

        Private Function Ask(opts As PromptOptions) As String
            Return HostConsole.Ask(vbLf & opts.PromptText())
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        Private Shared Function TryParseNumber(answer As String, ByRef value As Double) As Boolean
            Return Double.TryParse(answer.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
        End Function

        Private Delegate Function ValueParser(Of T)(answer As String, ByRef value As T) As Boolean

        ''' <summary>
        ''' Asks until the answer is usable: cancel; Enter (the default keyword, else None when
        ''' allowed); a keyword; or a value that parse takes (before keywords when valueFirst).
        ''' Anything else gets the retry message and the prompt again.
        ''' </summary>
        Private Function Read(Of T)(options As PromptOptions, parse As ValueParser(Of T), valueFirst As Boolean, retry As String,
                                    ByRef text As String, ByRef value As T) As PromptStatus
            Do
                Dim answer As String = Ask(options)
                text = Nothing
                If IsCancel(answer) Then Return PromptStatus.Cancel
                If answer.Trim().Length = 0 Then
                    text = options.Keywords.Default
                    If text IsNot Nothing Then Return PromptStatus.Keyword
                    text = ""
                    If options.AllowNone Then Return PromptStatus.None
                    Continue Do
                End If
                If valueFirst AndAlso parse(answer, value) Then
                    text = ""
                    Return PromptStatus.OK
                End If
                text = options.Keywords.Match(answer)
                If text IsNot Nothing Then Return PromptStatus.Keyword
                If Not valueFirst AndAlso parse IsNot Nothing AndAlso parse(answer, value) Then
                    text = ""
                    Return PromptStatus.OK
                End If
                WriteMessage(vbLf & retry)
            Loop
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim text As String = Nothing
            Dim pt As Point3d
            Dim status As PromptStatus = Read(Of Point3d)(options, AddressOf TryParsePoint, False, "Требуется точка или ключевое слово.", text, pt)
            Return New PromptPointResult(status, text, pt)
        End Function

        ''' <summary> A keyword (or the default one on Enter) comes back with the status OK. </summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim text As String = Nothing
            Dim status As PromptStatus = Read(Of Object)(options, Nothing, False, "Неверный выбор ключевого слова.", text, Nothing)
            Return New PromptResult(If(status = PromptStatus.Keyword, PromptStatus.OK, status), text)
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Dim text As String = Nothing
            Dim value As Double
            Dim status As PromptStatus = Read(Of Double)(options, AddressOf TryParseNumber, True, "Требуется число или ключевое слово.", text, value)
            Return New PromptDoubleResult(status, text, value)
        End Function

        ''' <summary> Drag: reads a point or keyword; the sampler sees the point before Drag returns. </summary>
        Public Function Drag(options As PromptDragOptions) As PromptPointResult
            Dim result As PromptPointResult = GetPoint(New PromptPointOptions(options.Message) With {
                .AllowNone = options.AllowNone, .AppendKeywordsToMessage = options.AppendKeywordsToMessage,
                .KeywordsFrom = options.Keywords})
            ' The callback runs once, after the point has been typed, and its returned
            ' SamplerStatus and the transform it sets are ignored; in AutoCAD, Drag calls it again
            ' at each cursor move while the selection is dragged.
            If result.Status = PromptStatus.OK AndAlso options.Callback IsNot Nothing Then
                Dim m As Matrix3d = Matrix3d.Identity
                options.Callback.Invoke(result.Value, m)
            End If
            Return result
        End Function

        Public Function SelectImplied() As PromptSelectionResult
            If implied Is Nothing OrElse implied.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, implied)
        End Function

        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            implied = If(selectedObjects Is Nothing, Nothing, SelectionSet.FromObjectIds(selectedObjects))
        End Sub

        Public Sub SetImpliedSelection(selectionSet As SelectionSet)
            implied = selectionSet
        End Sub

        ''' <summary> Entities of model space that pass the filter. </summary>
        Private Function Candidates(filter As SelectionFilter) As IEnumerable(Of Entity)
            Return doc.Database.ModelSpaceEntities().Where(Function(e) filter Is Nothing OrElse filter.Accepts(e))
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids As ObjectId() = Candidates(filter).Select(Function(e) e.ObjectId).ToArray()
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ids))
        End Function

        ''' <summary>
        ''' Selection: lines of "ALL" or a window "x1,y1 x2,y2" add entities until an empty line. A
        ''' keyword raises SelectionTextInput; an exception its handler throws ends the selection
        ''' and reaches the caller, as in the host. The keywords are not added to the prompt: the
        ''' caller writes them into its message.
        ''' </summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim chosen As New List(Of ObjectId)
            Dim message As String = If(options.MessageForAdding, If(options.Message, ""))
            If String.IsNullOrEmpty(message) Then message = "Выберите объекты: "
            Dim prompt As New PromptPointOptions(message) With {.KeywordsFrom = options.Keywords}
            Do
                Dim answer As String = HostConsole.Ask(vbLf & prompt.PromptText())
                If IsCancel(answer) Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                Dim a As String = answer.Trim()
                If a.Length = 0 Then Exit Do
                Dim kw As String = options.Keywords.Match(a)
                If kw IsNot Nothing Then
                    RaiseEvent SelectionTextInput(Me, New SelectionTextInputEventArgs(kw))
                    Continue Do
                End If
                Dim found As List(Of ObjectId) = Nothing
                If a.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
                    found = Candidates(filter).Select(Function(e) e.ObjectId).ToList()
                Else
                    Dim corners As String() = a.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim p1, p2 As Point3d
                    If corners.Length = 2 AndAlso TryParsePoint(corners(0), p1) AndAlso TryParsePoint(corners(1), p2) Then
                        Dim w1 As Point3d = p1.TransformBy(CurrentUserCoordinateSystem), w2 As Point3d = p2.TransformBy(CurrentUserCoordinateSystem)
                        Dim minX As Double = Math.Min(w1.X, w2.X), maxX As Double = Math.Max(w1.X, w2.X)
                        Dim minY As Double = Math.Min(w1.Y, w2.Y), maxY As Double = Math.Max(w1.Y, w2.Y)
                        found = Candidates(filter).Where(Function(e) e.SelectionPoints.Any() AndAlso
                            e.SelectionPoints.All(Function(p) p.X >= minX AndAlso p.X <= maxX AndAlso p.Y >= minY AndAlso p.Y <= maxY)).Select(Function(e) e.ObjectId).ToList()
                    End If
                End If
                If found Is Nothing Then
                    WriteMessage(vbLf & "Требуется ALL, рамка ""x1,y1 x2,y2"" или ключевое слово.")
                    Continue Do
                End If
                chosen = chosen.Union(found).ToList()
                WriteMessage(vbLf & "Найдено: " & found.Count & ", всего: " & chosen.Count)
            Loop
            If chosen.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(chosen.ToArray()))
        End Function
    End Class

End Namespace
