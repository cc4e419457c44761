''' <summary>
''' The cheat editor dialog: lists the cheats with a check box for IsEnabled, adds a cheat from a
''' name and a code written as CodeString is ("8006366C 0FFF") and removes the selected one. It
''' edits copies, so Cancel leaves the caller's list and its cheats as they were.
''' </summary>
Class CheatEntryForm
    Inherits Form

    Private cheatList As List(Of CheatCode)
    Private editedCheats As List(Of CheatCode)

    Private lvCheats As ListView
    Private textBoxName As TextBox
    Private textBoxCode As TextBox

    Public Sub New(cheatList As List(Of CheatCode))
        ' Holds the caller's list object itself, so later changes to that list are seen here.
        Me.cheatList = cheatList
        editedCheats = cheatList.Select(Function(c) New CheatCode With {
            .Name = c.Name, .CodeString = c.CodeString, .Address = c.Address,
            .Value = c.Value, .IsEnabled = c.IsEnabled}).ToList()
        InitializeUI()
        For Each cheat In editedCheats
            AddCheatRow(cheat)
        Next
    End Sub

    Private Sub InitializeUI()
        Me.Text = "Cheat Entry and Editor"
        Me.ClientSize = New Size(420, 330)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lvCheats = New ListView() With {
            .Location = New Point(8, 8), .Size = New Size(404, 200),
            .View = View.Details, .CheckBoxes = True, .FullRowSelect = True, .MultiSelect = False
        }
        lvCheats.Columns.Add("Name", 190)
        lvCheats.Columns.Add("Code", 190)
        AddHandler lvCheats.ItemChecked, Sub(s, e) CType(e.Item.Tag, CheatCode).IsEnabled = e.Item.Checked

        textBoxName = New TextBox() With {.Location = New Point(60, 216), .Size = New Size(270, 23)}
        textBoxCode = New TextBox() With {.Location = New Point(60, 246), .Size = New Size(270, 23)}
        Dim buttonAdd As New Button() With {.Text = "Add", .Location = New Point(337, 215), .Size = New Size(75, 25)}
        Dim buttonRemove As New Button() With {.Text = "Remove", .Location = New Point(337, 245), .Size = New Size(75, 25)}
        Dim buttonOk As New Button() With {.Text = "OK", .Location = New Point(256, 295), .Size = New Size(75, 25), .DialogResult = DialogResult.OK}
        Dim buttonCancel As New Button() With {.Text = "Cancel", .Location = New Point(337, 295), .Size = New Size(75, 25), .DialogResult = DialogResult.Cancel}
        AddHandler buttonAdd.Click, AddressOf OnAddClick
        AddHandler buttonRemove.Click, AddressOf OnRemoveClick

        Me.Controls.AddRange(New Control() {lvCheats,
            New Label() With {.Text = "Name", .Location = New Point(8, 219), .AutoSize = True}, textBoxName,
            New Label() With {.Text = "Code", .Location = New Point(8, 249), .AutoSize = True}, textBoxCode,
            buttonAdd, buttonRemove, buttonOk, buttonCancel})
        Me.AcceptButton = buttonOk
        Me.CancelButton = buttonCancel
    End Sub

    Private Sub AddCheatRow(cheat As CheatCode)
        Dim item As New ListViewItem(cheat.Name) With {.Tag = cheat, .Checked = cheat.IsEnabled}
        item.SubItems.Add(cheat.CodeString)
        lvCheats.Items.Add(item)
    End Sub

    ''' <summary>
    ''' The code is an 8-digit address from 80000000 to 801FFFFF, a space and hex value digits; an
    ''' odd digit count gets a leading 0. The value's bytes are stored reversed, as Form1 stores
    ''' them, so the tick writes them in the order typed.
    ''' </summary>
    Private Sub OnAddClick(sender As Object, e As EventArgs)
        Dim code As String = textBoxCode.Text.Trim()
        Dim match = System.Text.RegularExpressions.Regex.Match(code, "^([0-9A-Fa-f]{8}) ([0-9A-Fa-f]+)$")
        Dim address As UInteger = 0
        If match.Success Then address = Convert.ToUInt32(match.Groups(1).Value, 16)
        If Not match.Success OrElse address < 2147483648UI OrElse address > &H801FFFFFUI Then
            MessageBox.Show("Enter a code such as 8006366C 0FFF: an address from 80000000 to 801FFFFF, a space and the hex value.", "Invalid Code", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim valueHex As String = match.Groups(2).Value
        If valueHex.Length Mod 2 <> 0 Then valueHex = "0" & valueHex
        Dim valueBytes As New List(Of Byte)()
        For i As Integer = 0 To valueHex.Length - 1 Step 2
            valueBytes.Add(Convert.ToByte(valueHex.Substring(i, 2), 16))
        Next
        valueBytes.Reverse()

        Dim newCheat As New CheatCode()
        newCheat.Name = If(textBoxName.Text.Trim() = "", "New Cheat", textBoxName.Text.Trim())
        newCheat.CodeString = code
        newCheat.Address = CInt(address - 2147483648UI)
        newCheat.Value = valueBytes.ToArray()
        newCheat.IsEnabled = True
        editedCheats.Add(newCheat)
        AddCheatRow(newCheat)
        textBoxName.Clear()
        textBoxCode.Clear()
    End Sub

    Private Sub OnRemoveClick(sender As Object, e As EventArgs)
        If lvCheats.SelectedItems.Count = 0 Then Exit Sub
        Dim item As ListViewItem = lvCheats.SelectedItems(0)
        editedCheats.Remove(CType(item.Tag, CheatCode))
        lvCheats.Items.Remove(item)
    End Sub

    Public Function GetUpdatedCheats() As List(Of CheatCode)
        Return editedCheats
    End Function
End Class
