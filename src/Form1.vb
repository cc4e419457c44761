Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO

''' <summary>
''' Main window of the viewer: it attaches to a chosen process through psxMem, mirrors 2 MB of that
''' process's RAM as a fixed-width text grid in RichTextBoxHex, and lets the user edit, find,
''' replace, freeze, highlight and turn bytes into cheats. TimerRefresh drives the live side: each
''' tick applies freezes and enabled cheats, rereads RAM and repaints only the visible cells that
''' differ from previousRamSnapshot. Every method that finds a byte on screen relies on the row
''' layout built by InitializeRichTextBoxGrid, so changing that layout means changing all the
''' character-index arithmetic below.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Reads and writes the attached process's RAM; it is handed to searcher at load, so freezes,
    ''' scans and edits all act on the same process.
    ''' </summary>
    Private psxMem As New PsxfinMemory()
    ''' <summary>
    ''' Created in Form1_Load; holds scan results and the frozen-address table that the tick
    ''' enforces and that every painter checks before choosing the red freeze colours.
    ''' </summary>
    Private searcher As MemorySearcher
    Private isPsxMode As Boolean = True

    ' Context Menus for Editing and Searching
    Private hexContextMenu As New ContextMenuStrip()
    Private searchContextMenu As New ContextMenuStrip()

    ' Searching History
    Private lastSearchQuery As String = String.Empty
    ''' <summary>
    ''' Offset of the last Find hit; FindNextInRAM resumes one byte past it, and a new Find resets
    ''' it to 0.
    ''' </summary>
    Private lastSearchIndex As Integer = 0

    ' Original game RAM snapshot taken during attach for success restore
    Private originalRamSnapshot As Byte() = Nothing
    ''' <summary>
    ''' Shadow copy of RAM as last painted. The tick compares fresh reads against it and repaints
    ''' only bytes that differ, so any method that writes memory and paints the cell itself also
    ''' stores the new value here. originalRamSnapshot, by contrast, is read once at attach and
    ''' supplies the values for restore.
    ''' </summary>
    Private previousRamSnapshot As Byte() = Nothing

    ' Tracking modified real-time memory addresses
    Private modifiedOffsets As New Dictionary(Of Integer, Byte)()

    ' ==========================================================
    ' STORES ALL VISUALLY SELECTED AND FROZEN YELLOW ADDRESSES
    ' OFFSETS PERSIST PROFILE-LIKE UNTIL UNHIGHLIGHTED OR DETACHED
    ' ==========================================================
    Private highlightedOffsets As New HashSet(Of Integer)()

    ' Active cheat list (leave global, default empty)
    Public cheatList As New List(Of CheatCode)()

    ' Win32 APIs to stop field selection jumps and preserve scrollbars
    Private Const WM_SETREDRAW As Integer = &HB
    ''' <summary>
    ''' EM_GETSCROLLPOS and EM_SETSCROLLPOS read and set the rich edit scroll position through a
    ''' POINTAPI; bulk repaints bracket their Select calls with them and with WM_SETREDRAW 0 and 1,
    ''' so the view neither flickers nor jumps to the last cell selected.
    ''' </summary>
    Private Const EM_GETSCROLLPOS As Integer = &H4DD
    Private Const EM_SETSCROLLPOS As Integer = &H4DE

    ''' <summary>
    ''' Two sequential 32-bit integers, the same shape as the Win32 POINT that EM_GETSCROLLPOS fills
    ''' and EM_SETSCROLLPOS reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINTAPI
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Overload for plain messages such as WM_SETREDRAW, where wParam 0 stops painting and 1
    ''' resumes it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr,
                                        ByVal wMsg As Integer,
                                        ByVal wParam As IntPtr,
                                        ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Overload passing POINTAPI by reference so the scroll messages can fill it or read it in
    ''' place.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr,
                                        ByVal wMsg As Integer,
                                        ByVal wParam As IntPtr,
                                        ByRef lParam As POINTAPI) As IntPtr
    End Function

    ''' <summary>
    ''' Fixed size used for every full-RAM read, scan bound, range check and the save and load size
    ''' rule; 2097152 bytes make 131072 grid rows of 16 bytes.
    ''' </summary>
    Private Function GetRamSize() As Integer
        ' Psxfin 1.13 RAM Size check
        Return 2097152 ' 2MB
    End Function

    ''' <summary>
    ''' Every read goes through psxMem; callers check themselves for Nothing and for arrays shorter
    ''' than asked.
    ''' </summary>
    Private Function ReadMemory(ByVal offset As Integer, ByVal size As Integer) As Byte()
        Return psxMem.ReadRAM(offset, size)
    End Function

    ' Secure Byte Write helper that updates Undo tracking
    Private Sub WriteMemoryByte(ByVal offset As Integer, ByVal val As Byte)
        ' Only the first write to an offset records a value, and it comes from the attach-time
        ' snapshot rather than current RAM, so after several edits restore still returns the byte
        ' seen at attach. Without an attach snapshot nothing is recorded.
        If originalRamSnapshot IsNot Nothing AndAlso offset < originalRamSnapshot.Length Then
            If Not modifiedOffsets.ContainsKey(offset) Then
                modifiedOffsets(offset) = originalRamSnapshot(offset)
            End If
        End If

        ' The process is written before the grid is touched, so memory changes even when the cell
        ' cannot be found on screen below.
        psxMem.WriteRAMByte(offset, val)

        ' Sync GUI text area without redrawing entire viewport
        Dim rowIndex As Integer = offset \ 16
        ' Example: offset 0x25 (37) gives row 2 and column 5.
        Dim colIndex As Integer = offset Mod 16

        ' Optimized direct screen injection
        Dim targetRow As Integer = Math.Min(rowIndex, RichTextBoxHex.Lines.Length - 1)
        If targetRow < 0 Then Exit Sub

        Dim rowStartChar As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(targetRow)
        If rowStartChar < 0 Then Exit Sub

        ' Offset Math: Address (0-7) + 2 spaces = index 10.
        ' Each byte takes 2 chars, with a space after every second byte.
        Dim charsBeforeCharCount As Integer = (colIndex \ 2) * 5 + (colIndex Mod 2) * 2
        ' Continuing the example, column 5 gives 5\2*5 + 1*2 = 12 characters into the hex area, so
        ' its two digits start 22 characters into row 2.
        Dim targetHexCharStart As Integer = rowStartChar + 10 + charsBeforeCharCount

        ' Stops the write from touching text when the grid is shorter than expected, for example
        ' while the box is still empty before the first attach.
        If targetHexCharStart + 2 <= RichTextBoxHex.Text.Length Then
            RichTextBoxHex.Select(targetHexCharStart, 2)
            ' Two digits replace two digits, so the row length and every later character index
            ' stay fixed; only the hex cell is rewritten here, not the ASCII column.
            RichTextBoxHex.SelectedText = val.ToString("X2")
            RichTextBoxHex.Select(targetHexCharStart, 2)

            ' Colour priority shared by all painters: frozen red, then yellow highlight, then the
            ' plain colour; here the plain colour is green, marking a byte written from this form,
            ' while the tick uses blue for bytes the game changed.
            If searcher IsNot Nothing AndAlso searcher.IsFrozen(offset) Then
                RichTextBoxHex.SelectionBackColor = Color.Red
                RichTextBoxHex.SelectionColor = Color.White
            ElseIf highlightedOffsets.Contains(offset) Then
                RichTextBoxHex.SelectionBackColor = Color.Yellow
                RichTextBoxHex.SelectionColor = Color.Black
            Else
                RichTextBoxHex.SelectionBackColor = Color.White
                RichTextBoxHex.SelectionColor = Color.Green
            End If

            ' Sync previous snapshot in memory immediately so TimerRefresh retains the update on next tick
            If previousRamSnapshot IsNot Nothing AndAlso offset < previousRamSnapshot.Length Then
                ' Only reached when the cell was found; otherwise the snapshot keeps the old value
                ' and the tick later repaints that byte in blue.
                previousRamSnapshot(offset) = val
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the menu bar in code at load; each item is wired to its handler through the
    ''' ToolStripMenuItem constructor, and setting MainMenuStrip after adding the strip to Controls
    ''' makes it the form's main menu.
    ''' </summary>
    Private Sub SetupTopMenu()
        Dim topMenu As New MenuStrip()

        ' File Menu with full Save and Load state options
        Dim fileMenu As New ToolStripMenuItem("File")
        Dim saveStateItem As New ToolStripMenuItem("Save RAM Dump (.bin)...", Nothing, AddressOf OnMenuSaveStateClick)
        Dim loadStateItem As New ToolStripMenuItem("Load State (.bin / .psv)...", Nothing, AddressOf OnMenuLoadStateClick)
        Dim exitItem As New ToolStripMenuItem("Exit", Nothing, AddressOf OnMenuExitClick)

        fileMenu.DropDownItems.Add(saveStateItem)
        fileMenu.DropDownItems.Add(loadStateItem)
        fileMenu.DropDownItems.Add(New ToolStripSeparator())
        fileMenu.DropDownItems.Add(exitItem)

        ' Cheats Menu
        Dim cheatsMenu As New ToolStripMenuItem("Cheats")
        Dim manageCheatsItem As New ToolStripMenuItem("Cheat Entry and Editor...", Nothing, AddressOf OnMenuManageCheatsClick)
        cheatsMenu.DropDownItems.Add(manageCheatsItem)

        ' View Menu for refresh rate control
        Dim viewMenu As New ToolStripMenuItem("View")
        Dim speedControlItem As New ToolStripMenuItem("Set Refresh Rate (Turbo / 50ms)...", Nothing, AddressOf OnMenuSetRefreshRateClick)
        viewMenu.DropDownItems.Add(speedControlItem)
        Dim registersItem As New ToolStripMenuItem("CPU Registers...", Nothing, AddressOf OnMenuCpuRegistersClick)
        viewMenu.DropDownItems.Add(registersItem)

        ' Help Menu
        Dim helpMenu As New ToolStripMenuItem("Help")
        Dim aboutItem As New ToolStripMenuItem("About...", Nothing, AddressOf OnMenuAboutClick)
        helpMenu.DropDownItems.Add(aboutItem)

        topMenu.Items.Add(fileMenu)
        topMenu.Items.Add(cheatsMenu)
        topMenu.Items.Add(viewMenu)
        topMenu.Items.Add(helpMenu)

        Me.MainMenuStrip = topMenu
        Me.Controls.Add(topMenu)
    End Sub

    ''' <summary>
    ''' Fires for user moves and also for every programmatic Select made by the painters, so the
    ''' label ends on whatever selection each routine restores last. It shows the grid's 0-based
    ''' offset, e.g. the caret on column 5 of row 2 shows [Memory - $00000025], not the
    ''' 80000000-based form used in the results list.
    ''' </summary>
    Private Sub RichTextBoxHex_SelectionChanged(sender As Object, e As EventArgs) Handles RichTextBoxHex.SelectionChanged
        ' Update the current address label whenever the user clicks or moves selection
        If RichTextBoxHex.TextLength = 0 Then Exit Sub

        Dim charIndex As Integer = RichTextBoxHex.SelectionStart
        Dim offset As Integer = GetMemoryOffsetFromCharIndex(charIndex)

        If offset >= 0 Then
            LabelCurrentAddress.Text = String.Format("[Memory - ${0}]", offset.ToString("X8"))
        Else
            LabelCurrentAddress.Text = "[Memory - ]"
        End If
    End Sub

    ''' <summary>
    ''' InputBox returns an empty string on Cancel, which exits with no change. Non-numbers and
    ''' values under 10 are rejected; an accepted value applies at once to the running timer.
    ''' </summary>
    Private Sub OnMenuSetRefreshRateClick(sender As Object, e As EventArgs)
        Dim input As String = InputBox("Enter refresh speed in milliseconds (Lower = Faster, e.g. 50 for Turbo, 150 for Normal):",
                                       "RAM Update Refresh Rate",
                                       TimerRefresh.Interval.ToString())
        If String.IsNullOrEmpty(input) Then Exit Sub

        Dim interval As Integer
        If Integer.TryParse(input, interval) AndAlso interval >= 10 Then
            TimerRefresh.Interval = interval
            MessageBox.Show($"Refresh rate updated! Live RAM is now updating every {interval}ms.",
                            "Speed Updated",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        Else
            MessageBox.Show("Invalid interval. Please enter a number greater than or equal to 10.",
                            "Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub OnMenuCpuRegistersClick(sender As Object, e As EventArgs)
        Dim registersForm As New CpuRegistersForm(psxMem)
        registersForm.Show(Me)
    End Sub

    ''' <summary>
    ''' Shows fixed text only and changes no state.
    ''' </summary>
    Private Sub OnMenuAboutClick(sender As Object, e As EventArgs)
        MessageBox.Show("Psxfin Memory Viewer" & vbCrLf &
                        "Version 1.0 (Pro Cheat Edition)" & vbCrLf &
                        "Created by Alex Doe" & vbCrLf & vbCrLf &
                        "Real-time PS1 Memory Viewer, live hex editing, and search cheats." &
                        ", add cheat, freeze/unfreeze and more futures",
                        "About Psxfin 1.13 Memory Viewer Ver 1.0",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Wires up the whole form: searcher is created first because the menus, scans and painters
    ''' reach it, then menus, grid style, context menus and the process list are set up. KeyPreview
    ''' routes keys to Form1_KeyDown first, so F1 and Ctrl+G work whichever control has focus.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.KeyPreview = True ' Enables key shortcuts form level
        searcher = New MemorySearcher(psxMem)
        isPsxMode = True ' Default tracking to Psxfin context menu actions

        SetupTopMenu()
        SetupRichTextBoxStyle()

        SetupContextMenu()
        SetupSearchContextMenu()
        RefreshProcessList()

        ' Ensure standard text editing behaves properly (editable, selectable, no drag and drop)
        RichTextBoxHex.EnableAutoDragDrop = False
        RichTextBoxHex.AllowDrop = False

        ' Default Data Size to 1 byte manually ensuring first search works immediately
        Dim rb1 As Control = Me.Controls.Find("RadioButton1Byte", True).FirstOrDefault()
        ' Controls.Find with True searches nested containers; the descriptive name is tried first
        ' and the designer name RadioButton1 is the fallback. Checking it clears RadioButton4,
        ' which the designer marks as the default, so scans start at 1 byte.
        If rb1 Is Nothing Then rb1 = Me.Controls.Find("RadioButton1", True).FirstOrDefault()
        If rb1 IsNot Nothing Then CType(rb1, RadioButton).Checked = True

        ' Handlers are attached only after the default is set, so setting it does not call
        ' OnDataSizeChanged; recursion is needed because the radio buttons sit inside
        ' GroupBoxDataSize rather than directly on the form.
        For Each c As Control In Me.Controls
            AttachRadioButtonRecursive(c)
        Next

        ' The results list holds placeholder rows until a scan runs; the interval set next
        ' replaces the designer's 200 ms, and the timer is not started here.
        PopulateDefaultAddressList()
        TimerRefresh.Interval = 150
    End Sub

    ''' <summary>
    ''' Monospaced Consolas keeps every row's characters in fixed columns, and WordWrap off keeps
    ''' each 16-byte row on one text line; the line and character arithmetic throughout the class
    ''' depends on both. HideSelection off keeps a found or jumped-to byte visible while a dialog
    ''' has focus.
    ''' </summary>
    Private Sub SetupRichTextBoxStyle()
        RichTextBoxHex.Font = New Font("Consolas", 10, FontStyle.Regular)
        RichTextBoxHex.DetectUrls = False
        RichTextBoxHex.WordWrap = False
        RichTextBoxHex.BackColor = Color.White
        RichTextBoxHex.HideSelection = False
        RichTextBoxHex.Modified = False
    End Sub

    ''' <summary>
    ''' Fills the results list with 4096 placeholder rows for offsets 0 to 65520 in steps of 16,
    ''' shown as 80000000 to 8000FFF0 with ?? values. The first two rows are the header and the
    ''' dashes, which every list handler skips by looking for "Address" or "---" in the text.
    ''' </summary>
    Private Sub PopulateDefaultAddressList()
        ListBoxSearchResults.Items.Clear()
        ListBoxSearchResults.BeginUpdate()

        Dim header As String = "Address".PadRight(16) & "HEX".PadRight(12) & "DEC"
        Dim separator As String = New String("-"c, 38)

        ListBoxSearchResults.Items.Add(header)
        ListBoxSearchResults.Items.Add(separator)

        For off As Integer = 0 To 65535 Step 16
            ' Offset 0x30 gives 80000030.
            Dim visualAddress As UInteger = CUInt(2147483648UI + off)
            Dim addrStr As String = visualAddress.ToString("X8")

            ' Handlers later split rows on whitespace, so only the field order matters, address
            ' first and hex second, not the padding widths.
            Dim itemStr As String = $"{addrStr.PadRight(16)}{"??".PadRight(12)}{"??"}"
            ListBoxSearchResults.Items.Add(itemStr)
        Next
        ListBoxSearchResults.EndUpdate()
    End Sub

    ''' <summary>
    ''' Walks the control tree depth-first; every RadioButton found gets the same CheckedChanged
    ''' handler, and any other control that has children is searched in turn.
    ''' </summary>
    Private Sub AttachRadioButtonRecursive(parent As Control)
        For Each child As Control In parent.Controls
            If TypeOf child Is RadioButton Then
                AddHandler DirectCast(child, RadioButton).CheckedChanged, AddressOf OnDataSizeChanged
            ElseIf child.HasChildren Then
                AttachRadioButtonRecursive(child)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the width of the first checked button, trying sizes from smallest up and, for each,
    ''' a descriptive name before the designer name; with none checked it returns 1. It is read
    ''' fresh on every scan and list refresh, so changing the radio changes how existing results are
    ''' decoded.
    ''' </summary>
    Private Function GetSelectedDataSize() As Integer
        Dim rb1 As Control = Me.Controls.Find("RadioButton1Byte", True).FirstOrDefault()
        If rb1 Is Nothing Then rb1 = Me.Controls.Find("RadioButton1", True).FirstOrDefault()
        If rb1 IsNot Nothing AndAlso CType(rb1, RadioButton).Checked Then Return 1

        Dim rb2 As Control = Me.Controls.Find("RadioButton2Bytes", True).FirstOrDefault()
        If rb2 Is Nothing Then rb2 = Me.Controls.Find("RadioButton2", True).FirstOrDefault()
        If rb2 IsNot Nothing AndAlso CType(rb2, RadioButton).Checked Then Return 2

        Dim rb3 As Control = Me.Controls.Find("RadioButton3Bytes", True).FirstOrDefault()
        If rb3 Is Nothing Then rb3 = Me.Controls.Find("RadioButton3", True).FirstOrDefault()
        If rb3 IsNot Nothing AndAlso CType(rb3, RadioButton).Checked Then Return 3

        Dim rb4 As Control = Me.Controls.Find("RadioButton4Bytes", True).FirstOrDefault()
        If rb4 Is Nothing Then rb4 = Me.Controls.Find("RadioButton4", True).FirstOrDefault()
        If rb4 IsNot Nothing AndAlso CType(rb4, RadioButton).Checked Then Return 4

        Dim rb8 As Control = Me.Controls.Find("RadioButton8Bytes", True).FirstOrDefault()
        If rb8 Is Nothing Then rb8 = Me.Controls.Find("RadioButton8", True).FirstOrDefault()
        If rb8 IsNot Nothing AndAlso CType(rb8, RadioButton).Checked Then Return 8

        Return 1
    End Function

    ''' <summary>
    ''' Reached for any focused control because KeyPreview is on; SuppressKeyPress stops G or F1
    ''' from also reaching the grid as a keystroke.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Check if Ctrl + G is pressed (Go to Address dialog)
        If e.Control AndAlso e.KeyCode = Keys.G Then
            e.SuppressKeyPress = True
            ShowGotoAddressDialog()
        ElseIf e.KeyCode = Keys.F1 Then
            e.SuppressKeyPress = True
            FindNextInRAM()
        End If
    End Sub

    ''' <summary>
    ''' Cancel gives an empty string and exits. A $ or 0x prefix and spaces are stripped, then
    ''' exactly 8 hex digits are required.
    ''' </summary>
    Private Sub ShowGotoAddressDialog()
        Dim input As String = InputBox("Enter Address to jump to (e.g. 00000000 or 00012345):", "Go to RAM Address", "00000000")
        If String.IsNullOrEmpty(input) Then Exit Sub ' Clicked Cancel

        Dim cleanInput As String = input.Trim().Replace("$", "").Replace("0x", "").Replace("0X", "").Replace(" ", "")

        If cleanInput.Length <> 8 Then
            MessageBox.Show("you must write 00000000 not " & cleanInput, "Invalid Address Length", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim tAddrParsed As UInteger
        If UInteger.TryParse(cleanInput, Globalization.NumberStyles.HexNumber, Nothing, tAddrParsed) Then
            ' Addresses with the top bit set are refused, and the message offers the masked form,
            ' e.g. 80012345 suggests 00012345, because the grid is numbered from 00000000.
            If tAddrParsed >= 2147483648UI Then
                Dim strVal As String = (tAddrParsed And 2147483647UI).ToString("X8")
                MessageBox.Show($"you must add address ""{strVal}"" not ""{cleanInput}""", "Invalid Address Format", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                ' Pass the value to our core logic function
                GoToAddress(tAddrParsed)
            End If
        Else
            MessageBox.Show("Invalid Hexadecimal address format!", "Parse Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Example 00012345: offset 74565 gives row 4660 and column 5; rows must be below 131072. The
    ''' row is clamped to the grid's last line so the line index stays valid, and Select followed by
    ''' ScrollToCaret brings the byte into view.
    ''' </summary>
    Private Sub GoToAddress(ByVal targetAddress As UInteger)
        Dim targetOffset As Integer = CInt(targetAddress)
        Dim targetRowIndex As Integer = targetOffset \ 16
        Dim targetColIndex As Integer = targetOffset Mod 16

        If targetRowIndex >= 0 AndAlso targetRowIndex < GetRamSize() \ 16 Then
            ' Position selection and caret cursor on top of the hex bytes row text string directly
            Dim checkedRowIndex As Integer = Math.Min(targetRowIndex, RichTextBoxHex.Lines.Length - 1)
            If checkedRowIndex < 0 Then Exit Sub

            Dim rowStartChar As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(checkedRowIndex)
            If rowStartChar < 0 Then Exit Sub

            ' Same layout formula as WriteMemoryByte; for column 5 the digits start 10 + 10 + 2 =
            ' 22 characters into the row.
            Dim targetHexCharStart As Integer = rowStartChar + 10 + (targetColIndex \ 2) * 5 + (targetColIndex Mod 2) * 2

            ' Select the 2 hex digits (1 byte) and force render scrolls
            RichTextBoxHex.Select(targetHexCharStart, 2)
            RichTextBoxHex.ScrollToCaret()
        Else
            MessageBox.Show("Address out of range for current Emulator!", "Invalid Address", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Clearing first lets the setup run again without duplicate items. The menu is shown by hand
    ''' from RichTextBoxHex_MouseDown rather than attached to the control, and each item acts on the
    ''' current grid selection.
    ''' </summary>
    Private Sub SetupContextMenu()
        hexContextMenu.Items.Clear()
        hexContextMenu.Items.Add(New ToolStripMenuItem("Copy", Nothing, AddressOf OnContextMenuCopyClick))
        hexContextMenu.Items.Add(New ToolStripMenuItem("Paste", Nothing, AddressOf OnContextMenuPasteClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Add Selection to Cheat Editor...", Nothing, AddressOf OnContextMenuAddCheatClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Highlight Bytes (Yellow)", Nothing, AddressOf OnContextMenuHighlightYellowClick))
        hexContextMenu.Items.Add(New ToolStripMenuItem("Clear Yellow Highlights", Nothing, AddressOf OnContextMenuClearYellowHighlightsClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Find Hex / Text in RAM... (F1 for Next)", Nothing, AddressOf OnContextMenuFindClick))
        hexContextMenu.Items.Add(New ToolStripMenuItem("Replace in RAM...", Nothing, AddressOf OnContextMenuReplaceClick))
        hexContextMenu.Items.Add(New ToolStripMenuItem("Replace All in RAM...", Nothing, AddressOf OnContextMenuReplaceAllClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Restore Only Modified RAM", Nothing, AddressOf OnContextMenuUndoAllClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Search Value in RAM...", Nothing, AddressOf OnContextMenuSearchValueClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Freeze Value", Nothing, AddressOf OnContextMenuFreezeClick))
        hexContextMenu.Items.Add(New ToolStripMenuItem("Unfreeze Value", Nothing, AddressOf OnContextMenuUnfreezeClick))
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(New ToolStripMenuItem("Show Info", Nothing, AddressOf OnContextMenuShowInfoClick))
    End Sub

    ''' <summary>
    ''' Shown only over real result rows, from ListBoxSearchResults_MouseDown.
    ''' </summary>
    Private Sub SetupSearchContextMenu()
        searchContextMenu.Items.Clear()
        searchContextMenu.Items.Add(New ToolStripMenuItem("Copy", Nothing, AddressOf OnSearchContextMenuCopyClick))
        searchContextMenu.Items.Add(New ToolStripMenuItem("Add Selection to Cheat Editor...", Nothing, AddressOf OnSearchContextMenuAddCheatClick))
    End Sub

    ''' <summary>
    ''' Copies only the address of the selected result, with 0x added unless already there, e.g. row
    ''' 8006366C gives 0x8006366C; header and separator rows are ignored.
    ''' </summary>
    Private Sub OnSearchContextMenuCopyClick(sender As Object, e As EventArgs)
        If ListBoxSearchResults.SelectedIndex >= 0 Then
            Dim itemText As String = ListBoxSearchResults.SelectedItem.ToString()
            If Not itemText.Contains("Address") AndAlso Not itemText.Contains("---") Then
                Dim parts As String() = itemText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length > 0 Then
                    ' Isolate the address (first part, e.g. 8006366C)
                    Dim addrStr As String = parts(0).Trim()
                    ' Format as 0x8006366C
                    Dim cheatAddr As String = If(addrStr.StartsWith("0x", StringComparison.OrdinalIgnoreCase), addrStr, "0x" & addrStr)

                    ' Copy cheat-formatted string to clipboard
                    Clipboard.Clear()
                    Clipboard.SetText(cheatAddr, TextDataFormat.Text)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns a result row into a cheat: the first field is the 80000000-based address and the
    ''' second the hex value shown. Rows below 80000000 are refused because subtracting the base
    ''' would go negative.
    ''' </summary>
    Private Sub OnSearchContextMenuAddCheatClick(sender As Object, e As EventArgs)
        If ListBoxSearchResults.SelectedIndex < 0 Then Exit Sub

        Dim itemText As String = ListBoxSearchResults.SelectedItem.ToString()
        If itemText.Contains("Address") OrElse itemText.Contains("---") Then Exit Sub

        Dim parts As String() = itemText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length < 2 Then Exit Sub

        Dim addrStr As String = parts(0).Trim()
        Dim hexStr As String = parts(1).Trim()

        Dim visualAddr As UInteger
        If Not UInteger.TryParse(addrStr, Globalization.NumberStyles.HexNumber, Nothing, visualAddr) Then Exit Sub
        If visualAddr < 2147483648UI Then Exit Sub

        ' 8006366C becomes offset 0x6366C (407148).
        Dim physicalOffset As Integer = CInt(visualAddr - 2147483648UI)

        ' Non-hex characters are dropped and an odd digit count gets a leading 0, so ?? from a
        ' placeholder row leaves nothing and becomes a single 00 byte below, while 0FFF becomes
        ' bytes 0F FF.
        Dim cleanedHex As String = New String(hexStr.Where(Function(ch) "0123456789ABCDEFabcdef".Contains(ch)).ToArray())
        If cleanedHex.Length Mod 2 <> 0 Then cleanedHex = "0" & cleanedHex

        Dim byteList As New List(Of Byte)()
        For i As Integer = 0 To cleanedHex.Length - 1 Step 2
            Dim parsedByte As Byte
            If Byte.TryParse(cleanedHex.Substring(i, 2), Globalization.NumberStyles.HexNumber, Nothing, parsedByte) Then
                byteList.Add(parsedByte)
            End If
        Next

        If byteList.Count = 0 Then byteList.Add(0)
        ' The row shows the value little-endian, so its digits already hold the bytes reversed, 0F FF
        ' in that example; the tick reads Value from the end, so it writes FF at 0x6366C and 0F at
        ' 0x6366D, the order the bytes have in RAM.
        Dim valueBytes As Byte() = byteList.ToArray()

        ' Format nicely as 8006366C 0FFF (Looks great on the cheat page!)
        Dim cheatStr As String = $"{addrStr} {hexStr}"

        Dim newCheat As New CheatCode()
        newCheat.Name = "New Search Result Cheat"
        newCheat.CodeString = cheatStr
        newCheat.Address = physicalOffset
        newCheat.Value = valueBytes
        newCheat.IsEnabled = True

        ' The cheat joins cheatList before the editor opens; if the editor is cancelled cheatList
        ' is not reassigned, so the entry stays in the list and stays enabled.
        cheatList.Add(newCheat)

        ' Stopping the timer keeps ticks from writing cheats or repainting while the modal editor
        ' is open; it is started afterwards even if it was not running before.
        TimerRefresh.Stop()
        Dim dlg As New CheatEntryForm(cheatList)
        If dlg.ShowDialog() = DialogResult.OK Then
            cheatList = dlg.GetUpdatedCheats()
        End If
        TimerRefresh.Start()
    End Sub

    ''' <summary>
    ''' Right-click first selects the row under the pointer because the menu handlers act on
    ''' SelectedItem; IndexFromPoint gives -1 below the last row, so nothing is shown there.
    ''' </summary>
    Private Sub ListBoxSearchResults_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBoxSearchResults.MouseDown
        If e.Button = MouseButtons.Right Then
            Dim index As Integer = ListBoxSearchResults.IndexFromPoint(e.Location)
            If index >= 0 Then
                ListBoxSearchResults.SelectedIndex = index
                Dim itemText As String = ListBoxSearchResults.SelectedItem.ToString()
                If Not itemText.Contains("Address") AndAlso Not itemText.Contains("---") Then
                    searchContextMenu.Show(ListBoxSearchResults, e.Location)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists each running process name once, with .exe appended, sorted; the emulator's name is
    ''' moved to the top when present so index 0 preselects it. ButtonAttach_Click strips the .exe
    ''' again to look the process up by name.
    ''' </summary>
    Private Sub RefreshProcessList()
        ComboBoxProcesses.Items.Clear()
        Dim processes As Process() = Process.GetProcesses()

        ' Get all valid processes, rename to ProcessName.exe, remove duplicates, and sort
        Dim realProcesses = (From p In processes
                             Where Not String.IsNullOrEmpty(p.ProcessName)
                             Select p.ProcessName & ".exe").Distinct()

        Dim sortedList = (From name In realProcesses Order By name).ToList()

        ' Draw up the standalone emulator application name first if available
        If sortedList.Contains("psxfin.exe", StringComparer.OrdinalIgnoreCase) Then
            sortedList.RemoveAll(Function(x) x.Equals("psxfin.exe", StringComparison.OrdinalIgnoreCase))
            ComboBoxProcesses.Items.Add("psxfin.exe")
        End If

        ' Append all active system processes after
        For Each proc In sortedList
            ComboBoxProcesses.Items.Add(proc)
        Next

        If ComboBoxProcesses.Items.Count > 0 Then
            ComboBoxProcesses.SelectedIndex = 0
        Else
            ComboBoxProcesses.SelectedIndex = -1
        End If
    End Sub

    Private Sub ButtonRefreshProcs_Click(sender As Object, e As EventArgs) Handles ButtonRefreshProcs.Click
        RefreshProcessList()
    End Sub

    ''' <summary>
    ''' Builds the grid as one string with one line per 16 bytes: 8 hex address digits, two spaces,
    ''' 16 bytes as digit pairs with a space after each odd column, two more spaces, then 16 ASCII
    ''' characters. The hex area is characters 10 to 49 and the ASCII area 52 to 67 of each line;
    ''' every position formula in the class assumes this. A failed read leaves the box empty and the
    ''' timer stopped.
    ''' </summary>
    Private Sub InitializeRichTextBoxGrid(ramSize As Integer)
        ' Pause live edit engine loop
        TimerRefresh.Stop()

        RichTextBoxHex.Clear()

        Dim sb As New StringBuilder()
        Dim totalRows As Integer = ramSize \ 16

        ' Preload New RAM for sync tracking before appending string matrix
        Dim initialData As Byte() = ReadMemory(0, ramSize)
        If initialData Is Nothing Then
            MessageBox.Show("Failed to read RAM from emulator process!", "Read Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' seed shadow buffer for live detection
        previousRamSnapshot = CType(initialData.Clone(), Byte())

        For row As Integer = 0 To totalRows - 1
            ' The address column is the 0-based offset, e.g. row 1 starts 00000010, not the
            ' 80000000-based form used in the results list.
            Dim visualAddress As UInteger = CUInt(row * 16)
            sb.Append($"{visualAddress.ToString("X8")}  ")

            Dim asciiChars(15) As Char

            For col As Integer = 0 To 15
                Dim idx As Integer = row * 16 + col
                ' Bytes past the end of a short read show as 00.
                Dim b As Byte = CByte(If(idx < initialData.Length, initialData(idx), 0))
                sb.Append(b.ToString("X2"))
                If col Mod 2 = 1 Then sb.Append(" ")

                ' Bytes 32 to 126 show as their character and all others as a dot, the same rule
                ' the tick uses when it rewrites the ASCII column.
                asciiChars(col) = If(b >= 32 AndAlso b <= 126, Chr(b), "."c)
            Next

            sb.AppendLine($"  {New String(asciiChars)}")
        Next

        ' One assignment replaces any earlier grid text and its colours together.
        RichTextBoxHex.Text = sb.ToString()
        RichTextBoxHex.Modified = False
    End Sub

    ''' <summary>
    ''' Attach flow: resolve the selected name to a process id, attach, build the grid, take the
    ''' restore snapshot, reset per-session state, then start the timer.
    ''' </summary>
    Private Sub ButtonAttach_Click(sender As Object, e As EventArgs) Handles ButtonAttach.Click
        If ComboBoxProcesses.SelectedItem Is Nothing Then
            MessageBox.Show("Please select a process from the list!", "Selection Missing", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        TimerRefresh.Stop()

        Dim selectedProcess As String = ComboBoxProcesses.SelectedItem.ToString()
        If selectedProcess.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            selectedProcess = selectedProcess.Substring(0, selectedProcess.Length - 4)
        End If

        Dim pid As Integer = -1
        ' The first process with that name is used; if none exists pid stays -1 and is passed to
        ' Attach as is.
        Dim matchingProcs As Process() = Process.GetProcessesByName(selectedProcess)
        If matchingProcs.Length > 0 Then
            pid = matchingProcs(0).Id
        End If

        ' On failure the timer restarts only if an earlier attach left a snapshot, so an earlier
        ' session keeps updating.
        If Not psxMem.Attach(pid) Then
            MessageBox.Show("choose correct exe", "Attach Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If previousRamSnapshot IsNot Nothing Then
                TimerRefresh.Start()
            End If
            Exit Sub
        End If

        ' Build the grid from the attached process memory
        InitializeRichTextBoxGrid(GetRamSize())

        ' Snapshot original game ram for reset tracking
        originalRamSnapshot = ReadMemory(0, GetRamSize())
        ' A new session starts with no restore records, no yellow marks and no cheats; frozen
        ' entries held by searcher are not cleared here.
        modifiedOffsets.Clear()
        highlightedOffsets.Clear() ' <-- Clear yellow profile lines on a fresh attach

        ' Clear cheat table on successful new emulator connection
        cheatList.Clear()

        ' Starting the timer last means the first tick finds previousRamSnapshot already seeded by
        ' the grid build and repaints only bytes that changed since.
        TimerRefresh.Start()
    End Sub

    ''' <summary>
    ''' Saves the scroll position and stops painting around the click so any selection change does
    ''' not scroll the view. Right-click shows the edit menu at the pointer with the selection
    ''' intact; a left click first drops any selection length.
    ''' </summary>
    Private Sub RichTextBoxHex_MouseDown(sender As Object, e As MouseEventArgs) Handles RichTextBoxHex.MouseDown
        Dim currentScroll As New POINTAPI()
        SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)

        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

        If e.Button = MouseButtons.Right Then
            hexContextMenu.Show(RichTextBoxHex, e.Location)
        ElseIf e.Button = MouseButtons.Left Then
            If RichTextBoxHex.SelectionLength > 0 Then
                RichTextBoxHex.SelectionLength = 0
            End If
        End If

        SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
        RichTextBoxHex.Invalidate()
    End Sub

    ''' <summary>
    ''' Maps the first and last selected characters to byte offsets and rereads that span from the
    ''' process instead of the grid text, so the clipboard gets current values as contiguous hex,
    ''' e.g. bytes 0A 1B become 0A1B. A selection starting outside the hex area copies nothing.
    ''' </summary>
    Private Sub ExecuteCopy()
        Dim selStart As Integer = RichTextBoxHex.SelectionStart
        Dim selLen As Integer = RichTextBoxHex.SelectionLength
        If selLen > 0 Then
            Dim startOffset As Integer = GetMemoryOffsetFromCharIndex(selStart)
            Dim endOffset As Integer = GetMemoryOffsetFromCharIndex(selStart + selLen - 1)
            If startOffset >= 0 AndAlso endOffset >= startOffset Then
                Dim byteLen As Integer = endOffset - startOffset + 1
                Dim readData As Byte() = ReadMemory(startOffset, byteLen)
                If readData IsNot Nothing AndAlso readData.Length > 0 Then
                    Dim hexStrClip As String = BitConverter.ToString(readData).Replace("-", "")
                    Clipboard.Clear()
                    Clipboard.SetText(hexStrClip, TextDataFormat.Text)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any clipboard text is accepted and only hex digits are kept, so 0A-1B and 0a 1b both give 0A
    ''' 1B; an odd count gets a leading 0, so ABC gives 0A BC.
    ''' </summary>
    Private Sub ExecutePaste()
        If Clipboard.ContainsText() Then
            Dim clipText As String = Clipboard.GetText().Trim()
            Dim cleanText As String = New String(clipText.Where(Function(c) "0123456789ABCDEFabcdef".Contains(c)).ToArray())

            If cleanText.Length Mod 2 <> 0 Then cleanText = "0" & cleanText

            Dim byteList As New List(Of Byte)()
            For i As Integer = 0 To cleanText.Length - 1 Step 2
                Dim parsedByte As Byte
                If Byte.TryParse(cleanText.Substring(i, 2), Globalization.NumberStyles.HexNumber, Nothing, parsedByte) Then
                    byteList.Add(parsedByte)
                End If
            Next

            If byteList.Count > 0 Then
                Dim selStart As Integer = RichTextBoxHex.SelectionStart
                Dim parsedOffset As Integer = GetMemoryOffsetFromCharIndex(selStart)

                ' With the caret in the address or ASCII area, the paste starts at that row's
                ' first byte.
                If parsedOffset < 0 Then
                    Dim rowIdx As Integer = RichTextBoxHex.GetLineFromCharIndex(selStart)
                    parsedOffset = rowIdx * 16
                End If

                Dim selLen As Integer = RichTextBoxHex.SelectionLength
                Dim writeLen As Integer = byteList.Count

                If selLen > 0 Then
                    ' The last selected character marks the end; if it falls outside the hex
                    ' area, an estimate of one byte per three selected characters is used, e.g. 9
                    ' characters add 3.
                    Dim endRangeOffset As Integer = GetMemoryOffsetFromCharIndex(selStart + selLen - 1)
                    If endRangeOffset < parsedOffset Then
                        endRangeOffset = parsedOffset + selLen \ 3
                    End If

                    Dim selectedByteRange As Integer = If(endRangeOffset >= parsedOffset, (endRangeOffset - parsedOffset + 1), byteList.Count)

                    ' A paste longer than the selected range asks first and, when confirmed, is
                    ' cut to the range; with no selection all parsed bytes are written from the
                    ' start offset.
                    If byteList.Count > selectedByteRange Then
                        Dim res As DialogResult = MessageBox.Show("Are you sure you want to replace the current selection?", "Warning",
                                                                  MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                        If res = DialogResult.No Then Exit Sub
                        writeLen = selectedByteRange
                    End If
                End If

                ' Bytes past the end of RAM are skipped; each write goes through WriteMemoryByte,
                ' so it is recorded for restore and painted green.
                For i As Integer = 0 To writeLen - 1
                    Dim targetOffset As Integer = parsedOffset + i
                    If targetOffset < GetRamSize() Then
                        WriteMemoryByte(targetOffset, byteList(i))
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub OnContextMenuCopyClick(sender As Object, e As EventArgs)
        ExecuteCopy()
    End Sub

    Private Sub OnContextMenuPasteClick(sender As Object, e As EventArgs)
        ExecutePaste()
    End Sub

    ' Menu handler to open the Cheat Editor Dialog, persisting elements globally
    Private Sub OnMenuManageCheatsClick(sender As Object, e As EventArgs)
        TimerRefresh.Stop()
        Dim cheatEntryForm As New CheatEntryForm(cheatList)
        ' Only OK replaces cheatList with the editor's result; any other result keeps the list the
        ' form already had.
        If cheatEntryForm.ShowDialog() = DialogResult.OK Then
            cheatList = cheatEntryForm.GetUpdatedCheats()
        End If
        TimerRefresh.Start()
    End Sub

    ''' <summary>
    ''' With no selection the length defaults to 1 character, so the byte at the caret. The last
    ''' selected character gives the end offset, and an end outside the hex area falls back to a
    ''' single byte.
    ''' </summary>
    Private Sub OnContextMenuAddCheatClick(sender As Object, e As EventArgs)
        Dim selStart As Integer = RichTextBoxHex.SelectionStart
        Dim selLen As Integer = RichTextBoxHex.SelectionLength
        If selLen <= 0 Then selLen = 1

        Dim startOffset As Integer = GetMemoryOffsetFromCharIndex(selStart)
        Dim endOffset As Integer = GetMemoryOffsetFromCharIndex(selStart + selLen - 1)

        If startOffset < 0 Then
            MessageBox.Show("Please select a valid hex byte to create a cheat!", "Selection Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If endOffset < startOffset Then endOffset = startOffset
        Dim byteLen As Integer = endOffset - startOffset + 1

        ' Read current raw RAM values
        Dim rawData As Byte() = ReadMemory(startOffset, byteLen)
        ' A short read means the span ran past what the process returned, so no cheat is made.
        If rawData Is Nothing OrElse rawData.Length < byteLen Then
            MessageBox.Show("Unable to read the selected RAM bytes!", "Read Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Reversed stream for Psxfin raw memory buffer write
        Dim reversedHex As Byte() = DirectCast(rawData.Clone(), Byte())
        ' The tick writes Value from its end, so reversing here makes the cheat rewrite the bytes
        ' in their current memory order: reading 12 34 at 0x100 stores 34 12, and the tick writes
        ' 12 then 34.
        Array.Reverse(reversedHex)

        ' Offset 0x6366C shows as 8006366C; the code string gets ???? in place of a value.
        Dim visualAddress As UInteger = CUInt(startOffset) + 2147483648UI
        Dim addrStr As String = visualAddress.ToString("X8")

        ' Build output cheat string format correctly matching the pages
        Dim cheatStr As String = $"{addrStr} ????"

        Dim newCheat As New CheatCode()
        newCheat.Name = "New Selected Cheat"
        newCheat.CodeString = cheatStr
        newCheat.Address = startOffset
        newCheat.Value = reversedHex
        newCheat.IsEnabled = True

        cheatList.Add(newCheat)

        ' Pause refresh ticking while modal is open
        TimerRefresh.Stop()

        ' Open the active Editor preloaded with the added item tracking items globally
        Dim dlg As New CheatEntryForm(cheatList)
        If dlg.ShowDialog() = DialogResult.OK Then
            cheatList = dlg.GetUpdatedCheats()
        End If

        ' Resume on close
        TimerRefresh.Start()
    End Sub

    ''' <summary>
    ''' Paints bytes yellow and records them in highlightedOffsets, so later repaints by edits, the
    ''' tick and unfreeze keep them yellow. The end offset comes from the last selected character.
    ''' </summary>
    Private Sub OnContextMenuHighlightYellowClick(sender As Object, e As EventArgs)
        Dim selStart As Integer = RichTextBoxHex.SelectionStart
        Dim selLen As Integer = RichTextBoxHex.SelectionLength

        ' If no bytes are actively highlighted, grab the immediate single cursor node character slot instead
        If selLen <= 0 Then selLen = 1

        Dim startOffset As Integer = GetMemoryOffsetFromCharIndex(selStart)
        Dim endOffset As Integer = GetMemoryOffsetFromCharIndex(selStart + selLen - 1)

        If startOffset < 0 Then Exit Sub
        If endOffset < startOffset Then endOffset = startOffset
        Dim byteLen As Integer = endOffset - startOffset + 1

        ' Suspend interface rendering refreshes to prevent visual locking or interface stuttering
        Dim currentScroll As New POINTAPI()
        SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

        Dim anchorRowIdx As Integer = startOffset \ 16
        Dim anchorCharStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(anchorRowIdx)
        If anchorCharStart >= 0 Then
            ' Each byte computes its own row, so a range crossing a row boundary paints the right
            ' cells; frozen bytes stay red but are still recorded, so they show yellow once
            ' unfrozen.
            For i As Integer = 0 To byteLen - 1
                Dim currOffset As Integer = startOffset + i

                ' Store explicitly inside our member-level highlight memory profile tracking lines here
                highlightedOffsets.Add(currOffset)

                ' Programmatically select and color only this offset's Hex characters
                Dim colIdx As Integer = currOffset Mod 16
                Dim rIndex As Integer = currOffset \ 16
                ' Clamping to the last line keeps the index valid when the grid has fewer rows
                ' than RAM.
                Dim hexStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(Math.Min(rIndex, RichTextBoxHex.Lines.Length - 1))
                If hexStart < 0 Then Continue For

                Dim charStartIndex As Integer = hexStart + 10 + (colIdx \ 2) * 5 + (colIdx Mod 2) * 2
                If charStartIndex + 2 > RichTextBoxHex.Text.Length Then Continue For

                RichTextBoxHex.Select(charStartIndex, 2)

                ' Preserve existing Red freeze state over setting absolute background colors
                If searcher IsNot Nothing AndAlso searcher.IsFrozen(currOffset) Then
                    RichTextBoxHex.SelectionBackColor = Color.Red
                    RichTextBoxHex.SelectionColor = Color.White
                Else
                    RichTextBoxHex.SelectionBackColor = Color.Yellow
                    RichTextBoxHex.SelectionColor = Color.Black
                End If
            Next
        End If

        ' Clear user drag highlight selections so typing focus doesn't accidentally paint past bytes unintentionally
        RichTextBoxHex.SelectionLength = 0

        ' Un-freeze component rendering engines
        SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
        RichTextBoxHex.Invalidate()
    End Sub

    ''' <summary>
    ''' Repaints every recorded offset in the default blue on white, keeping red for frozen bytes,
    ''' then empties the set; cells that were green from an edit also come back blue.
    ''' </summary>
    Private Sub OnContextMenuClearYellowHighlightsClick(sender As Object, e As EventArgs)
        ' Modular clear logic: safely removes color styles while leaving custom text or freeze configurations untouched
        If highlightedOffsets.Count = 0 Then Exit Sub

        ' Suspend interface layout redraws during mass text property injection
        Dim currentScroll As New POINTAPI()
        SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

        For Each offset As Integer In highlightedOffsets
            Dim rowIdx As Integer = offset \ 16
            Dim colIdx As Integer = offset Mod 16

            Dim rowStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(rowIdx)
            If rowStart < 0 Then Continue For

            Dim targetHexCharStart As Integer = rowStart + 10 + (colIdx \ 2) * 5 + (colIdx Mod 2) * 2

            If targetHexCharStart + 2 <= RichTextBoxHex.Text.Length Then
                RichTextBoxHex.Select(targetHexCharStart, 2)
                If searcher IsNot Nothing AndAlso searcher.IsFrozen(offset) Then
                    RichTextBoxHex.SelectionBackColor = Color.Red
                    RichTextBoxHex.SelectionColor = Color.White
                Else
                    RichTextBoxHex.SelectionBackColor = Color.White
                    RichTextBoxHex.SelectionColor = Color.Blue
                End If
            End If
        Next

        ' Clear tracking variable completely once lines are unpainted
        highlightedOffsets.Clear()
        RichTextBoxHex.SelectionLength = 0

        ' Restore interface controls
        SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
        RichTextBoxHex.Invalidate()
    End Sub

    ''' <summary>
    ''' The grid must keep its exact layout, so keys that insert or delete characters are swallowed;
    ''' typing is handled in KeyPress, and copy and paste go to the RAM-backed routines instead of
    ''' the text box's own clipboard handling.
    ''' </summary>
    Private Sub RichTextBoxHex_KeyDown(sender As Object, e As KeyEventArgs) Handles RichTextBoxHex.KeyDown
        ' Handle Escape to deselect
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            e.Handled = True

            Dim currentScroll As New POINTAPI()
            SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)
            SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

            ' Escape only collapses the selection, inside a redraw freeze so the view stays where
            ' it is.
            RichTextBoxHex.SelectionLength = 0

            SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
            SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            RichTextBoxHex.Invalidate()
            Exit Sub
        End If

        ' Block Enter, Backspace, Delete, Insert and Cut (Ctrl+X) from modifying layout spacing
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Back OrElse e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.Insert OrElse e.Control AndAlso e.KeyCode = Keys.X Then
            e.SuppressKeyPress = True
            e.Handled = True
            Exit Sub
        End If

        ' Handle Copy (Ctrl+C)
        If e.Control AndAlso e.KeyCode = Keys.C Then
            e.SuppressKeyPress = True
            e.Handled = True
            ExecuteCopy()
            Exit Sub
        End If

        ' Handle Paste (Ctrl+V)
        If e.Control AndAlso e.KeyCode = Keys.V Then
            e.SuppressKeyPress = True
            e.Handled = True
            ExecutePaste()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Inverse of the layout formula: the row is the text line, the column comes from the position
    ''' inside the hex area. Example: relative position 23 gives visual column 13, block 2, position
    ''' 3, byte 1, column 5. A pair's trailing space counts as its second byte, and position 50
    ''' clamps to column 15. The address and ASCII areas, or any exception from the control, give
    ''' -1, which callers read as not on a byte.
    ''' </summary>
    Private Function GetMemoryOffsetFromCharIndex(charIndex As Integer) As Integer
        Try
            Dim targetRowIndex As Integer = RichTextBoxHex.GetLineFromCharIndex(charIndex)
            If targetRowIndex < 0 OrElse targetRowIndex >= RichTextBoxHex.Lines.Length Then Return -1

            Dim rowStartChar As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(targetRowIndex)
            Dim charRelative As Integer = charIndex - rowStartChar

            ' Check if character falls within expected hex area (after the 10-character address header)
            If charRelative >= 10 AndAlso charRelative <= 50 Then
                Dim visualCol As Integer = Math.Max(0, charRelative - 10)
                If visualCol >= 40 Then visualCol = 39

                Dim blockIndex As Integer = visualCol \ 5
                Dim withinBlock As Integer = visualCol Mod 5
                If withinBlock = 4 Then withinBlock = 3

                Dim byteInBlock As Integer = withinBlock \ 2
                Dim colIndex As Integer = blockIndex * 2 + byteInBlock

                If colIndex >= 0 AndAlso colIndex <= 15 Then
                    Return targetRowIndex * 16 + colIndex
                End If
            End If
        Catch
            ' Fall back on error
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' The first test swallows control characters, including Enter and Backspace; printable
    ''' characters that are not hex digits reach the final e.Handled and are swallowed too, so only
    ''' 0-9 and A-F in either case edit memory.
    ''' </summary>
    Private Sub RichTextBoxHex_KeyPress(sender As Object, e As KeyPressEventArgs) Handles RichTextBoxHex.KeyPress
        If Not (Not Char.IsControl(e.KeyChar) AndAlso Asc(e.KeyChar) <> 13 AndAlso Asc(e.KeyChar) <> 10) OrElse Asc(e.KeyChar) = 8 Then
            e.Handled = True
            Exit Sub
        End If

        Dim typedChar As Char = Char.ToUpper(e.KeyChar)

        If "0123456789ABCDEF".Contains(typedChar) Then
            Dim selStart As Integer = RichTextBoxHex.SelectionStart
            Dim targetRowIndex As Integer = RichTextBoxHex.GetLineFromCharIndex(selStart)
            Dim rowStartChar As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(targetRowIndex)
            Dim charRelative As Integer = selStart - rowStartChar

            ' The caret must be on a digit inside the hex area, not on a separator space.
            If charRelative >= 10 AndAlso charRelative < 50 Then
                Dim visualCol As Integer = charRelative - 10
                Dim blockIndex As Integer = visualCol \ 5
                Dim withinBlock As Integer = visualCol Mod 5

                If withinBlock < 4 Then
                    Dim byteInBlock As Integer = withinBlock \ 2
                    Dim colIndex As Integer = blockIndex * 2 + byteInBlock
                    ' Nibble 0 is the high digit and 1 the low: with byte 3C, typing 7 on the high
                    ' digit gives 7C, on the low digit 37.
                    Dim nibbleIndex As Integer = withinBlock Mod 2
                    Dim absoluteOffset As Integer = targetRowIndex * 16 + colIndex

                    ' The current byte is read from the process, not the grid, so the untouched
                    ' digit keeps the live value.
                    Dim singleByte As Byte() = ReadMemory(absoluteOffset, 1)
                    If singleByte IsNot Nothing Then
                        Dim currentByte As Byte = singleByte(0)
                        Dim newByte As Byte = currentByte
                        Dim typedNibble As Integer = Convert.ToInt32(typedChar.ToString(), 16)

                        If nibbleIndex = 0 Then
                            Dim currentLow As Integer = currentByte And &HF
                            newByte = CByte((typedNibble << 4) Or currentLow)
                        Else
                            Dim currentHigh As Integer = (currentByte >> 4) And &HF
                            newByte = CByte((currentHigh << 4) Or typedNibble)
                        End If

                        ' WriteMemoryByte rewrites both digits of the cell and updates the
                        ' snapshot; the single digit is then repainted with the typed character in
                        ' the same colour rule.
                        WriteMemoryByte(absoluteOffset, newByte)

                        ' Target precise addresses of characters on screen directly!
                        Dim targetHexCharIdx As Integer = rowStartChar + 10 + (blockIndex * 5) + (byteInBlock * 2) + nibbleIndex
                        RichTextBoxHex.Select(targetHexCharIdx, 1)
                        RichTextBoxHex.SelectedText = typedChar.ToString()
                        RichTextBoxHex.Select(targetHexCharIdx, 1)

                        ' Override screen injection color allocations to prevent flickering for green parameters
                        If searcher IsNot Nothing AndAlso searcher.IsFrozen(absoluteOffset) Then
                            RichTextBoxHex.SelectionBackColor = Color.Red
                            RichTextBoxHex.SelectionColor = Color.White
                        ElseIf highlightedOffsets.Contains(absoluteOffset) Then
                            RichTextBoxHex.SelectionBackColor = Color.Yellow
                            RichTextBoxHex.SelectionColor = Color.Black
                        Else
                            RichTextBoxHex.SelectionBackColor = Color.White
                            RichTextBoxHex.SelectionColor = Color.Green
                        End If

                        ' Shift cursor down 1 character automatically jumping spaces
                        Dim directNextStart As Integer = selStart + 1
                        ' The caret advances one digit and, after a pair's fourth digit, also
                        ' skips the separator; typing the low digit of column 1 moves it to column
                        ' 2's high digit.
                        If withinBlock = 3 Then directNextStart += 1

                        RichTextBoxHex.SelectionStart = Math.Min(directNextStart, RichTextBoxHex.Text.Length)
                    End If
                End If
            End If
        End If

        e.Handled = True
    End Sub

    ' Helper string logic resolution pipeline handling both "FFFF" and "FF FF" search parameter strings safely
    Private Function ParseHexOrTextQuery(cleanInput As String) As List(Of Byte)
        Dim patternList As New List(Of Byte)()
        Dim isHex As Boolean = Regex.IsMatch(cleanInput, "^[0-9A-Fa-f\s]+$")

        If isHex AndAlso Not cleanInput.Contains(" ") AndAlso cleanInput.Length Mod 2 = 0 Then
            ' Direct sequence (e.g., "FFFF" or "AABB")
            For i As Integer = 0 To cleanInput.Length - 1 Step 2
                Dim hexByte As Byte
                If Byte.TryParse(cleanInput.Substring(i, 2), Globalization.NumberStyles.HexNumber, Nothing, hexByte) Then
                    patternList.Add(hexByte)
                End If
            Next
        ElseIf isHex AndAlso cleanInput.Contains(" ") Then
            Dim parts As String() = cleanInput.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            For Each part In parts
                Dim hexByte As Byte
                If Byte.TryParse(part, Globalization.NumberStyles.HexNumber, Nothing, hexByte) Then
                    patternList.Add(hexByte)
                End If
            Next
        Else
            ' Straight text matching string keys search
            patternList.AddRange(Encoding.ASCII.GetBytes(cleanInput))
        End If

        Return patternList
    End Function

    ''' <summary>
    ''' Cancel exits. The trimmed query is kept for F1 and as the default for Replace, and the
    ''' position resets to 0 so FindNextInRAM begins one byte past it.
    ''' </summary>
    Private Sub OnContextMenuFindClick(sender As Object, e As EventArgs)
        Dim input As String = InputBox("Enter Find pattern (Hex bytes like FFFF or text):", "Find in RAM", lastSearchQuery)
        If String.IsNullOrEmpty(input) Then Exit Sub

        lastSearchQuery = input.Trim()
        lastSearchIndex = 0 ' Reset index for a fresh scan

        ' Immediately execute the first scan
        FindNextInRAM()
    End Sub

    ' Continuous memory navigation runner
    Private Sub FindNextInRAM()
        If String.IsNullOrWhiteSpace(lastSearchQuery) Then Exit Sub

        Dim rawData As Byte() = ReadMemory(0, GetRamSize())
        If rawData Is Nothing OrElse rawData.Length = 0 Then Exit Sub

        Dim parsedPattern As List(Of Byte) = ParseHexOrTextQuery(lastSearchQuery)
        If parsedPattern.Count = 0 Then Exit Sub

        Dim foundIndex As Integer = -1
        ' Math.Min keeps the start no later than the last position where the whole pattern fits; a
        ' 4-byte pattern can start no later than 2097148.
        Dim startScanIndex As Integer = Math.Min(lastSearchIndex + 1, rawData.Length - parsedPattern.Count)

        ' Search loop downwards starting from current cursor target limit
        For pass As Integer = 0 To 1
            For i As Integer = startScanIndex To rawData.Length - parsedPattern.Count
                Dim matched As Boolean = True
                For j As Integer = 0 To parsedPattern.Count - 1
                    If rawData(i + j) <> parsedPattern(j) Then
                        matched = False
                        Exit For
                    End If
                Next

                If matched Then
                    foundIndex = i
                    Exit For
                End If
            Next

            If foundIndex >= 0 Then Exit For
            startScanIndex = 0 ' Wrap scan back to the start memory
        Next

        If foundIndex >= 0 Then
            ' Remembering the hit makes the next F1 start one byte after it; only the pattern's
            ' first byte is selected in the grid.
            lastSearchIndex = foundIndex

            ' Select all hex characters matching this offset value and carry caret to view
            Dim rowIdx As Integer = foundIndex \ 16
            Dim rowStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(rowIdx)
            If rowStart >= 0 Then
                Dim colIdx As Integer = foundIndex Mod 16
                Dim charStart As Integer = rowStart + 10 + (colIdx \ 2) * 5 + (colIdx Mod 2) * 2
                RichTextBoxHex.Select(charStart, 2)
                RichTextBoxHex.ScrollToCaret()
            End If
        Else
            MessageBox.Show("Pattern not found.", "Not Found", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Both patterns go through the same parser and must have the same nonzero byte count,
    ''' otherwise nothing happens and no message is shown. Only the first match from offset 0 is
    ''' replaced, regardless of the Find position, and each byte is written through WriteMemoryByte
    ''' so it can be restored.
    ''' </summary>
    Private Sub OnContextMenuReplaceClick(sender As Object, e As EventArgs)
        Dim findInput As String = InputBox("Enter Find pattern:", "Replace - Find What", lastSearchQuery)
        If String.IsNullOrEmpty(findInput) Then Exit Sub

        Dim replaceInput As String = InputBox("Enter Replace pattern:", "Replace With")
        ' InputBox gives an empty string on Cancel, which parses to no bytes, so the count check
        ' below ends the replace.
        If replaceInput Is Nothing Then Exit Sub

        Dim findPattern As List(Of Byte) = ParseHexOrTextQuery(findInput.Trim())
        Dim replacePattern As List(Of Byte) = ParseHexOrTextQuery(replaceInput.Trim())

        If findPattern.Count = 0 OrElse replacePattern.Count = 0 OrElse findPattern.Count <> replacePattern.Count Then
            Exit Sub
        End If

        Dim rawData As Byte() = ReadMemory(0, GetRamSize())
        If rawData Is Nothing OrElse rawData.Length = 0 Then Exit Sub

        Dim foundIndex As Integer = -1
        For i As Integer = 0 To rawData.Length - findPattern.Count
            Dim matched As Boolean = True
            For j As Integer = 0 To findPattern.Count - 1
                If rawData(i + j) <> findPattern(j) Then
                    matched = False
                    Exit For
                End If
            Next

            If matched Then
                foundIndex = i
                Exit For
            End If
        Next

        If foundIndex >= 0 Then
            For i As Integer = 0 To replacePattern.Count - 1
                WriteMemoryByte(foundIndex + i, replacePattern(i))
            Next
            MessageBox.Show("Successfully replaced!", "Replace Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Pattern not found.", "Not Found", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Matches do not overlap: after a hit the scan jumps past the whole pattern, so finding 11 11
    ''' in 11 11 11 replaces once at 0 and resumes at 2. The local copy is patched along with memory
    ''' so it matches what was written.
    ''' </summary>
    Private Sub OnContextMenuReplaceAllClick(sender As Object, e As EventArgs)
        Dim findInput As String = InputBox("Enter Find pattern:", "Replace All - Find What", lastSearchQuery)
        If String.IsNullOrEmpty(findInput) Then Exit Sub

        Dim replaceInput As String = InputBox("Enter Replace pattern:", "Replace All With")
        If replaceInput Is Nothing Then Exit Sub

        Dim findPattern As List(Of Byte) = ParseHexOrTextQuery(findInput.Trim())
        Dim replacePattern As List(Of Byte) = ParseHexOrTextQuery(replaceInput.Trim())

        If findPattern.Count = 0 OrElse replacePattern.Count = 0 OrElse findPattern.Count <> replacePattern.Count Then
            Exit Sub
        End If

        Dim rawData As Byte() = ReadMemory(0, GetRamSize())
        If rawData Is Nothing OrElse rawData.Length = 0 Then Exit Sub

        Dim replacementCount As Integer = 0
        Dim scanIndex As Integer = 0

        While scanIndex <= rawData.Length - findPattern.Count
            Dim matched As Boolean = True
            For j As Integer = 0 To findPattern.Count - 1
                If rawData(scanIndex + j) <> findPattern(j) Then
                    matched = False
                    Exit For
                End If
            Next

            If matched Then
                For i As Integer = 0 To replacePattern.Count - 1
                    WriteMemoryByte(scanIndex + i, replacePattern(i))
                    rawData(scanIndex + i) = replacePattern(i)
                Next
                replacementCount += 1
                scanIndex += findPattern.Count
            Else
                scanIndex += 1
            End If
        End While

        MessageBox.Show($"Replaced {replacementCount} occurrence(s) in RAM.", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Each recorded byte is written straight through psxMem, not WriteMemoryByte, so the restore
    ''' itself is not recorded; the snapshot is updated so the tick does not repaint these cells.
    ''' Restored cells turn blue on white even if frozen or highlighted. Cheat writes from the tick
    ''' are never recorded, so they are not covered.
    ''' </summary>
    Private Sub OnContextMenuUndoAllClick(sender As Object, e As EventArgs)
        If modifiedOffsets Is Nothing OrElse modifiedOffsets.Count = 0 Then
            MessageBox.Show("No modifications have been made yet!", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim resp As DialogResult = MessageBox.Show($"Restore only the {modifiedOffsets.Count} modified byte(s) to their original state?",
                                                   "Confirm Targeted Restore",
                                                   MessageBoxButtons.YesNo,
                                                   MessageBoxIcon.Warning)

        If resp = DialogResult.Yes Then
            TimerRefresh.Stop()
            Try
                For Each kvp As KeyValuePair(Of Integer, Byte) In modifiedOffsets
                    Dim offset As Integer = kvp.Key
                    Dim originalVal As Byte = kvp.Value

                    psxMem.WriteRAMByte(offset, originalVal)

                    ' Keep the previous snapshot locked down so our custom timer thread updates synchronously
                    If previousRamSnapshot IsNot Nothing AndAlso offset < previousRamSnapshot.Length Then
                        previousRamSnapshot(offset) = originalVal
                    End If

                    ' Target row isolation for instantaneous visual updates without scrolling artifacts
                    Dim rowIdx As Integer = offset \ 16
                    Dim colIdx As Integer = offset Mod 16
                    Dim targetRow As Integer = Math.Min(rowIdx, RichTextBoxHex.Lines.Length - 1)
                    If targetRow < 0 Then Continue For

                    Dim rowStr As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(targetRow)
                    If rowStr < 0 Then Continue For

                    Dim hexCharIdx As Integer = rowStr + 10 + (colIdx \ 2) * 5 + (colIdx Mod 2) * 2
                    If hexCharIdx + 2 <= RichTextBoxHex.Text.Length Then
                        RichTextBoxHex.Select(hexCharIdx, 2)
                        RichTextBoxHex.SelectedText = originalVal.ToString("X2")
                        RichTextBoxHex.Select(hexCharIdx, 2)
                        RichTextBoxHex.SelectionBackColor = Color.White
                        RichTextBoxHex.SelectionColor = Color.Blue
                    End If
                Next

                modifiedOffsets.Clear()
                RichTextBoxHex.Invalidate()

                MessageBox.Show("Successfully restored only your modified bytes!", "Restore Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Error restoring modified memory: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                TimerRefresh.Start()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The value typed for a scan: a 0x or $ prefix means hex, otherwise decimal, and a failed
    ''' parse gives 0. Values outside 0 to 4294967295, which CUInt cannot take, get a warning and
    ''' Nothing.
    ''' </summary>
    Private Function ParseScanValue(input As String) As UInteger?
        Dim searchNum As Long = 0
        If input.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse input.StartsWith("$") Then
            Long.TryParse(input.Replace("0x", "").Replace("0X", "").Replace("$", ""), Globalization.NumberStyles.HexNumber, Nothing, searchNum)
        Else
            Long.TryParse(input, Globalization.NumberStyles.Integer, Nothing, searchNum)
        End If

        If searchNum < 0 OrElse searchNum > UInteger.MaxValue Then
            MessageBox.Show("Please enter a value from 0 to 4294967295.", "Invalid Value", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        Return CUInt(searchNum)
    End Function

    ''' <summary>
    ''' Parsing goes through ParseScanValue, as the First Scan button's does. The box gets the
    ''' decimal value so Next Scan reuses it.
    ''' </summary>
    Private Sub OnContextMenuSearchValueClick(sender As Object, e As EventArgs)
        Dim input As String = InputBox("Enter value to scan in live RAM:", "Search RAM Value", "0")
        If String.IsNullOrEmpty(input) Then Exit Sub

        Dim searchValue As UInteger? = ParseScanValue(input)
        If searchValue Is Nothing Then Exit Sub
        Dim searchUInt As UInteger = searchValue.Value

        TextBoxSearchValue.Text = searchUInt.ToString()

        Dim resultsCount As Integer = searcher.FirstScan(searchUInt, GetSelectedDataSize())

        UpdateSearchResultsList()
        LabelSearchCount.Text = $"RAM Scan Found: {resultsCount} addresses"
    End Sub

    ''' <summary>
    ''' Reads the selected bytes now and stores them in searcher keyed by the start offset; the
    ''' tick's ApplyFreezes keeps them in memory. Freezing again at the same start replaces the
    ''' earlier entry.
    ''' </summary>
    Private Sub OnContextMenuFreezeClick(sender As Object, e As EventArgs)
        Dim selStart As Integer = RichTextBoxHex.SelectionStart
        Dim selLen As Integer = RichTextBoxHex.SelectionLength

        ' If no range is highlighted, grab single characters chosen by position
        If selLen <= 0 Then selLen = 1

        Dim startOffset As Integer = GetMemoryOffsetFromCharIndex(selStart)
        Dim endOffset As Integer = GetMemoryOffsetFromCharIndex(selStart + selLen - 1)

        If startOffset < 0 Then
            MessageBox.Show("Please select or click a valid hex byte in the grid to freeze!", "Selection Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If endOffset < startOffset Then endOffset = startOffset
        Dim byteLen As Integer = endOffset - startOffset + 1

        Dim rawData As Byte() = ReadMemory(startOffset, byteLen)
        If rawData Is Nothing OrElse rawData.Length < byteLen Then Exit Sub

        searcher.FrozenAddresses(startOffset) = rawData

        ' Suspend layout rendering hooks during bulk painting
        Dim currentScroll As New POINTAPI()
        SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

        Dim anchorRowIdx As Integer = startOffset \ 16
        Dim anchorCharStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(anchorRowIdx)
        If anchorCharStart >= 0 Then
            For i As Integer = 0 To byteLen - 1
                ' Compute dynamic visual bounds handle wrapping rows
                Dim fullByteOffset As Integer = (startOffset Mod 16) + i
                Dim dynamicRow As Integer = anchorRowIdx + (fullByteOffset \ 16)
                Dim wrappedColIdx As Integer = fullByteOffset Mod 16

                Dim dynamicHexStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(Math.Min(dynamicRow, RichTextBoxHex.Lines.Length - 1))
                If dynamicHexStart < 0 Then Continue For

                Dim charStartIndex As Integer = dynamicHexStart + 10 + (wrappedColIdx \ 2) * 5 + (wrappedColIdx Mod 2) * 2
                If charStartIndex + 2 <= RichTextBoxHex.Text.Length Then
                    RichTextBoxHex.Select(charStartIndex, 2)
                    RichTextBoxHex.SelectionBackColor = Color.Red
                    RichTextBoxHex.SelectionColor = Color.White
                End If
            Next
        End If

        ' Deselect to prevent highlight drag painting side-effects
        RichTextBoxHex.SelectionLength = 0

        SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
        RichTextBoxHex.Invalidate()

        MessageBox.Show($"Successfully froze custom selection of {byteLen} byte(s) starting at offset: 0x{startOffset:X4}", "Value Frozen", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Removes only the entry keyed by the caret's offset, so the caret must be on the first byte
    ''' of the frozen range; the range's cells are then repainted red if still frozen, else yellow or
    ''' default blue according to highlightedOffsets.
    ''' </summary>
    Private Sub OnContextMenuUnfreezeClick(sender As Object, e As EventArgs)
        Dim selStart As Integer = RichTextBoxHex.SelectionStart
        Dim startOffset As Integer = GetMemoryOffsetFromCharIndex(selStart)
        If startOffset < 0 Then Exit Sub

        If searcher.IsFrozen(startOffset) Then
            Dim frozenLen As Integer = searcher.FrozenAddresses(startOffset).Length
            searcher.FrozenAddresses.Remove(startOffset)

            ' Suspend rendering during bulk restoration
            Dim currentScroll As New POINTAPI()
            SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)
            SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

            Dim rowIdx As Integer = startOffset \ 16
            Dim rowStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(rowIdx)
            If rowStart >= 0 Then
                ' Reset color to red (if still frozen), yellow (if still highlighted) or white/blue default
                For j As Integer = 0 To frozenLen - 1
                    Dim targetOffset As Integer = startOffset + j
                    Dim targetCol As Integer = targetOffset Mod 16
                    Dim targetHexCharStart As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(targetOffset \ 16) + 10 + (targetCol \ 2) * 5 + (targetCol Mod 2) * 2

                    If targetHexCharStart + 2 <= RichTextBoxHex.Text.Length Then
                        RichTextBoxHex.Select(targetHexCharStart, 2)
                        If searcher.IsFrozen(targetOffset) Then
                            RichTextBoxHex.SelectionBackColor = Color.Red
                            RichTextBoxHex.SelectionColor = Color.White
                        ElseIf highlightedOffsets.Contains(targetOffset) Then
                            RichTextBoxHex.SelectionBackColor = Color.Yellow
                            RichTextBoxHex.SelectionColor = Color.Black
                        Else
                            RichTextBoxHex.SelectionBackColor = Color.White
                            RichTextBoxHex.SelectionColor = Color.Blue
                        End If
                    End If
                Next
            End If

            ' Reset UI user text block drag tracking errors
            RichTextBoxHex.SelectionLength = 0

            SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
            SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            RichTextBoxHex.Invalidate()

            MessageBox.Show($"Unfrozen address offset: 0x{startOffset:X4}", "Value Unfrozen", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub OnContextMenuShowInfoClick(sender As Object, e As EventArgs)
        MessageBox.Show("RichTextBox mode active. Use Find (F1) or Go To (Ctrl+G) to navigate addresses.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' An empty box takes an unknown-value snapshot of all RAM instead, the same as the Unknown
    ''' Value button, and a count of -1 leaves the list and label unchanged. Otherwise parsing
    ''' matches OnContextMenuSearchValueClick and the selected data size sets the width compared.
    ''' </summary>
    Private Sub ButtonFirstScan_Click(sender As Object, e As EventArgs) Handles ButtonFirstScan.Click
        Dim input As String = TextBoxSearchValue.Text.Trim()
        Dim size As Integer = GetSelectedDataSize()

        ' SNAPSHOT MODE: If the search box is empty, take an 'Unknown' snapshot of the entire RAM
        If String.IsNullOrWhiteSpace(input) Then
            Dim count As Integer = searcher.FirstScanUnknown()
            If count <> -1 Then
                UpdateSearchResultsList()
                LabelSearchCount.Text = $"Snapshot Created: {count} addresses"
            End If
            Exit Sub
        End If

        ' NORMAL MODE: Handle hexadecimal and decimal parsing seamlessly
        Dim searchValue As UInteger? = ParseScanValue(input)
        If searchValue Is Nothing Then Exit Sub
        Dim searchUInt As UInteger = searchValue.Value

        ' Force text box to display the decimal representation
        TextBoxSearchValue.Text = searchUInt.ToString()
        Dim resultsCount As Integer = searcher.FirstScan(searchUInt, size)

        UpdateSearchResultsList()
        LabelSearchCount.Text = $"RAM Scan Found: {resultsCount} addresses"
    End Sub

    ''' <summary>
    ''' Starts an unknown-value search without needing a value; a count of -1 leaves the list and
    ''' label as they were.
    ''' </summary>
    Private Sub ButtonUnknownValue_Click(sender As Object, e As EventArgs) Handles ButtonUnknownValue.Click
        ' Take a baseline snapshot of the whole memory
        Dim count As Integer = searcher.FirstScanUnknown()
        If count <> -1 Then
            UpdateSearchResultsList()
            LabelSearchCount.Text = $"Snapshot Created: {count} addresses"
        End If
    End Sub

    ''' <summary>
    ''' Filters the current results for the value in the box; an empty box does nothing rather than
    ''' filtering for 0.
    ''' </summary>
    Private Sub ButtonNextScan_Click(sender As Object, e As EventArgs) Handles ButtonNextScan.Click
        Dim input As String = TextBoxSearchValue.Text.Trim()
        If String.IsNullOrWhiteSpace(input) Then Exit Sub

        Dim size As Integer = GetSelectedDataSize()
        Dim searchValue As UInteger? = ParseScanValue(input)
        If searchValue Is Nothing Then Exit Sub
        Dim searchUInt As UInteger = searchValue.Value
        Dim count As Integer = searcher.NextScanExact(searchUInt, size)
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Filtered (Exact): {count} addresses"
    End Sub

    ''' <summary>
    ''' Needs no value; the comparison is done by searcher at the selected width.
    ''' </summary>
    Private Sub ButtonGreaterThan_Click(sender As Object, e As EventArgs) Handles ButtonGreaterThan.Click
        Dim count As Integer = searcher.NextScanGreaterThan(GetSelectedDataSize())
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Filtered (Greater): {count} addresses"
    End Sub

    Private Sub ButtonLessThan_Click(sender As Object, e As EventArgs) Handles ButtonLessThan.Click
        ' Catches values that self-decreased since last scan OR values that did not change
        Dim count As Integer = searcher.NextScanLessThanOrEqual(GetSelectedDataSize())
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Filtered (Less/Equal): {count} addresses"
    End Sub

    ''' <summary>
    ''' Shows at most the first 500 matches; each is reread from the process at the current data
    ''' size, so the list shows live values and changes meaning when the size radio changes. Values
    ''' are decoded little-endian, so bytes 34 12 at 2 bytes read 1234 (4660).
    ''' </summary>
    Private Sub UpdateSearchResultsList()
        ListBoxSearchResults.Items.Clear()
        ListBoxSearchResults.BeginUpdate()

        Dim header As String = $"{"Address",-12} {"HEX",-10} {"DEC",-10}"
        Dim separator As String = New String("-"c, 32)

        ListBoxSearchResults.Items.Add(header)
        ListBoxSearchResults.Items.Add(separator)

        If searcher IsNot Nothing AndAlso searcher.MatchingResults IsNot Nothing Then
            Dim maxDisplay As Integer = Math.Min(searcher.MatchingResults.Count, 500)
            Dim dataSize As Integer = GetSelectedDataSize()

            For i As Integer = 0 To maxDisplay - 1
                Dim offset As Integer = searcher.MatchingResults(i).Offset

                ' Convert internal 0-based offset to Psxfin 1.13 visual memory address format
                Dim visualAddress As UInteger = CUInt(2147483648UI + offset)
                Dim addrStr As String = visualAddress.ToString("X8")

                Dim hexStr As String = "??"
                Dim decStr As String = "??"

                Dim readData As Byte() = ReadMemory(offset, dataSize)
                ' Rows whose read fails or comes back short keep ??.
                If readData IsNot Nothing AndAlso readData.Length >= dataSize Then
                    Select Case dataSize
                        Case 1
                            hexStr = readData(0).ToString("X2")
                            decStr = readData(0).ToString()
                        Case 2
                            Dim val16 As UShort = BitConverter.ToUInt16(readData, 0)
                            hexStr = val16.ToString("X4")
                            decStr = val16.ToString()
                        Case 3
                            ' Built by hand because BitConverter has no 24-bit reader: bytes 34 12
                            ' 00 give 001234.
                            Dim val24 As UInteger = CUInt(readData(0)) Or
                                                    CUInt(readData(1)) << 8 Or
                                                    CUInt(readData(2)) << 16
                            hexStr = val24.ToString("X6")
                            decStr = val24.ToString()
                        Case 4
                            Dim val32 As UInteger = BitConverter.ToUInt32(readData, 0)
                            hexStr = val32.ToString("X8")
                            decStr = val32.ToString()
                        Case 8
                            Dim val64 As ULong = BitConverter.ToUInt64(readData, 0)
                            hexStr = val64.ToString("X16")
                            decStr = val64.ToString()
                    End Select
                End If

                Dim itemStr As String = $"{addrStr,-12} {hexStr,-10} {decStr,-10}"
                ListBoxSearchResults.Items.Add(itemStr)
            Next
        End If

        ListBoxSearchResults.EndUpdate()
    End Sub

    ''' <summary>
    ''' Parses the first field as hex and subtracts 80000000 to get the grid offset, then selects
    ''' that byte's digits and scrolls to them; 80000025 selects column 5 of row 2.
    ''' </summary>
    Private Sub ListBoxSearchResults_DoubleClick(sender As Object, e As EventArgs) Handles ListBoxSearchResults.DoubleClick
        If ListBoxSearchResults.SelectedIndex < 0 Then Exit Sub

        Dim itemText As String = ListBoxSearchResults.SelectedItem.ToString()
        If itemText.Contains("Address") OrElse itemText.Contains("---") Then Exit Sub

        ' Parse visual memory address back to 0-based memory offset
        Dim parts As String() = itemText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim addrStr As String = parts(0).Trim()
        Dim visualAddr As UInteger = Convert.ToUInt32(addrStr, 16)
        Dim memoryOffset As Integer = CInt(visualAddr - 2147483648UI)

        Dim targetRowIndex As Integer = memoryOffset \ 16
        Dim targetColIndex As Integer = memoryOffset Mod 16

        Dim rowStartChar As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(targetRowIndex)
        If rowStartChar < 0 Then Exit Sub

        Dim charsBeforeHexCount As Integer = (targetColIndex \ 2) * 5 + (targetColIndex Mod 2) * 2
        Dim targetHexCharStart As Integer = rowStartChar + 10 + charsBeforeHexCount

        ' Select the cell index visually to pinpoint updates and scroll the parent display to match
        RichTextBoxHex.Select(targetHexCharStart, 2)
        RichTextBoxHex.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' CheckedChanged fires for both the button being cleared and the one being set; acting only on
    ''' the checked one refreshes once per change. When searcher or its results are Nothing, the
    ''' null-conditional comparison gives Nothing, which If treats as false.
    ''' </summary>
    Private Sub OnDataSizeChanged(sender As Object, e As EventArgs)
        Dim rb As RadioButton = TryCast(sender, RadioButton)
        If rb IsNot Nothing AndAlso rb.Checked AndAlso searcher?.MatchingResults?.Count > 0 Then
            ' Only refresh cached matches if results are actively engaged
            UpdateSearchResultsList()
        End If
    End Sub

    ' Live value freezing and selected cheat loop
    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        ' Skip this tick while only the left mouse button is held down
        If Control.MouseButtons = MouseButtons.Left Then Exit Sub

        ' Enforce Psxfin freezes automatically
        If searcher IsNot Nothing Then searcher.ApplyFreezes()

        ' Memory write loop for enabled cheats
        If cheatList IsNot Nothing AndAlso cheatList.Count > 0 Then
            ' Enabled cheats are rewritten every tick after the freezes, so a cheat overrides a
            ' freeze on the same byte. They go straight through psxMem, so they are not recorded
            ' for restore and not painted here; the repaint pass below picks them up like any
            ' other change.
            For Each cheat As CheatCode In cheatList
                If cheat.IsEnabled Then
                    ' Write bytes (stored in reversed byte order)
                    Dim bytes As Byte() = cheat.Value
                    Dim len As Integer = bytes.Length
                    For j As Integer = 0 To len - 1
                        Dim offset As Integer = cheat.Address + j
                        ' Value holds the bytes reversed, so reading from its end restores their
                        ' order: Value 34 12 writes 12 at Address and 34 at Address+1.
                        Dim cheatByte As Byte = bytes(len - 1 - j) ' reversed when stored

                        If offset < GetRamSize() Then
                            psxMem.WriteRAMByte(offset, cheatByte)
                        End If
                    Next
                End If
            Next
        End If

        ' Live memory Editor update tracker mapping routine
        Dim currentData As Byte() = ReadMemory(0, GetRamSize())
        ' A failed read skips the repaint for this tick; freezes and cheats have already been
        ' applied.
        If currentData Is Nothing OrElse currentData.Length = 0 Then Exit Sub

        ' Without a snapshot of the right size the tick only seeds it and paints nothing.
        If previousRamSnapshot Is Nothing OrElse previousRamSnapshot.Length <> currentData.Length Then
            previousRamSnapshot = CType(currentData.Clone(), Byte())
            Exit Sub
        End If

        ' Snapshot current caret, selection, and UI layout scroll positions before applying mutations
        Dim currentScroll As New POINTAPI()
        SendMessage(RichTextBoxHex.Handle, EM_GETSCROLLPOS, IntPtr.Zero, currentScroll)

        Dim originalSelStart As Integer = RichTextBoxHex.SelectionStart
        Dim originalSelLen As Integer = RichTextBoxHex.SelectionLength

        ' Calculate the boundaries of actively visible rows on the interface
        ' Calculate exact clipping areas for visible rows on screen to skip offset mapping of inactive lines
        Dim firstVisibleCharIdx As Integer = RichTextBoxHex.GetCharIndexFromPosition(New Point(0, 0))
        ' The character under the client area's bottom-right corner marks the last visible row;
        ' only rows between these two are compared and repainted, so the work per tick depends on
        ' the window size, not on 2 MB.
        Dim lastVisibleCharIdx As Integer = RichTextBoxHex.GetCharIndexFromPosition(New Point(RichTextBoxHex.ClientSize.Width, RichTextBoxHex.ClientSize.Height))

        Dim firstVisibleRow As Integer = RichTextBoxHex.GetLineFromCharIndex(firstVisibleCharIdx)
        Dim lastVisibleRow As Integer = RichTextBoxHex.GetLineFromCharIndex(lastVisibleCharIdx)

        ' Provide a 1-row margin buffer to cover smooth edge rendering scrolls
        firstVisibleRow = Math.Max(0, firstVisibleRow - 1)
        ' Rows 100 to 120 on screen widen to 99 to 121, bytes 1584 to 1951.
        lastVisibleRow = Math.Min(RichTextBoxHex.Lines.Length - 1, lastVisibleRow + 1)

        ' Byte range boundaries scanning blocks specifically matching what is actually rendered right now
        Dim startByteOffset As Integer = firstVisibleRow * 16
        Dim endByteOffset As Integer = lastVisibleRow * 16 + 15
        If endByteOffset >= currentData.Length Then endByteOffset = currentData.Length - 1

        Dim hasVisualChanged As Boolean = False

        ' A cheap first pass: if no visible byte changed, the tick returns before touching redraw
        ' or the selection.
        For scanIdx As Integer = startByteOffset To endByteOffset
            If currentData(scanIdx) <> previousRamSnapshot(scanIdx) Then
                hasVisualChanged = True
                Exit For
            End If
        Next

        If Not hasVisualChanged Then Exit Sub
        ' Suspend interface layout redraws while modifying texts
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)

        For i As Integer = startByteOffset To endByteOffset
            If currentData(i) <> previousRamSnapshot(i) Then
                ' Calculate layout coordinates locally for this exact changed byte
                Dim rowIdx As Integer = i \ 16
                Dim colIdx As Integer = i Mod 16
                Dim rowStartChar As Integer = RichTextBoxHex.GetFirstCharIndexFromLine(rowIdx)
                If rowStartChar < 0 Then
                    ' Only compared bytes get their snapshot updated, so changes in rows off
                    ' screen stay pending and are painted when those rows scroll into view.
                    previousRamSnapshot(i) = currentData(i)
                    Continue For
                End If

                ' Update Hex characters natively
                Dim targetHexCharStart As Integer = rowStartChar + 10 + (colIdx \ 2) * 5 + (colIdx Mod 2) * 2
                If targetHexCharStart + 2 <= RichTextBoxHex.Text.Length Then
                    RichTextBoxHex.Select(targetHexCharStart, 2)
                    RichTextBoxHex.SelectedText = currentData(i).ToString("X2")
                    RichTextBoxHex.Select(targetHexCharStart, 2)

                    ' value was changed by running game
                    If searcher IsNot Nothing AndAlso searcher.IsFrozen(i) Then
                        RichTextBoxHex.SelectionBackColor = Color.Red
                        RichTextBoxHex.SelectionColor = Color.White
                    ElseIf highlightedOffsets.Contains(i) Then
                        RichTextBoxHex.SelectionBackColor = Color.Yellow
                        RichTextBoxHex.SelectionColor = Color.Black
                    Else
                        RichTextBoxHex.SelectionBackColor = Color.White
                        RichTextBoxHex.SelectionColor = Color.Blue
                    End If
                End If

                ' Apply color to ASCII string char on the right panel
                ' Offset calculation: Address (8) + 2 spaces (10) + 5 chars per byte pair for hex area (8 * 5 = 40) + 2 spaces = Index 52 is start of ASCII area
                Dim targetAsciiCharIdx As Integer = rowStartChar + 52 + colIdx
                ' Checked against the text length like the hex cell; the dot rule matches the grid
                ' builder.
                If targetAsciiCharIdx < RichTextBoxHex.Text.Length Then
                    Dim asciiChar As Char = If(currentData(i) >= 32 AndAlso currentData(i) <= 126, Chr(currentData(i)), "."c)
                    RichTextBoxHex.Select(targetAsciiCharIdx, 1)
                    RichTextBoxHex.SelectedText = asciiChar.ToString()
                    RichTextBoxHex.Select(targetAsciiCharIdx, 1)

                    If searcher IsNot Nothing AndAlso searcher.IsFrozen(i) Then
                        RichTextBoxHex.SelectionBackColor = Color.Red
                        RichTextBoxHex.SelectionColor = Color.White
                    ElseIf highlightedOffsets.Contains(i) Then
                        RichTextBoxHex.SelectionBackColor = Color.Yellow
                        RichTextBoxHex.SelectionColor = Color.Black
                    Else
                        RichTextBoxHex.SelectionBackColor = Color.White
                        RichTextBoxHex.SelectionColor = Color.Blue
                    End If
                End If

                ' Updated after both cells are painted, so the byte is not seen as changed again
                ' next tick.
                previousRamSnapshot(i) = currentData(i)
            End If
        Next

        ' Restore initial caret selection highlights
        RichTextBoxHex.Select(originalSelStart, originalSelLen)

        ' Re-enable interface updates and restore layout properties to stop flickering
        SendMessage(RichTextBoxHex.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
        ' The saved scroll position undoes any scrolling that the Select calls caused.
        SendMessage(RichTextBoxHex.Handle, EM_SETSCROLLPOS, IntPtr.Zero, currentScroll)
        RichTextBoxHex.Invalidate()
    End Sub

    ' ==========================================================
    ' FILE SAVING AND LOAD STATES MENU HANDLERS
    ' ==========================================================
    Private Sub OnMenuSaveStateClick(sender As Object, e As EventArgs)
        ' The file is a fresh read of RAM, not previousRamSnapshot, which the tick refreshes only
        ' for rows that were in view. The snapshot shows that an attach has filled the grid; a
        ' failed read writes nothing and reports the save as failed.
        If previousRamSnapshot Is Nothing OrElse previousRamSnapshot.Length <> GetRamSize() Then
            MessageBox.Show("No RAM snapshot available! Please attach to the emulator first.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "Save PS1 RAM State (BIN format)"
            sfd.Filter = "BIN Files (*.bin)|*.bin"
            sfd.FileName = "PSX_SaveState.bin"

            If sfd.ShowDialog() = DialogResult.OK Then
                Try
                    ' The timer is stopped while writing and restarted in Finally whether or not
                    ' the write succeeds.
                    TimerRefresh.Stop()
                    File.WriteAllBytes(sfd.FileName, ReadMemory(0, GetRamSize()))
                    MessageBox.Show($"Successfully saved 2MB RAM state to:{vbCrLf}{sfd.FileName}", "Save Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show($"Failed to save RAM state: {ex.Message}", "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    TimerRefresh.Start()
                End Try
            End If
        End Using
    End Sub

    Private Sub OnMenuLoadStateClick(sender As Object, e As EventArgs)
        ' Requires an attach, as Save does; the tick then repaints the loaded bytes against the
        ' shadow copy.
        If previousRamSnapshot Is Nothing Then
            MessageBox.Show("Please attach to the emulator first before loading a state.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using ofd As New OpenFileDialog()
            ofd.Title = "Load PS1 RAM State"
            ofd.Filter = "BIN Files (*.bin)|*.bin|All Files (*.*)|*.*"

            If ofd.ShowDialog() = DialogResult.OK Then
                Try
                    TimerRefresh.Stop()
                    Dim byteData As Byte() = File.ReadAllBytes(ofd.FileName)

                    ' Enforce 2MB Psxfin profile format size
                    If byteData.Length <> GetRamSize() Then
                        MessageBox.Show("Invalid .bin Save State file! The file must be exactly 2MB (2,097,152 bytes).", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ' Exit Sub inside Try still runs Finally, so the timer restarts after a
                        ' rejected file.
                        Exit Sub
                    End If

                    Dim liveData As Byte() = ReadMemory(0, GetRamSize())

                    ' Write back to PSX memories
                    For i As Integer = 0 To byteData.Length - 1
                        ' Only bytes that differ from live RAM are written. The shadow copy keeps
                        ' what the grid shows, so the tick repaints the loaded bytes as their rows
                        ' come into view. The writes go through psxMem directly, so they are not
                        ' recorded for restore.
                        If liveData(i) <> byteData(i) Then
                            psxMem.WriteRAMByte(i, byteData(i))
                        End If
                    Next

                    ' Repaint grid once globally
                    RichTextBoxHex.Invalidate()

                    MessageBox.Show("Save state successfully loaded into the live game!", "Load Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show($"Dialog error: {ex.Message}", "Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    TimerRefresh.Start()
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Stopping the timer first keeps a tick from touching the process or the grid while the
    ''' application shuts down.
    ''' </summary>
    Private Sub OnMenuExitClick(sender As Object, e As EventArgs)
        TimerRefresh.Stop()
        Application.Exit()
    End Sub
End Class
