<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_taskbar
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
        Me.Txt_DateTime = New System.Windows.Forms.TextBox()
        Me.Lstview_TaskbarContents = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Btn_SaveLayout = New System.Windows.Forms.Button()
        Me.Btn_RestoreLayout = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Txt_DateTime
        '
        Me.Txt_DateTime.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Txt_DateTime.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Txt_DateTime.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Txt_DateTime.Location = New System.Drawing.Point(0, 931)
        Me.Txt_DateTime.Multiline = True
        Me.Txt_DateTime.Name = "Txt_DateTime"
        Me.Txt_DateTime.Size = New System.Drawing.Size(273, 119)
        Me.Txt_DateTime.TabIndex = 0
        Me.Txt_DateTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Lstview_TaskbarContents
        '
        Me.Lstview_TaskbarContents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.Lstview_TaskbarContents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Lstview_TaskbarContents.HideSelection = False
        Me.Lstview_TaskbarContents.Location = New System.Drawing.Point(0, 0)
        Me.Lstview_TaskbarContents.Name = "Lstview_TaskbarContents"
        Me.Lstview_TaskbarContents.Size = New System.Drawing.Size(273, 931)
        Me.Lstview_TaskbarContents.TabIndex = 4
        Me.Lstview_TaskbarContents.UseCompatibleStateImageBehavior = False
        Me.Lstview_TaskbarContents.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Active applications"
        Me.ColumnHeader1.Width = 350
        '
        'Btn_SaveLayout
        '
        Me.Btn_SaveLayout.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Btn_SaveLayout.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_SaveLayout.Location = New System.Drawing.Point(0, 885)
        Me.Btn_SaveLayout.Name = "Btn_SaveLayout"
        Me.Btn_SaveLayout.Size = New System.Drawing.Size(273, 46)
        Me.Btn_SaveLayout.TabIndex = 5
        Me.Btn_SaveLayout.Text = "Save Layout"
        Me.Btn_SaveLayout.UseVisualStyleBackColor = True
        '
        'Btn_RestoreLayout
        '
        Me.Btn_RestoreLayout.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Btn_RestoreLayout.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_RestoreLayout.Location = New System.Drawing.Point(0, 839)
        Me.Btn_RestoreLayout.Name = "Btn_RestoreLayout"
        Me.Btn_RestoreLayout.Size = New System.Drawing.Size(273, 46)
        Me.Btn_RestoreLayout.TabIndex = 6
        Me.Btn_RestoreLayout.Text = "Restore Layout"
        Me.Btn_RestoreLayout.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 928)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 20)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Waiting ..."
        '
        'Timer1
        '
        Me.Timer1.Interval = 600
        '
        'Timer2
        '
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 600
        '
        'CheckBox1
        '
        Me.CheckBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Font = New System.Drawing.Font("Times New Roman", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBox1.Location = New System.Drawing.Point(9, 966)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(239, 37)
        Me.CheckBox1.TabIndex = 8
        Me.CheckBox1.Text = "Auto Save Layout"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Timer3
        '
        Me.Timer3.Interval = 60000
        '
        'Frm_taskbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(273, 1050)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Btn_RestoreLayout)
        Me.Controls.Add(Me.Btn_SaveLayout)
        Me.Controls.Add(Me.Lstview_TaskbarContents)
        Me.Controls.Add(Me.Txt_DateTime)
        Me.Name = "Frm_taskbar"
        Me.Text = "Taskbar Manager"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Txt_DateTime As TextBox
    Friend WithEvents Lstview_TaskbarContents As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents Btn_SaveLayout As Button
    Friend WithEvents Btn_RestoreLayout As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents Timer2 As Timer
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Timer3 As Timer
End Class
