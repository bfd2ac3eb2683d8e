<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me._clearAll = New System.Windows.Forms.Button()
        Me._selectAll = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me._list = New System.Windows.Forms.CheckedListBox()
        Me._label = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        '_clearAll
        '
        Me._clearAll.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me._clearAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer))
        Me._clearAll.Location = New System.Drawing.Point(140, 189)
        Me._clearAll.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me._clearAll.Name = "_clearAll"
        Me._clearAll.Size = New System.Drawing.Size(89, 30)
        Me._clearAll.TabIndex = 3
        Me._clearAll.Text = "Clear All"
        Me._clearAll.UseVisualStyleBackColor = False
        '
        '_selectAll
        '
        Me._selectAll.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me._selectAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer))
        Me._selectAll.Location = New System.Drawing.Point(41, 189)
        Me._selectAll.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me._selectAll.Name = "_selectAll"
        Me._selectAll.Size = New System.Drawing.Size(89, 30)
        Me._selectAll.TabIndex = 2
        Me._selectAll.Text = "Select All"
        Me._selectAll.UseVisualStyleBackColor = False
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(-355, 151)
        Me.Button5.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(89, 30)
        Me.Button5.TabIndex = 15
        Me.Button5.Text = "Clear All"
        Me.Button5.UseVisualStyleBackColor = True
        '
        '_list
        '
        Me._list.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me._list.BackColor = System.Drawing.Color.White
        Me._list.CheckOnClick = True
        Me._list.FormattingEnabled = True
        Me._list.HorizontalScrollbar = True
        Me._list.Location = New System.Drawing.Point(0, 20)
        Me._list.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me._list.Name = "_list"
        Me._list.Size = New System.Drawing.Size(270, 157)
        Me._list.Sorted = True
        Me._list.TabIndex = 1
        '
        '_label
        '
        Me._label.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me._label.AutoSize = True
        Me._label.BackColor = System.Drawing.Color.Transparent
        Me._label.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._label.Location = New System.Drawing.Point(3, 0)
        Me._label.Name = "_label"
        Me._label.Size = New System.Drawing.Size(40, 17)
        Me._label.TabIndex = 13
        Me._label.Text = "Title"
        '
        'SelectBox
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackgroundImage = Global.SubSonic.Tools.Controls.My.Resources.Resources.Background
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me._clearAll)
        Me.Controls.Add(Me._selectAll)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me._list)
        Me.Controls.Add(Me._label)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "SelectBox"
        Me.Size = New System.Drawing.Size(270, 225)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents _clearAll As System.Windows.Forms.Button
    Friend WithEvents _selectAll As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents _list As System.Windows.Forms.CheckedListBox
    Friend WithEvents _label As System.Windows.Forms.Label

End Class
