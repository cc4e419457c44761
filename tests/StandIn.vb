Imports System.Reflection

''' <summary>
''' Runs the stand-in emulator stubs/psxfin (built by stubs/Makefile) for a test class, from a RAM
''' dump when one is given, and kills it at the end.
''' </summary>
Public Class StandInEmulator
    Implements IDisposable

    Public Shared ReadOnly StubsFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
    Public ReadOnly Process As Process

    Public Sub New()
        Me.New("")
    End Sub

    Friend Sub New(dumpPath As String)
        Process = Process.Start(New ProcessStartInfo(Path.Combine(StubsFolder, "psxfin"), dumpPath) With {.UseShellExecute = False})
        Thread.Sleep(300)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
        Process.WaitForExit()
    End Sub
End Class

''' <summary>
''' One Form1, shown once so that it loads and then hidden (a hidden grid fills faster), attached once
''' to a stand-in emulator started from a known RAM dump (attaching takes minutes under Mono), living
''' on a UI thread of its own whose message loop runs the timers.
''' Tests reach it through Run, and answer the dialogs that a handler opens through Answer.
''' </summary>
Public Class AttachedWindow
    Implements IDisposable

    Public ReadOnly Emulator As StandInEmulator
    Public ReadOnly Memory As New PsxfinMemoryViewer.PsxfinMemory()
    Public Form As PsxfinMemoryViewer.Form1

    Public Sub New()
        Dim dump(2097151) As Byte
        dump(&H1234) = &HA5
        Text.Encoding.ASCII.GetBytes("HELLOPSX").CopyTo(dump, &H2000)
        Text.Encoding.ASCII.GetBytes("HELLOPSX").CopyTo(dump, &H3000)
        Text.Encoding.ASCII.GetBytes("GAME OVER").CopyTo(dump, &H6000)
        dump(&H4000) = &HCA : dump(&H4001) = &HFE
        For Each offset In {&H5000, &H5010, &H5020}
            dump(offset) = &HDE : dump(offset + 1) = &HAD : dump(offset + 2) = &HBE
        Next
        BitConverter.GetBytes(&H13572468).CopyTo(dump, &H7000)
        Dim dumpPath As String = Path.GetTempFileName()
        File.WriteAllBytes(dumpPath, dump)
        Emulator = New StandInEmulator(dumpPath)
        Memory.Attach(Emulator.Process.Id)

        Dim shown As New ManualResetEventSlim()
        Dim uiThread As New Thread(Sub()
                                       Form = New PsxfinMemoryViewer.Form1()
                                       Form.Show()
                                       Form.Hide()
                                       shown.Set()
                                       Application.Run()
                                   End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        shown.Wait()
        Dim captions = AnswerWithin(1200, Sub()
                                              Form.ComboBoxProcesses.SelectedItem = "psxfin.exe"
                                              Press(Form.ButtonAttach)
                                          End Sub)
        If captions.Count > 0 Then Throw New InvalidOperationException("Attach showed " & String.Join(", ", captions))
    End Sub

    Public Sub Run(action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Run(Of T)(getter As Func(Of T)) As T
        Return CType(Form.Invoke(getter), T)
    End Function

    ''' <summary>
    ''' Waits, while the UI thread goes on with its ticks, until the condition holds on it.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim clock = Stopwatch.StartNew()
        While clock.Elapsed.TotalSeconds < seconds
            If Run(condition) Then Return True
            Thread.Sleep(100)
        End While
        Return False
    End Function

    Public Function Ram(offset As Integer, Optional size As Integer = 1) As Byte()
        Return Memory.ReadRAM(offset, size)
    End Function

    Public Function Handler(name As String) As Action(Of EventArgs)
        Dim method = GetType(PsxfinMemoryViewer.Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        Return Sub(e) method.Invoke(Form, New Object() {Form, e})
    End Function

    ''' <summary>
    ''' Buttons of a hidden form ignore PerformClick, so this calls the Click handler that Form1
    ''' joins to the button.
    ''' </summary>
    Public Sub Press(button As Button)
        Handler(button.Name & "_Click")(EventArgs.Empty)
    End Sub

    Public Function Field(Of T)(name As String) As T
        Return CType(GetType(PsxfinMemoryViewer.Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
    End Function

    Public Function MenuItem(menu As String, itemText As String) As ToolStripMenuItem
        Dim top = Form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = menu)
        Return top.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text.StartsWith(itemText))
    End Function

    Public Function ContextItem(menuField As String, itemText As String) As ToolStripMenuItem
        Return Field(Of ContextMenuStrip)(menuField).Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text.StartsWith(itemText))
    End Function

    ''' <summary>
    ''' First character of a byte's two digits in the grid, by the grid's own row layout.
    ''' </summary>
    Public Function CellStart(offset As Integer) As Integer
        Dim col As Integer = offset Mod 16
        Return Form.RichTextBoxHex.GetFirstCharIndexFromLine(offset \ 16) + 10 + (col \ 2) * 5 + (col Mod 2) * 2
    End Function

    Public Sub SelectCells(offset As Integer, length As Integer)
        Run(Sub() Form.RichTextBoxHex.Select(CellStart(offset), length))
    End Sub

    ''' <summary>
    ''' Puts the caret on a byte and scrolls its row into view, where the tick repaints changes.
    ''' </summary>
    Public Sub ScrollTo(offset As Integer)
        Run(Sub()
                Form.RichTextBoxHex.Select(CellStart(offset), 0)
                Form.RichTextBoxHex.ScrollToCaret()
            End Sub)
    End Sub

    ''' <summary>
    ''' Starts the action on the UI thread and answers each modal dialog that opens, in turn, with
    ''' the next reply; one left over is closed. Gives the dialogs' captions in the order seen.
    ''' </summary>
    Public Function Answer(action As Action, ParamArray replies As Action(Of Form)()) As List(Of String)
        Return AnswerWithin(120, action, replies)
    End Function

    Public Function AnswerWithin(seconds As Integer, action As Action, ParamArray replies As Action(Of Form)()) As List(Of String)
        Dim captions As New List(Of String)
        Dim pending = Form.BeginInvoke(action)
        Dim nextReply As Integer = 0
        Dim clock = Stopwatch.StartNew()
        While Not pending.IsCompleted
            If clock.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException(String.Join(", ", captions))
            Dim dialog = Run(Function() Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible))
            If dialog Is Nothing Then
                Thread.Sleep(50)
                Continue While
            End If
            Dim reply As Action(Of Form) = If(nextReply < replies.Length, replies(nextReply), Sub(f) f.DialogResult = DialogResult.Cancel)
            nextReply += 1
            Run(Sub()
                    captions.Add(dialog.Text)
                    reply(dialog)
                End Sub)
            Run(Sub()
                End Sub)
            Thread.Sleep(100)
        End While
        Form.EndInvoke(pending)
        Return captions
    End Function

    ''' <summary>
    ''' Clicks a dialog's button later, so that a dialog it opens in turn can be answered too.
    ''' </summary>
    Public Shared Sub Click(dialog As Form, buttonText As String)
        Dim button = AllControls(dialog).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttonText)
        dialog.BeginInvoke(New Action(AddressOf button.PerformClick))
    End Sub

    Public Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Shared ReadOnly Ok As Action(Of Form) = Sub(f) Click(f, "OK")
    Public Shared ReadOnly Yes As Action(Of Form) = Sub(f) Click(f, "Yes")

    ''' <summary>
    ''' Fills an InputBox and presses OK.
    ''' </summary>
    Public Shared Function Typed(text As String) As Action(Of Form)
        Return Sub(f)
                   AllControls(f).OfType(Of TextBox)().First().Text = text
                   Click(f, "OK")
               End Sub
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Run(Sub() Form.Close())
        Emulator.Dispose()
    End Sub
End Class
