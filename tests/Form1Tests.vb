Imports PsxfinMemoryViewer
Imports Xunit.Abstractions
Imports Xunit.Sdk

''' <summary>
''' File > Exit ends the whole program, so its test runs after the others that share the window.
''' </summary>
Public Class ExitLast
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As ITestCase)(testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name = NameOf(Form1Tests.FileExitEndsTheProgram))
    End Function
End Class

Public Module RegistersWindowTests
    Public Function Rows(registersForm As CpuRegistersForm) As List(Of ListViewItem)
        Dim list = CType(GetType(CpuRegistersForm).GetField("lvRegisters", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(registersForm), ListView)
        Return list.Items.Cast(Of ListViewItem)().ToList()
    End Function
End Module

<TestCaseOrderer("PsxfinMemoryViewer.Tests.ExitLast", "PsxfinMemoryViewer.Tests")>
Public Class Form1Tests
    Implements IClassFixture(Of AttachedWindow)

    Private ReadOnly w As AttachedWindow

    Public Sub New(window As AttachedWindow)
        w = window
    End Sub

    Private Function Cell(offset As Integer) As String
        Return w.Run(Function() w.Form.RichTextBoxHex.Text.Substring(w.CellStart(offset), 2))
    End Function

    Private Function CellColors(offset As Integer) As Color()
        Return w.Run(Function()
                         w.Form.RichTextBoxHex.Select(w.CellStart(offset), 1)
                         Return {w.Form.RichTextBoxHex.SelectionColor, w.Form.RichTextBoxHex.SelectionBackColor}
                     End Function)
    End Function

    Private Function Selected() As Integer()
        Return w.Run(Function() {w.Form.RichTextBoxHex.SelectionStart, w.Form.RichTextBoxHex.SelectionLength})
    End Function

    Private Function Searcher() As MemorySearcher
        Return w.Field(Of MemorySearcher)("searcher")
    End Function

    Private Function ResultRows() As List(Of String)
        Return w.Run(Function() w.Form.ListBoxSearchResults.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToList())
    End Function

    Private Sub FirstScan(sizeButton As RadioButton, value As String)
        w.Run(Sub()
                  sizeButton.Checked = True
                  w.Form.TextBoxSearchValue.Text = value
                  w.Press(w.Form.ButtonFirstScan)
              End Sub)
    End Sub

    Private Sub PressKey(keyData As Keys)
        w.Run(Sub() w.Handler("Form1_KeyDown")(New KeyEventArgs(keyData)))
    End Sub

    Private Sub TypeInGrid(character As Char)
        w.Run(Sub() w.Handler("RichTextBoxHex_KeyPress")(New KeyPressEventArgs(character)))
    End Sub

    Private Function OpenCheatEditor(ParamArray replies As Action(Of Form)()) As List(Of String)
        Return w.Answer(Sub() w.MenuItem("Cheats", "Cheat Entry").PerformClick(), replies)
    End Function

    Private Shared Function AddCode(name As String, code As String) As Action(Of Form)
        Return Sub(f)
                   Dim boxes = AttachedWindow.AllControls(f).OfType(Of TextBox)().ToList()
                   boxes(0).Text = name
                   boxes(1).Text = code
                   AttachedWindow.Click(f, "Add")
               End Sub
    End Function

    Private Shared Function CheatRows(f As Form) As ListView.ListViewItemCollection
        Return AttachedWindow.AllControls(f).OfType(Of ListView)().First().Items
    End Function

    ' --- The window, the process list and the attach ---

    <Fact>
    Public Sub MainWindowOpensWithItsMenusAndPlaceholderRows()
        Dim menus As String() = Nothing
        Dim rows As List(Of String) = Nothing
        w.Run(Sub()
                  Using fresh As New Form1()
                      fresh.Show()
                      menus = fresh.MainMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray()
                      rows = fresh.ListBoxSearchResults.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToList()
                      fresh.Close()
                  End Using
              End Sub)
        Assert.Equal({"File", "Cheats", "View", "Help"}, menus)
        Assert.StartsWith("Address", rows(0))
        Assert.StartsWith("80000000", rows(2))
        Assert.StartsWith("8000FFF0", rows.Last())
    End Sub

    <Fact>
    Public Sub RefreshListsTheEmulatorFirst()
        w.Run(Sub() w.Press(w.Form.ButtonRefreshProcs))
        Assert.Equal("psxfin.exe", w.Run(Function() w.Form.ComboBoxProcesses.Items(0).ToString()))
    End Sub

    <Fact>
    Public Sub AttachFillsTheGridWithTheEmulatorsRam()
        Assert.StartsWith("00000000  ", w.Run(Function() w.Form.RichTextBoxHex.Lines(0)))
        Assert.StartsWith("00001230  ", w.Run(Function() w.Form.RichTextBoxHex.Lines(&H123)))
        Assert.Equal("A5", Cell(&H1234))
    End Sub

    ' --- The cheat editor ---

    <Fact>
    Public Sub TypedCheatIsWrittenInTheOrderTypedUntilUnchecked()
        w.Run(Sub() w.Form.cheatList.Clear())
        Dim captions = OpenCheatEditor(AddCode("Lives", "80008000 12345678"), AttachedWindow.Ok)
        Assert.Equal({"Cheat Entry and Editor", "Cheat Entry and Editor"}, captions)
        Assert.True(w.WaitFor(Function() w.Ram(&H8000, 4).SequenceEqual(New Byte() {&H12, &H34, &H56, &H78})))

        OpenCheatEditor(Sub(f)
                            CheatRows(f)(0).Checked = False
                            AttachedWindow.Click(f, "OK")
                        End Sub)
        Assert.False(w.Run(Function() w.Form.cheatList(0).IsEnabled))
        w.Memory.WriteRAMByte(&H8000, 0)
        Thread.Sleep(1000)
        Assert.Equal(New Byte() {0}, w.Ram(&H8000))
        w.Run(Sub() w.Form.cheatList.Clear())
    End Sub

    <Fact>
    Public Sub MalformedOrOutOfRamCodesAreRefused()
        w.Run(Sub() w.Form.cheatList.Clear())
        Dim captions = OpenCheatEditor(AddCode("Bad", "8000800 12"), AttachedWindow.Ok,
                                       AddCode("Bad", "80200000 12"), AttachedWindow.Ok,
                                       AddCode("Bad", ""), AttachedWindow.Ok,
                                       Sub(f) AttachedWindow.Click(f, "OK"))
        Assert.Equal(3, captions.Where(Function(c) c = "Invalid Code").Count())
        Assert.Empty(w.Run(Function() w.Form.cheatList))
    End Sub

    <Fact>
    Public Sub CancelKeepsTheCheatListAsItWas()
        Dim kept As New CheatCode With {.Name = "Kept", .CodeString = "80008100 01", .Address = &H8100, .Value = {1}, .IsEnabled = True}
        Dim before = w.Run(Function()
                               w.Form.cheatList.Clear()
                               w.Form.cheatList.Add(kept)
                               Return w.Form.cheatList
                           End Function)
        OpenCheatEditor(Sub(f)
                            Dim rows = CheatRows(f)
                            rows(0).Checked = False
                            rows(0).Selected = True
                            AttachedWindow.Click(f, "Remove")
                        End Sub,
                        AddCode("Other", "80008200 02"),
                        Sub(f) AttachedWindow.Click(f, "Cancel"))
        Assert.Same(before, w.Run(Function() w.Form.cheatList))
        Assert.Equal({kept}, before)
        Assert.True(kept.IsEnabled)
        w.Run(Sub() w.Form.cheatList.Clear())
    End Sub

    <Fact>
    Public Sub AddSelectionMakesACheatFromTheGridAndFromAResultRow()
        w.Run(Sub() w.Form.cheatList.Clear())
        w.SelectCells(&H1234, 2)
        w.Answer(Sub() w.ContextItem("hexContextMenu", "Add Selection").PerformClick(), AttachedWindow.Ok)
        Dim fromGrid = w.Run(Function() w.Form.cheatList.Last())
        Assert.Equal(&H1234, fromGrid.Address)
        Assert.Equal(New Byte() {&HA5}, fromGrid.Value)
        Assert.Equal("80001234 ????", fromGrid.CodeString)

        FirstScan(w.Form.RadioButton2, "0x2468")
        w.Run(Sub() w.Form.ListBoxSearchResults.SelectedIndex = 2)
        w.Answer(Sub() w.ContextItem("searchContextMenu", "Add Selection").PerformClick(), AttachedWindow.Ok)
        Dim fromRow = w.Run(Function() w.Form.cheatList.Last())
        Assert.Equal(&H7000, fromRow.Address)
        Assert.Equal("80007000 2468", fromRow.CodeString)
        ' The row shows the value 2468 that RAM holds as 68 24, and the cheat keeps it so.
        Thread.Sleep(1000)
        w.Run(Sub() w.Form.cheatList.Clear())
        Assert.Equal(New Byte() {&H68, &H24}, w.Ram(&H7000, 2))
    End Sub

    ' --- The registers window ---

    <Fact>
    Public Sub CpuRegistersItemShowsTheEmulatorsRegisters()
        w.Run(Sub() w.MenuItem("View", "CPU Registers").PerformClick())
        Dim registersForm = w.Run(Function() w.Form.OwnedForms.OfType(Of CpuRegistersForm)().Single())
        Assert.True(w.WaitFor(Function() RegistersWindowTests.Rows(registersForm)(32).SubItems(2).Text <> "00000000"))
        Dim pc = w.Run(Function() RegistersWindowTests.Rows(registersForm)(32).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text).ToArray())
        w.Run(Sub() registersForm.Close())
        Assert.Equal("pc", pc(0))
        Assert.Matches("^8001[0-9a-f]{4}$", pc(2))
        Assert.Equal(Convert.ToUInt32(pc(2), 16).ToString(), pc(3))
    End Sub

    ' --- The jobs of the grid ---

    <Fact>
    Public Sub TypingHexDigitsWritesNibblesAndPaintsGreen()
        w.SelectCells(&H9000, 0)
        TypeInGrid("7"c)
        TypeInGrid("b"c)
        TypeInGrid("G"c)
        TypeInGrid("x"c)
        Assert.Equal(New Byte() {&H7B, 0}, w.Ram(&H9000, 2))
        Assert.Equal("7B", Cell(&H9000))
        Assert.Equal(Color.Green, CellColors(&H9000)(0))
    End Sub

    <Fact>
    Public Sub CopyRereadsRamAndPasteWritesFromTheCaret()
        w.SelectCells(&H1234, 4)
        w.Run(Sub() w.Handler("RichTextBoxHex_KeyDown")(New KeyEventArgs(Keys.Control Or Keys.C)))
        Assert.Equal("A500", w.Run(Function() Clipboard.GetText()))

        w.Run(Sub() Clipboard.SetText("c0-de"))
        w.SelectCells(&H9100, 0)
        w.Run(Sub() w.Handler("RichTextBoxHex_KeyDown")(New KeyEventArgs(Keys.Control Or Keys.V)))
        Assert.Equal(New Byte() {&HC0, &HDE}, w.Ram(&H9100, 2))

        w.Run(Sub() Clipboard.SetText("0102"))
        w.SelectCells(&H9200, 0)
        w.Run(Sub() w.ContextItem("hexContextMenu", "Paste").PerformClick())
        w.SelectCells(&H9200, 4)
        w.Run(Sub() w.ContextItem("hexContextMenu", "Copy").PerformClick())
        Assert.Equal("0102", w.Run(Function() Clipboard.GetText()))

        ' Two bytes pasted on one selected byte ask first, then fill only that byte.
        w.Run(Sub() Clipboard.SetText("0A0B"))
        w.SelectCells(&H9300, 2)
        Assert.Contains("Warning", w.Answer(Sub() w.ContextItem("hexContextMenu", "Paste").PerformClick(), AttachedWindow.Yes))
        Assert.Equal(New Byte() {&HA, 0}, w.Ram(&H9300, 2))
    End Sub

    <Fact>
    Public Sub GoToSelectsTheAddressAndRefusesWrongOnes()
        Dim openGoTo = Sub() PressKey(Keys.Control Or Keys.G)
        w.Answer(openGoTo, AttachedWindow.Typed("00001234"))
        Assert.Equal({w.Run(Function() w.CellStart(&H1234)), 2}, Selected())

        Assert.Contains("Invalid Address Length", w.Answer(openGoTo, AttachedWindow.Typed("1234"), AttachedWindow.Ok))
        Assert.Contains("Invalid Address Format", w.Answer(openGoTo, AttachedWindow.Typed("80001234"), AttachedWindow.Ok))
    End Sub

    <Fact>
    Public Sub FindSelectsTheNextMatchAndF1Wraps()
        w.Answer(Sub() w.ContextItem("hexContextMenu", "Find").PerformClick(), AttachedWindow.Typed("HELLOPSX"))
        Assert.Equal(w.Run(Function() w.CellStart(&H2000)), Selected()(0))
        PressKey(Keys.F1)
        Assert.Equal(w.Run(Function() w.CellStart(&H3000)), Selected()(0))
        PressKey(Keys.F1)
        Assert.Equal(w.Run(Function() w.CellStart(&H2000)), Selected()(0))

        Assert.Contains("Not Found", w.Answer(Sub() w.ContextItem("hexContextMenu", "Find").PerformClick(), AttachedWindow.Typed("NOSUCHTEXT"), AttachedWindow.Ok))

        ' A phrase with a space is text too.
        w.Answer(Sub() w.ContextItem("hexContextMenu", "Find").PerformClick(), AttachedWindow.Typed("GAME OVER"))
        Assert.Equal(w.Run(Function() w.CellStart(&H6000)), Selected()(0))
    End Sub

    <Fact>
    Public Sub ReplaceChangesTheFirstMatchAndReplaceAllEveryMatch()
        Dim captions = w.Answer(Sub() w.ContextItem("hexContextMenu", "Replace in RAM").PerformClick(),
                                AttachedWindow.Typed("CAFE"), AttachedWindow.Typed("BEEF"), AttachedWindow.Ok)
        Assert.Equal("Replace Complete", captions.Last())
        Assert.Equal(New Byte() {&HBE, &HEF}, w.Ram(&H4000, 2))

        captions = w.Answer(Sub() w.ContextItem("hexContextMenu", "Replace All").PerformClick(),
                            AttachedWindow.Typed("DE AD BE"), AttachedWindow.Typed("FACE01"), AttachedWindow.Ok)
        Assert.Equal("Complete", captions.Last())
        For Each offset In {&H5000, &H5010, &H5020}
            Assert.Equal(New Byte() {&HFA, &HCE, 1}, w.Ram(offset, 3))
        Next
        Assert.Equal("FA", Cell(&H5010))
    End Sub

    <Fact>
    Public Sub RestoreWritesBackTheAttachTimeValueOfEditedBytes()
        w.SelectCells(&HA000, 0)
        TypeInGrid("F"c)
        TypeInGrid("F"c)
        Assert.Equal(New Byte() {&HFF}, w.Ram(&HA000))
        Dim captions = w.Answer(Sub() w.ContextItem("hexContextMenu", "Restore Only Modified").PerformClick(), AttachedWindow.Yes, AttachedWindow.Ok)
        Assert.Equal("Restore Complete", captions.Last())
        Assert.Equal(New Byte() {0}, w.Ram(&HA000))
        Assert.Equal("00", Cell(&HA000))
    End Sub

    <Fact>
    Public Sub HighlightClearFreezeAndUnfreeze()
        w.SelectCells(&H1234, 2)
        w.Run(Sub() w.ContextItem("hexContextMenu", "Highlight Bytes").PerformClick())
        Assert.Contains(&H1234, w.Field(Of HashSet(Of Integer))("highlightedOffsets"))
        Assert.Equal(Color.Yellow, CellColors(&H1234)(1))
        w.Run(Sub() w.ContextItem("hexContextMenu", "Clear Yellow").PerformClick())
        Assert.Empty(w.Field(Of HashSet(Of Integer))("highlightedOffsets"))
        Assert.Equal(Color.White, CellColors(&H1234)(1))

        ' Frozen bytes are written back on every tick, whatever else writes them meanwhile.
        w.SelectCells(&HC000, 4)
        Assert.Contains("Value Frozen", w.Answer(Sub() w.ContextItem("hexContextMenu", "Freeze Value").PerformClick(), AttachedWindow.Ok))
        Assert.Equal(New Byte() {0, 0}, Searcher().FrozenAddresses(&HC000))
        w.Memory.WriteRAMByte(&HC001, &H77)
        Assert.True(w.WaitFor(Function() w.Ram(&HC001)(0) = 0))

        w.SelectCells(&HC000, 0)
        Assert.Contains("Value Unfrozen", w.Answer(Sub() w.ContextItem("hexContextMenu", "Unfreeze Value").PerformClick(), AttachedWindow.Ok))
        w.Memory.WriteRAMByte(&HC001, &H77)
        Thread.Sleep(1000)
        Assert.Equal(New Byte() {&H77}, w.Ram(&HC001))

        ' With no selection, the caret's byte alone is frozen, even from its second digit.
        w.Run(Sub() w.Form.RichTextBoxHex.Select(w.CellStart(&HC100) + 1, 0))
        w.Answer(Sub() w.ContextItem("hexContextMenu", "Freeze Value").PerformClick(), AttachedWindow.Ok)
        Assert.Equal(1, Searcher().FrozenAddresses(&HC100).Length)
        Searcher().FrozenAddresses.Remove(&HC100)
    End Sub

    <Fact>
    Public Sub ExactScansListLiveValuesAtTheChosenSize()
        FirstScan(w.Form.RadioButton4, "0x13572468")
        Assert.Equal("RAM Scan Found: 1 addresses", w.Run(Function() w.Form.LabelSearchCount.Text))
        Assert.Equal("324478056", w.Run(Function() w.Form.TextBoxSearchValue.Text))
        Assert.Matches("^80007000 +13572468 +324478056", ResultRows()(2))

        w.Run(Sub() w.Press(w.Form.ButtonNextScan))
        Assert.Equal("Filtered (Exact): 1 addresses", w.Run(Function() w.Form.LabelSearchCount.Text))
        w.Run(Sub() w.Form.RadioButton1.Checked = True)
        Assert.Matches("^80007000 +68 +104", ResultRows()(2))

        w.Answer(Sub() w.ContextItem("hexContextMenu", "Search Value").PerformClick(), AttachedWindow.Typed("$A5"))
        Assert.Contains(ResultRows(), Function(r) Text.RegularExpressions.Regex.IsMatch(r, "^80001234 +A5 "))
        Assert.StartsWith("RAM Scan Found: ", w.Run(Function() w.Form.LabelSearchCount.Text))

        ' Values outside 0 to 4294967295 are refused, not a crash.
        w.Run(Sub() w.Form.TextBoxSearchValue.Text = "-1")
        Assert.Contains("Invalid Value", w.Answer(Sub() w.Press(w.Form.ButtonFirstScan), AttachedWindow.Ok))
        Assert.Contains("Invalid Value", w.Answer(Sub() w.Press(w.Form.ButtonNextScan), AttachedWindow.Ok))
        Assert.Contains("Invalid Value", w.Answer(Sub() w.ContextItem("hexContextMenu", "Search Value").PerformClick(), AttachedWindow.Typed("4294967296"), AttachedWindow.Ok))
    End Sub

    <Fact>
    Public Sub RelativeScansFollowTheFrameCounter()
        FirstScan(w.Form.RadioButton4, "")
        Assert.Equal("Snapshot Created: 2097152 addresses", w.Run(Function() w.Form.LabelSearchCount.Text))
        w.Run(Sub() w.Press(w.Form.ButtonUnknownValue))
        Thread.Sleep(300)
        w.Run(Sub() w.Press(w.Form.ButtonGreaterThan))
        Assert.Contains(Searcher().MatchingResults, Function(m) m.Offset = &H40)
        Assert.DoesNotContain(Searcher().MatchingResults, Function(m) m.Offset = &H7000)
        Assert.StartsWith("Filtered (Greater): ", w.Run(Function() w.Form.LabelSearchCount.Text))
        Thread.Sleep(300)
        w.Run(Sub() w.Press(w.Form.ButtonLessThan))
        Assert.DoesNotContain(Searcher().MatchingResults, Function(m) m.Offset = &H40)
        Assert.StartsWith("Filtered (Less/Equal): ", w.Run(Function() w.Form.LabelSearchCount.Text))
    End Sub

    <Fact>
    Public Sub ResultRowsGoToTheirByteAndCopyTheirAddress()
        FirstScan(w.Form.RadioButton4, "324478056")
        w.Run(Sub()
                  w.Form.ListBoxSearchResults.SelectedIndex = 2
                  w.Handler("ListBoxSearchResults_DoubleClick")(EventArgs.Empty)
              End Sub)
        Assert.Equal({w.Run(Function() w.CellStart(&H7000)), 2}, Selected())
        w.Run(Sub() w.ContextItem("searchContextMenu", "Copy").PerformClick())
        Assert.Equal("0x80007000", w.Run(Function() Clipboard.GetText()))
    End Sub

    <Fact>
    Public Sub LiveViewRepaintsWhatTheGameChangesInBlue()
        w.ScrollTo(0)
        w.Memory.WriteRAMByte(&H31, &H3C)
        Assert.True(w.WaitFor(Function() Cell(&H31) = "3C"))
        Assert.Equal(Color.Blue, CellColors(&H31)(0))
    End Sub

    ' --- Menus ---

    Private Shared Function ChooseFile(path As String, buttonText As String) As Action(Of Form)
        Return Sub(f)
                   AttachedWindow.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   AttachedWindow.Click(f, buttonText)
               End Sub
    End Function

    <Fact>
    Public Sub SaveDumpWritesTheRamAndLoadStateWritesItBack()
        Dim saved As String = Path.Combine(Path.GetTempPath(), "psxfin-test-save.bin")
        File.Delete(saved)
        ' Rows out of view, whose bytes the game changed, are saved as RAM holds them now.
        w.ScrollTo(0)
        w.Memory.WriteRAMByte(&HB200, &H33)
        Thread.Sleep(1000)
        Assert.Equal("Save Complete", w.Answer(Sub() w.MenuItem("File", "Save RAM Dump").PerformClick(), ChooseFile(saved, "Save"), AttachedWindow.Ok).Last())
        Dim bytes = File.ReadAllBytes(saved)
        Assert.Equal(2097152, bytes.Length)
        Assert.Equal(&HA5, bytes(&H1234))
        Assert.Equal(&H33, bytes(&HB200))

        bytes(&HB000) = &H5A
        bytes(&HB200) = 0
        File.WriteAllBytes(saved, bytes)
        Assert.Equal("Load Complete", w.Answer(Sub() w.MenuItem("File", "Load State").PerformClick(), ChooseFile(saved, "Open"), AttachedWindow.Ok).Last())
        Assert.Equal(New Byte() {&H5A}, w.Ram(&HB000))
        Assert.Equal(New Byte() {0}, w.Ram(&HB200))
        ' The grid shows a loaded byte once its row is in view.
        w.ScrollTo(&HB000)
        Assert.True(w.WaitFor(Function() Cell(&HB000) = "5A"))

        File.WriteAllBytes(saved, New Byte(1023) {})
        Assert.Contains("File Error", w.Answer(Sub() w.MenuItem("File", "Load State").PerformClick(), ChooseFile(saved, "Open"), AttachedWindow.Ok))
    End Sub

    <Fact>
    Public Sub RefreshRateSetsTheIntervalAndRefusesBadValues()
        Dim setRate = Sub() w.MenuItem("View", "Set Refresh Rate").PerformClick()
        Assert.Equal("Speed Updated", w.Answer(setRate, AttachedWindow.Typed("120"), AttachedWindow.Ok).Last())
        Assert.Equal(120, w.Run(Function() w.Form.TimerRefresh.Interval))
        Assert.Equal("Error", w.Answer(setRate, AttachedWindow.Typed("9"), AttachedWindow.Ok).Last())
        Assert.Equal("Error", w.Answer(setRate, AttachedWindow.Typed("fast"), AttachedWindow.Ok).Last())
        Assert.Equal(120, w.Run(Function() w.Form.TimerRefresh.Interval))
        w.Run(Sub() w.Form.TimerRefresh.Interval = 150)
    End Sub

    <Fact>
    Public Sub FileExitEndsTheProgram()
        w.Run(Sub() w.MenuItem("File", "Exit").PerformClick())
        ' Application.Exit closes and disposes every form at once. Its quit message goes to the thread
        ' that first started Mono's windowing, which need not be this window's thread.
        Assert.True(w.Form.IsDisposed)
    End Sub
End Class
