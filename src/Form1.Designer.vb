<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ComboBoxProcesses = New System.Windows.Forms.ComboBox()
        Me.ButtonRefreshProcs = New System.Windows.Forms.Button()
        Me.ButtonAttach = New System.Windows.Forms.Button()
        Me.TimerRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.TextBoxSearchValue = New System.Windows.Forms.TextBox()
        Me.ButtonFirstScan = New System.Windows.Forms.Button()
        Me.ButtonNextScan = New System.Windows.Forms.Button()
        Me.ListBoxSearchResults = New System.Windows.Forms.ListBox()
        Me.LabelSearchCount = New System.Windows.Forms.Label()
        Me.ButtonGreaterThan = New System.Windows.Forms.Button()
        Me.ButtonLessThan = New System.Windows.Forms.Button()
        Me.ButtonUnknownValue = New System.Windows.Forms.Button()
        Me.LabelByteInfo = New System.Windows.Forms.Label()
        Me.GroupBoxDataSize = New System.Windows.Forms.GroupBox()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RichTextBoxHex = New System.Windows.Forms.RichTextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LabelCurrentAddress = New System.Windows.Forms.Label()
        Me.GroupBoxDataSize.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComboBoxProcesses
        '
        Me.ComboBoxProcesses.FormattingEnabled = True
        Me.ComboBoxProcesses.Location = New System.Drawing.Point(7, 86)
        Me.ComboBoxProcesses.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ComboBoxProcesses.Name = "ComboBoxProcesses"
        Me.ComboBoxProcesses.Size = New System.Drawing.Size(170, 28)
        Me.ComboBoxProcesses.TabIndex = 1
        '
        'ButtonRefreshProcs
        '
        Me.ButtonRefreshProcs.Location = New System.Drawing.Point(6, 25)
        Me.ButtonRefreshProcs.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonRefreshProcs.Name = "ButtonRefreshProcs"
        Me.ButtonRefreshProcs.Size = New System.Drawing.Size(170, 29)
        Me.ButtonRefreshProcs.TabIndex = 2
        Me.ButtonRefreshProcs.Text = "Refresh"
        Me.ButtonRefreshProcs.UseVisualStyleBackColor = True
        '
        'ButtonAttach
        '
        Me.ButtonAttach.Location = New System.Drawing.Point(183, 25)
        Me.ButtonAttach.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonAttach.Name = "ButtonAttach"
        Me.ButtonAttach.Size = New System.Drawing.Size(170, 29)
        Me.ButtonAttach.TabIndex = 4
        Me.ButtonAttach.Text = "Attach"
        Me.ButtonAttach.UseVisualStyleBackColor = True
        '
        'TimerRefresh
        '
        Me.TimerRefresh.Interval = 200
        '
        'TextBoxSearchValue
        '
        Me.TextBoxSearchValue.Location = New System.Drawing.Point(804, 25)
        Me.TextBoxSearchValue.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TextBoxSearchValue.Name = "TextBoxSearchValue"
        Me.TextBoxSearchValue.Size = New System.Drawing.Size(94, 27)
        Me.TextBoxSearchValue.TabIndex = 5
        '
        'ButtonFirstScan
        '
        Me.ButtonFirstScan.Location = New System.Drawing.Point(359, 25)
        Me.ButtonFirstScan.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonFirstScan.Name = "ButtonFirstScan"
        Me.ButtonFirstScan.Size = New System.Drawing.Size(146, 29)
        Me.ButtonFirstScan.TabIndex = 6
        Me.ButtonFirstScan.Text = "First Scan"
        Me.ButtonFirstScan.UseVisualStyleBackColor = True
        '
        'ButtonNextScan
        '
        Me.ButtonNextScan.Location = New System.Drawing.Point(512, 25)
        Me.ButtonNextScan.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonNextScan.Name = "ButtonNextScan"
        Me.ButtonNextScan.Size = New System.Drawing.Size(171, 29)
        Me.ButtonNextScan.TabIndex = 7
        Me.ButtonNextScan.Text = "Next Scan"
        Me.ButtonNextScan.UseVisualStyleBackColor = True
        '
        'ListBoxSearchResults
        '
        Me.ListBoxSearchResults.FormattingEnabled = True
        Me.ListBoxSearchResults.Location = New System.Drawing.Point(922, 186)
        Me.ListBoxSearchResults.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ListBoxSearchResults.Name = "ListBoxSearchResults"
        Me.ListBoxSearchResults.Size = New System.Drawing.Size(346, 424)
        Me.ListBoxSearchResults.TabIndex = 8
        '
        'LabelSearchCount
        '
        Me.LabelSearchCount.AutoSize = True
        Me.LabelSearchCount.Location = New System.Drawing.Point(914, 163)
        Me.LabelSearchCount.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelSearchCount.Name = "LabelSearchCount"
        Me.LabelSearchCount.Size = New System.Drawing.Size(126, 20)
        Me.LabelSearchCount.TabIndex = 9
        Me.LabelSearchCount.Text = " Search Count"
        '
        'ButtonGreaterThan
        '
        Me.ButtonGreaterThan.Location = New System.Drawing.Point(360, 86)
        Me.ButtonGreaterThan.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonGreaterThan.Name = "ButtonGreaterThan"
        Me.ButtonGreaterThan.Size = New System.Drawing.Size(146, 29)
        Me.ButtonGreaterThan.TabIndex = 10
        Me.ButtonGreaterThan.Text = "Greater Than"
        Me.ButtonGreaterThan.UseVisualStyleBackColor = True
        '
        'ButtonLessThan
        '
        Me.ButtonLessThan.Location = New System.Drawing.Point(513, 86)
        Me.ButtonLessThan.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonLessThan.Name = "ButtonLessThan"
        Me.ButtonLessThan.Size = New System.Drawing.Size(171, 29)
        Me.ButtonLessThan.TabIndex = 11
        Me.ButtonLessThan.Text = "Less Than"
        Me.ButtonLessThan.UseVisualStyleBackColor = True
        '
        'ButtonUnknownValue
        '
        Me.ButtonUnknownValue.Location = New System.Drawing.Point(183, 86)
        Me.ButtonUnknownValue.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonUnknownValue.Name = "ButtonUnknownValue"
        Me.ButtonUnknownValue.Size = New System.Drawing.Size(170, 29)
        Me.ButtonUnknownValue.TabIndex = 12
        Me.ButtonUnknownValue.Text = "Unknown Value"
        Me.ButtonUnknownValue.UseVisualStyleBackColor = True
        '
        'LabelByteInfo
        '
        Me.LabelByteInfo.AutoSize = True
        Me.LabelByteInfo.Location = New System.Drawing.Point(14, 163)
        Me.LabelByteInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelByteInfo.Name = "LabelByteInfo"
        Me.LabelByteInfo.Size = New System.Drawing.Size(99, 20)
        Me.LabelByteInfo.TabIndex = 13
        Me.LabelByteInfo.Text = "RAM Editor"
        '
        'GroupBoxDataSize
        '
        Me.GroupBoxDataSize.Controls.Add(Me.RadioButton4)
        Me.GroupBoxDataSize.Controls.Add(Me.RadioButton3)
        Me.GroupBoxDataSize.Controls.Add(Me.RadioButton2)
        Me.GroupBoxDataSize.Controls.Add(Me.RadioButton1)
        Me.GroupBoxDataSize.Location = New System.Drawing.Point(967, 25)
        Me.GroupBoxDataSize.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBoxDataSize.Name = "GroupBoxDataSize"
        Me.GroupBoxDataSize.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBoxDataSize.Size = New System.Drawing.Size(301, 135)
        Me.GroupBoxDataSize.TabIndex = 14
        Me.GroupBoxDataSize.TabStop = False
        Me.GroupBoxDataSize.Text = "Data Size"
        '
        'RadioButton4
        '
        Me.RadioButton4.AutoSize = True
        Me.RadioButton4.Checked = True
        Me.RadioButton4.Location = New System.Drawing.Point(134, 86)
        Me.RadioButton4.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(84, 24)
        Me.RadioButton4.TabIndex = 3
        Me.RadioButton4.TabStop = True
        Me.RadioButton4.Text = "4 byte"
        Me.RadioButton4.UseVisualStyleBackColor = True
        '
        'RadioButton3
        '
        Me.RadioButton3.AutoSize = True
        Me.RadioButton3.Location = New System.Drawing.Point(134, 26)
        Me.RadioButton3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(84, 24)
        Me.RadioButton3.TabIndex = 2
        Me.RadioButton3.Text = "3 byte"
        Me.RadioButton3.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(7, 86)
        Me.RadioButton2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(84, 24)
        Me.RadioButton2.TabIndex = 1
        Me.RadioButton2.Text = "2 byte"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(7, 26)
        Me.RadioButton1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(84, 24)
        Me.RadioButton1.TabIndex = 0
        Me.RadioButton1.Text = "1 byte"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RichTextBoxHex
        '
        Me.RichTextBoxHex.Location = New System.Drawing.Point(14, 186)
        Me.RichTextBoxHex.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RichTextBoxHex.Name = "RichTextBoxHex"
        Me.RichTextBoxHex.Size = New System.Drawing.Size(894, 424)
        Me.RichTextBoxHex.TabIndex = 15
        Me.RichTextBoxHex.Text = ""
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.ButtonRefreshProcs)
        Me.GroupBox1.Controls.Add(Me.ComboBoxProcesses)
        Me.GroupBox1.Controls.Add(Me.ButtonAttach)
        Me.GroupBox1.Controls.Add(Me.TextBoxSearchValue)
        Me.GroupBox1.Controls.Add(Me.ButtonUnknownValue)
        Me.GroupBox1.Controls.Add(Me.ButtonFirstScan)
        Me.GroupBox1.Controls.Add(Me.ButtonLessThan)
        Me.GroupBox1.Controls.Add(Me.ButtonNextScan)
        Me.GroupBox1.Controls.Add(Me.ButtonGreaterThan)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 25)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(947, 135)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(689, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 20)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Enter Value"
        '
        'LabelCurrentAddress
        '
        Me.LabelCurrentAddress.AutoSize = True
        Me.LabelCurrentAddress.Location = New System.Drawing.Point(120, 163)
        Me.LabelCurrentAddress.Name = "LabelCurrentAddress"
        Me.LabelCurrentAddress.Size = New System.Drawing.Size(144, 20)
        Me.LabelCurrentAddress.TabIndex = 18
        Me.LabelCurrentAddress.Text = "Current Address"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1279, 658)
        Me.Controls.Add(Me.LabelCurrentAddress)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.RichTextBoxHex)
        Me.Controls.Add(Me.GroupBoxDataSize)
        Me.Controls.Add(Me.LabelByteInfo)
        Me.Controls.Add(Me.LabelSearchCount)
        Me.Controls.Add(Me.ListBoxSearchResults)
        Me.Font = New System.Drawing.Font("Consolas", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Psxfin 1.13 Memory Viewer Ver 1.0"
        Me.GroupBoxDataSize.ResumeLayout(False)
        Me.GroupBoxDataSize.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ComboBoxProcesses As ComboBox
    Friend WithEvents ButtonRefreshProcs As Button
    Friend WithEvents ButtonAttach As Button
    Friend WithEvents TimerRefresh As Timer
    Friend WithEvents TextBoxSearchValue As TextBox
    Friend WithEvents ButtonFirstScan As Button
    Friend WithEvents ButtonNextScan As Button
    Friend WithEvents ListBoxSearchResults As ListBox
    Friend WithEvents LabelSearchCount As Label
    Friend WithEvents ButtonGreaterThan As Button
    Friend WithEvents ButtonLessThan As Button
    Friend WithEvents ButtonUnknownValue As Button
    Friend WithEvents LabelByteInfo As Label
    Friend WithEvents GroupBoxDataSize As GroupBox
    Friend WithEvents RadioButton4 As RadioButton
    Friend WithEvents RadioButton3 As RadioButton
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents RichTextBoxHex As RichTextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents LabelCurrentAddress As Label
End Class
