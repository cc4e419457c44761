Partial Public Class CpuRegistersForm
    Inherits Form

    ''' <summary>
    ''' Memory accessor supplied by the caller. The tick handler reads register bytes through it and
    ''' skips the whole update while it is Nothing or not attached.
    ''' </summary>
    Private psxMem As PsxfinMemory
    Private WithEvents updateTimer As New Timer()

    ''' <summary>
    ''' Indexed by row number. Only entries 0 to 31 are read, because the three extra rows show "-"
    ''' in the alias column instead.
    ''' </summary>
    Private registerAliases As String() = {
        "zero", "at", "v0", "v1", "a0", "a1", "a2", "a3",
        "t0", "t1", "t2", "t3", "t4", "t5", "t6", "t7",
        "s0", "s1", "s2", "s3", "s4", "s5", "s6", "s7",
        "t8", "t9", "k0", "k1", "gp", "sp", "fp", "ra",
        "pc", "hi", "lo"
    }

    Public Sub New(memoryInstance As PsxfinMemory)
        psxMem = memoryInstance
        InitializeUI()
        LoadRegisterRows()
        ' The timer fires every 100 ms, so the grid refreshes about ten times a second while the
        ' form is open.
        updateTimer.Interval = 100 ' 100ms update cycle
        updateTimer.Start()
    End Sub

    Private Sub InitializeUI()
        Me.Text = "Registers (MIPS R3000A)"
        Me.ClientSize = New System.Drawing.Size(360, 400)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lvRegisters = New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .Font = New Font("Consolas", 9.5F)
        }

        lvRegisters.Columns.Add("Register", 70, HorizontalAlignment.Left)
        lvRegisters.Columns.Add("Alias", 60, HorizontalAlignment.Left)
        lvRegisters.Columns.Add("Value (Hex)", 110, HorizontalAlignment.Left)
        lvRegisters.Columns.Add("Decimal", 90, HorizontalAlignment.Left)
        Me.Controls.Add(lvRegisters)
    End Sub

    ' Builds 35 stable row elements (R0-R31, PC, HI, LO)
    Private Sub LoadRegisterRows()
        ' Rows are built once with placeholder text. After that, the tick handler only rewrites
        ' subitems 2 and 3 by row index. Row order must therefore match the register block layout:
        ' r0 to r31, then pc, hi and lo.
        lvRegisters.Items.Clear()

        ' General CPU Purpose Registers (r0 - r31)
        For i = 0 To 31
            Dim item = New ListViewItem($"r{i}")
            item.SubItems.Add(registerAliases(i))
            item.SubItems.Add("00000000")
            item.SubItems.Add("0")
            lvRegisters.Items.Add(item)
        Next

        ' Extra utility address spots (PC, HI, LO tracking registers)
        Dim extraRegs As String() = {"pc", "hi", "lo"}
        For extra As Integer = 0 To 2
            Dim extraItem = New ListViewItem(extraRegs(extra))
            extraItem.SubItems.Add("-")
            extraItem.SubItems.Add("00000000")
            extraItem.SubItems.Add("0")
            lvRegisters.Items.Add(extraItem)
        Next
    End Sub

    Private Sub updateTimer_Tick(sender As Object, e As EventArgs) Handles updateTimer.Tick
        ' When the memory is not attached, nothing is touched and the rows keep whatever they last
        ' showed.
        If psxMem IsNot Nothing AndAlso psxMem.IsAttached Then
            Dim regData = psxMem.ReadCPURegisters()

            ' 35 registers at 4 bytes each need 140 bytes. A missing or shorter block would make
            ' the indexed reads run past its end, so every row shows the waiting text instead.
            If regData IsNot Nothing AndAlso regData.Length >= 140 Then
                ' Process all 35 registers, 4 bytes each
                For idx As Integer = 0 To 34
                    ' Register idx starts at byte idx*4. For example, pc in row 32 is read from
                    ' bytes 128 to 131, in the byte order of BitConverter on the host.
                    Dim intValue = BitConverter.ToUInt32(regData, idx * 4)
                    ' Zero-padded to 8 lower-case hex digits, while the decimal column shows the
                    ' unsigned value. For example, 0xffffffff appears as 4294967295.
                    lvRegisters.Items(idx).SubItems(2).Text = intValue.ToString("X8").ToLower()
                    lvRegisters.Items(idx).SubItems(3).Text = intValue.ToString()
                Next
            Else
                ' Register block not available yet
                For idx As Integer = 0 To 34
                    lvRegisters.Items(idx).SubItems(2).Text = "--------"
                    lvRegisters.Items(idx).SubItems(3).Text = "Waiting for Ptr"
                Next
            End If
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopping the timer here means no tick runs against the list view of a closed form.
        updateTimer.Stop()
        MyBase.OnFormClosed(e)
    End Sub
End Class
