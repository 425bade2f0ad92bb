<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_debug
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_debug))
        Me.lst_log = New System.Windows.Forms.ListBox()
        Me.btn_exit = New System.Windows.Forms.Button()
        Me.btn_clear = New System.Windows.Forms.Button()
        Me.btn_run = New System.Windows.Forms.Button()
        Me.cmb_proc = New System.Windows.Forms.ComboBox()
        Me.cmb_run = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'lst_log
        '
        Me.lst_log.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lst_log.FormattingEnabled = True
        Me.lst_log.IntegralHeight = False
        Me.lst_log.Location = New System.Drawing.Point(3, 3)
        Me.lst_log.Name = "lst_log"
        Me.lst_log.Size = New System.Drawing.Size(379, 175)
        Me.lst_log.TabIndex = 0
        '
        'btn_exit
        '
        Me.btn_exit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_exit.Location = New System.Drawing.Point(306, 237)
        Me.btn_exit.Name = "btn_exit"
        Me.btn_exit.Size = New System.Drawing.Size(75, 23)
        Me.btn_exit.TabIndex = 1
        Me.btn_exit.Text = "exit"
        Me.btn_exit.UseVisualStyleBackColor = True
        '
        'btn_clear
        '
        Me.btn_clear.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btn_clear.Location = New System.Drawing.Point(155, 237)
        Me.btn_clear.Name = "btn_clear"
        Me.btn_clear.Size = New System.Drawing.Size(75, 23)
        Me.btn_clear.TabIndex = 2
        Me.btn_clear.Text = "clear"
        Me.btn_clear.UseVisualStyleBackColor = True
        '
        'btn_run
        '
        Me.btn_run.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_run.Location = New System.Drawing.Point(2, 237)
        Me.btn_run.Name = "btn_run"
        Me.btn_run.Size = New System.Drawing.Size(75, 23)
        Me.btn_run.TabIndex = 3
        Me.btn_run.Text = "run"
        Me.btn_run.UseVisualStyleBackColor = True
        '
        'cmb_proc
        '
        Me.cmb_proc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmb_proc.FormattingEnabled = True
        Me.cmb_proc.Location = New System.Drawing.Point(3, 208)
        Me.cmb_proc.Name = "cmb_proc"
        Me.cmb_proc.Size = New System.Drawing.Size(379, 21)
        Me.cmb_proc.TabIndex = 5
        '
        'cmb_run
        '
        Me.cmb_run.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmb_run.FormattingEnabled = True
        Me.cmb_run.Location = New System.Drawing.Point(3, 183)
        Me.cmb_run.Name = "cmb_run"
        Me.cmb_run.Size = New System.Drawing.Size(379, 21)
        Me.cmb_run.TabIndex = 6
        '
        'frm_debug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 262)
        Me.Controls.Add(Me.cmb_run)
        Me.Controls.Add(Me.cmb_proc)
        Me.Controls.Add(Me.btn_run)
        Me.Controls.Add(Me.btn_clear)
        Me.Controls.Add(Me.btn_exit)
        Me.Controls.Add(Me.lst_log)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_debug"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "NX Remote Debugger"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lst_log As System.Windows.Forms.ListBox
    Friend WithEvents btn_exit As System.Windows.Forms.Button
    Friend WithEvents btn_clear As System.Windows.Forms.Button
    Friend WithEvents btn_run As System.Windows.Forms.Button
    Friend WithEvents cmb_proc As System.Windows.Forms.ComboBox
    Friend WithEvents cmb_run As System.Windows.Forms.ComboBox
End Class
