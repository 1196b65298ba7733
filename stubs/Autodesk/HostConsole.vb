' Stand-in host services: the host program has no real command line or mouse, so the stand-in's
' prompts, file dialogs and modal forms take their answers from the lines typed on standard input
' (or from a test's scripted lines), and messages go to standard output.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Namespace StandIn

    Public NotInheritable Class HostConsole

        ''' <summary> The answer that cancels a prompt, like Esc at the command line. </summary>
        Public Const CancelWord As String = "^C"

        ''' <summary> Where Editor.WriteMessage, prompts and echoed answers go. </summary>
        Public Shared Property Output As TextWriter = Console.Out

        ''' <summary> Commands queued by Document.SendStringToExecute; the host runs them before reading input. </summary>
        Public Shared ReadOnly PendingCommands As New Queue(Of String)

        Private Class LineSource
            Public ReadOnly Lines As New Concurrent.ConcurrentQueue(Of String)
            Public Finished As Boolean
        End Class

        Private Shared source As LineSource = New LineSource With {.Finished = True}

        ''' <summary> Starts reading lines from the reader on a background thread. </summary>
        Public Shared Sub Attach(reader As TextReader)
            Dim src As New LineSource()
            source = src
            PendingCommands.Clear()
            Dim t As New Thread(Sub()
                                    Try
                                        Dim line As String = reader.ReadLine()
                                        Do While line IsNot Nothing
                                            src.Lines.Enqueue(line.TrimEnd(ChrW(13)))
                                            line = reader.ReadLine()
                                        Loop
                                    Catch ex As System.Exception
                                    End Try
                                    src.Finished = True
                                End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>
        ''' Takes the next line (a command queued by SendStringToExecute first, when takePending);
        ''' keeps WinForms windows responsive meanwhile. False at the end of input.
        ''' </summary>
        Public Shared Function WaitLine(ByRef line As String, Optional takePending As Boolean = False) As Boolean
            Dim src As LineSource = source
            Do
                If takePending AndAlso PendingCommands.Count > 0 Then
                    line = PendingCommands.Dequeue()
                    Return True
                End If
                If src.Lines.TryDequeue(line) Then Return True
                If src.Finished AndAlso src.Lines.IsEmpty Then
                    line = Nothing
                    Return False
                End If
                Pump()
                Thread.Sleep(5)
            Loop
        End Function

        ''' <summary>
        ''' At the command prompt: a command queued by SendStringToExecute comes first, else the next
        ''' input line. Nothing at the end of input.
        ''' </summary>
        Public Shared Function NextCommand(prompt As String) As String
            Output.Write(prompt)
            Dim line As String = Nothing
            WaitLine(line, True)
            Output.WriteLine(line)
            Output.Flush()
            Return line
        End Function

        ''' <summary> True when the input has ended and every line was taken. </summary>
        Public Shared ReadOnly Property AtEnd As Boolean
            Get
                Return source.Finished AndAlso source.Lines.IsEmpty
            End Get
        End Property

        Public Shared Function TryTakeLine(ByRef line As String) As Boolean
            Return source.Lines.TryDequeue(line)
        End Function

        Public Shared Sub Pump()
            If Application.OpenForms.Count > 0 Then Application.DoEvents()
        End Sub

        ''' <summary>
        ''' Writes the prompt, waits for an answer and echoes it. Nothing at the end of input. A line
        ''' "@Name..." meanwhile is a click or entry on the palette (ApplyToPalette), as a user can
        ''' reach it while a command waits; the prompt then waits on.
        ''' </summary>
        Public Shared Function Ask(prompt As String) As String
            Output.Write(prompt)
            Dim line As String = Nothing
            If WaitLine(line) Then
                Output.WriteLine(line)
                Do While line.StartsWith("@") AndAlso line.Length > 1 AndAlso Char.IsLetter(line(1))
                    ApplyToPalette(line.Substring(1))
                    If Not WaitLine(line) Then Return Nothing
                    Output.WriteLine(line)
                Loop
            Else
                Output.WriteLine()
            End If
            Output.Flush()
            Return line
        End Function

        ''' <summary>
        ''' Shows a form modally over the owner. While it is open, each input line acts on a control
        ''' of the form: "Name" clicks a button or checks a radio button, "Name=value" selects a list
        ''' or combo item, sets a check box (True/False) or a text box, "Name!" double-clicks. At the
        ''' end of input the form's cancel button is clicked (or the form closed).
        ''' </summary>
        Public Shared Function ShowModal(form As Form, owner As IWin32Window) As DialogResult
            Output.WriteLine(vbLf & "[Диалог: " & form.Text & "]")
            For Each lb As ListBox In AllControls(form).OfType(Of ListBox)()
                Output.WriteLine("[" & lb.Name & ": " & String.Join("; ", lb.Items.Cast(Of Object)()) & "]")
            Next
            Dim timer As New System.Windows.Forms.Timer With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       ' A form already closing leaves the next line to what follows it.
                                       If form.DialogResult <> DialogResult.None OrElse Not form.Visible Then Return
                                       Dim line As String = Nothing
                                       If TryTakeLine(line) Then
                                           Output.WriteLine("> " & line)
                                           If Not ApplyToForm(form, line) Then
                                               Output.WriteLine("[Нет такого элемента: " & line & "]")
                                           End If
                                       ElseIf AtEnd Then
                                           timer.Stop()
                                           If form.CancelButton IsNot Nothing Then
                                               form.CancelButton.PerformClick()
                                           End If
                                           If form.Visible Then form.Close()
                                       End If
                                   End Sub
            timer.Start()
            Try
                Return form.ShowDialog(owner)
            Finally
                timer.Stop()
                timer.Dispose()
            End Try
        End Function

        ''' <summary> Applies the line to the open modeless palette (the last form shown with an owner). </summary>
        Public Shared Sub ApplyToPalette(line As String)
            Dim form As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Owner IsNot Nothing)
            If form Is Nothing OrElse Not ApplyToForm(form, line) Then
                Output.WriteLine("Нет такого элемента палитры: " & line)
            End If
        End Sub

        ''' <summary>
        ''' Applies one scripted line to a control of the form (see ShowModal). "Grid[col,row]=value"
        ''' edits a grid cell (ApplyToCell). A disabled toolbar item is not reached: the line says
        ''' so with its tooltip, as a user pointing at it would see.
        ''' </summary>
        Public Shared Function ApplyToForm(form As Form, line As String) As Boolean
            Dim name As String = line.Trim()
            Dim value As String = Nothing
            Dim eq As Integer = name.IndexOf("="c)
            If eq > 0 Then
                value = name.Substring(eq + 1)
                name = name.Substring(0, eq).Trim()
            End If
            Dim doubleClick As Boolean = name.EndsWith("!")
            If doubleClick Then name = name.TrimEnd("!"c)
            If name.EndsWith("]") AndAlso name.IndexOf("["c) > 0 Then Return ApplyToCell(form, name, value)

            Dim found As Control() = form.Controls.Find(name, True)
            If found.Length = 0 Then
                For Each strip As ToolStrip In AllControls(form).OfType(Of ToolStrip)()
                    Dim item As ToolStripItem = FindItem(strip.Items, name)
                    If item IsNot Nothing Then
                        Dim blocked As ToolStripItem = item
                        Do While blocked IsNot Nothing AndAlso blocked.Enabled
                            blocked = blocked.OwnerItem
                        Loop
                        If blocked Is Nothing Then
                            item.PerformClick()
                        Else
                            Dim tip As String = If(String.IsNullOrEmpty(blocked.ToolTipText) AndAlso blocked.AutoToolTip, blocked.Text, blocked.ToolTipText)?.Replace(vbCr, "")
                            Output.WriteLine("[Недоступно: " & name & If(String.IsNullOrEmpty(tip), "", " (" & tip & ")") & "]")
                        End If
                        Return True
                    End If
                Next
                Return False
            End If
            Dim c As Control = found(0)
            If value IsNot Nothing Then
                If TypeOf c Is ListBox Then
                    Dim lb As ListBox = DirectCast(c, ListBox)
                    lb.SelectedIndex = lb.FindStringExact(value)
                ElseIf TypeOf c Is ComboBox Then
                    Dim cb As ComboBox = DirectCast(c, ComboBox)
                    Dim i As Integer = cb.FindStringExact(value)
                    If i >= 0 Then cb.SelectedIndex = i Else cb.Text = value
                ElseIf TypeOf c Is CheckBox Then
                    DirectCast(c, CheckBox).Checked = Boolean.Parse(value)
                ElseIf TypeOf c Is RadioButton Then
                    DirectCast(c, RadioButton).Checked = Boolean.Parse(value)
                Else
                    c.Text = value
                End If
            ElseIf TypeOf c Is ButtonBase AndAlso Not doubleClick Then
                If TypeOf c Is RadioButton Then
                    DirectCast(c, RadioButton).Checked = True
                ElseIf TypeOf c Is CheckBox Then
                    DirectCast(c, CheckBox).Checked = Not DirectCast(c, CheckBox).Checked
                Else
                    DirectCast(c, IButtonControl).PerformClick()
                End If
            End If
            If doubleClick Then
                RaiseProtected(c, "OnDoubleClick", EventArgs.Empty)
            End If
            Return True
        End Function

        ''' <summary>
        ''' "Grid[col,row]=value" as a user's edit: the cell is made current and its editor opened; a
        ''' list editor selects the item, a text editor takes the text and is validated (its own
        ''' Validating handlers run), then the edit ends. "Grid[col,row]" prints what the cell shows.
        ''' </summary>
        Private Shared Function ApplyToCell(form As Form, name As String, value As String) As Boolean
            Dim at As Integer = name.IndexOf("["c)
            Dim grid As DataGridView = form.Controls.Find(name.Substring(0, at), True).OfType(Of DataGridView)().FirstOrDefault()
            Dim index As String() = name.Substring(at + 1).TrimEnd("]"c).Split(","c)
            Dim col, row As Integer
            If grid Is Nothing OrElse index.Length <> 2 OrElse Not Integer.TryParse(index(0), col) OrElse Not Integer.TryParse(index(1), row) _
                OrElse col < 0 OrElse row < 0 OrElse col >= grid.ColumnCount OrElse row >= grid.RowCount Then Return False
            If value Is Nothing Then
                Output.WriteLine("[" & name & ": " & CStr(grid(col, row).FormattedValue) & "]")
            ElseIf Not grid.Enabled Then
                Output.WriteLine("[Недоступно: " & name & "]")
            Else
                grid.CurrentCell = grid(col, row)
                If Not grid.IsCurrentCellInEditMode AndAlso Not grid.BeginEdit(True) Then
                    Output.WriteLine("[Ячейка закрыта для правки: " & name & "]")
                    Return True
                End If
                Dim combo As ComboBox = TryCast(grid.EditingControl, ComboBox)
                If combo IsNot Nothing Then
                    combo.SelectedIndex = combo.FindStringExact(value)
                Else
                    grid.EditingControl.Text = value
                    Dim e As New System.ComponentModel.CancelEventArgs()
                    RaiseProtected(grid.EditingControl, "OnValidating", e)
                    If e.Cancel Then Return True
                End If
                grid.EndEdit()
            End If
            Return True
        End Function

        ''' <summary> Raises a control's event through its protected On... method, as user input does. </summary>
        Private Shared Sub RaiseProtected(c As Control, onMethod As String, e As EventArgs)
            GetType(Control).GetMethod(onMethod, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(c, New Object() {e})
        End Sub

        Private Shared Function FindItem(items As ToolStripItemCollection, name As String) As ToolStripItem
            For Each item As ToolStripItem In items
                If item.Name = name Then Return item
                Dim inner As ToolStripItem = If(TypeOf item Is ToolStripDropDownItem, FindItem(DirectCast(item, ToolStripDropDownItem).DropDownItems, name), Nothing)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
            For Each c As Control In parent.Controls
                Yield c
                For Each child As Control In AllControls(c)
                    Yield child
                Next
            Next
        End Function

    End Class

End Namespace
