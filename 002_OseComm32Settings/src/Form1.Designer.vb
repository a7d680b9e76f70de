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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.RB_Multiple = New System.Windows.Forms.RadioButton()
        Me.RB_Single = New System.Windows.Forms.RadioButton()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GB_BLTRecovery = New System.Windows.Forms.GroupBox()
        Me.CB_ResetBlt = New System.Windows.Forms.CheckBox()
        Me.CB_SaveLog = New System.Windows.Forms.CheckBox()
        Me.CB_Restart = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout
        Me.GB_BLTRecovery.SuspendLayout
        Me.SuspendLayout
        '
        'RB_Multiple
        '
        resources.ApplyResources(Me.RB_Multiple, "RB_Multiple")
        Me.RB_Multiple.Name = "RB_Multiple"
        Me.RB_Multiple.TabStop = true
        Me.RB_Multiple.UseVisualStyleBackColor = true
        '
        'RB_Single
        '
        resources.ApplyResources(Me.RB_Single, "RB_Single")
        Me.RB_Single.Name = "RB_Single"
        Me.RB_Single.TabStop = true
        Me.RB_Single.UseVisualStyleBackColor = true
        '
        'BT_OK
        '
        resources.ApplyResources(Me.BT_OK, "BT_OK")
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.UseVisualStyleBackColor = true
        '
        'BT_Cancel
        '
        resources.ApplyResources(Me.BT_Cancel, "BT_Cancel")
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.UseVisualStyleBackColor = true
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.ForeColor = System.Drawing.Color.DimGray
        Me.Label1.Name = "Label1"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'GroupBox1
        '
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Controls.Add(Me.RB_Single)
        Me.GroupBox1.Controls.Add(Me.GB_BLTRecovery)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.RB_Multiple)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = false
        '
        'GB_BLTRecovery
        '
        resources.ApplyResources(Me.GB_BLTRecovery, "GB_BLTRecovery")
        Me.GB_BLTRecovery.Controls.Add(Me.CB_ResetBlt)
        Me.GB_BLTRecovery.Controls.Add(Me.CB_SaveLog)
        Me.GB_BLTRecovery.Controls.Add(Me.CB_Restart)
        Me.GB_BLTRecovery.Name = "GB_BLTRecovery"
        Me.GB_BLTRecovery.TabStop = false
        '
        'CB_ResetBlt
        '
        resources.ApplyResources(Me.CB_ResetBlt, "CB_ResetBlt")
        Me.CB_ResetBlt.Name = "CB_ResetBlt"
        Me.CB_ResetBlt.UseVisualStyleBackColor = true
        '
        'CB_SaveLog
        '
        resources.ApplyResources(Me.CB_SaveLog, "CB_SaveLog")
        Me.CB_SaveLog.Name = "CB_SaveLog"
        Me.CB_SaveLog.UseVisualStyleBackColor = true
        '
        'CB_Restart
        '
        resources.ApplyResources(Me.CB_Restart, "CB_Restart")
        Me.CB_Restart.Name = "CB_Restart"
        Me.CB_Restart.UseVisualStyleBackColor = true
        '
        'Form1
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "Form1"
        Me.GroupBox1.ResumeLayout(false)
        Me.GroupBox1.PerformLayout
        Me.GB_BLTRecovery.ResumeLayout(false)
        Me.GB_BLTRecovery.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

    Friend WithEvents RB_Multiple As RadioButton
    Friend WithEvents RB_Single As RadioButton
    Friend WithEvents BT_OK As Button
    Friend WithEvents BT_Cancel As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GB_BLTRecovery As GroupBox
    Friend WithEvents CB_ResetBlt As CheckBox
    Friend WithEvents CB_SaveLog As CheckBox
    Friend WithEvents CB_Restart As CheckBox
End Class
