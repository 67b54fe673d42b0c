<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FHyDrawUpdate
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FHyDrawUpdate))
        Me.BtnNxt = New System.Windows.Forms.Button()
        Me.BtnFinish = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'BtnNxt
        '
        Me.BtnNxt.Location = New System.Drawing.Point(143, 57)
        Me.BtnNxt.Name = "BtnNxt"
        Me.BtnNxt.Size = New System.Drawing.Size(64, 25)
        Me.BtnNxt.TabIndex = 0
        Me.BtnNxt.Text = "Next"
        Me.BtnNxt.UseVisualStyleBackColor = True
        '
        'BtnFinish
        '
        Me.BtnFinish.Location = New System.Drawing.Point(212, 57)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(64, 25)
        Me.BtnFinish.TabIndex = 1
        Me.BtnFinish.Text = "Cancel"
        Me.BtnFinish.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(59, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(303, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Ready to install HyDraw CAD 2026 Vault 2026 Interface R EN."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(154, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(121, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Click 'Next' to continue. "
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 12)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(376, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "HyDraw CAD 2026 Vault 2026 Interface R EN has been installed successfully."
        Me.Label3.Visible = False
        '
        'FHyDrawUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 95)
        Me.Controls.Add(Me.BtnFinish)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.BtnNxt)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FHyDrawUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HyDraw CAD 2026 Vault 2026 Interface R EN"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnNxt As Button
    Friend WithEvents BtnFinish As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
End Class
