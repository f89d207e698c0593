<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProfileBlend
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
        Me.tbSpacing = New System.Windows.Forms.TextBox()
        Me.tbStrip = New System.Windows.Forms.TextBox()
        Me.lblSpacing = New System.Windows.Forms.Label()
        Me.lblStrip = New System.Windows.Forms.Label()
        Me.btnGo = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'tbSpacing
        '
        Me.tbSpacing.Location = New System.Drawing.Point(210, 25)
        Me.tbSpacing.Name = "tbSpacing"
        Me.tbSpacing.Size = New System.Drawing.Size(100, 20)
        Me.tbSpacing.TabIndex = 0
        '
        'tbStrip
        '
        Me.tbStrip.Location = New System.Drawing.Point(210, 53)
        Me.tbStrip.Name = "tbStrip"
        Me.tbStrip.Size = New System.Drawing.Size(100, 20)
        Me.tbStrip.TabIndex = 1
        '
        'lblSpacing
        '
        Me.lblSpacing.AutoSize = True
        Me.lblSpacing.Location = New System.Drawing.Point(109, 28)
        Me.lblSpacing.Name = "lblSpacing"
        Me.lblSpacing.Size = New System.Drawing.Size(84, 13)
        Me.lblSpacing.TabIndex = 2
        Me.lblSpacing.Text = "Sample Spacing"
        '
        'lblStrip
        '
        Me.lblStrip.AutoSize = True
        Me.lblStrip.Location = New System.Drawing.Point(44, 56)
        Me.lblStrip.Name = "lblStrip"
        Me.lblStrip.Size = New System.Drawing.Size(149, 13)
        Me.lblStrip.TabIndex = 3
        Me.lblStrip.Text = "Changes in strip for Node (%)"
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(140, 103)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(131, 27)
        Me.btnGo.TabIndex = 4
        Me.btnGo.Text = "Profile Blends"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'ProfileBlend
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(348, 150)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.lblStrip)
        Me.Controls.Add(Me.lblSpacing)
        Me.Controls.Add(Me.tbStrip)
        Me.Controls.Add(Me.tbSpacing)
        Me.Name = "ProfileBlend"
        Me.Text = "ProfileBlend"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbSpacing As System.Windows.Forms.TextBox
    Friend WithEvents tbStrip As System.Windows.Forms.TextBox
    Friend WithEvents lblSpacing As System.Windows.Forms.Label
    Friend WithEvents lblStrip As System.Windows.Forms.Label
    Friend WithEvents btnGo As System.Windows.Forms.Button
End Class
