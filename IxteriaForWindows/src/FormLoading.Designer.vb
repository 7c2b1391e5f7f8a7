<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLoading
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
        Me.Label_Product = New System.Windows.Forms.Label()
        Me.PB_Loading = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'Label_Product
        '
        Me.Label_Product.AutoSize = True
        Me.Label_Product.Location = New System.Drawing.Point(16, 16)
        Me.Label_Product.Name = "Label_Product"
        Me.Label_Product.Size = New System.Drawing.Size(0, 13)
        Me.Label_Product.TabIndex = 0
        '
        'PB_Loading
        '
        Me.PB_Loading.Location = New System.Drawing.Point(19, 48)
        Me.PB_Loading.Name = "PB_Loading"
        Me.PB_Loading.Size = New System.Drawing.Size(262, 19)
        Me.PB_Loading.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.PB_Loading.TabIndex = 1
        '
        'FormLoading
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 86)
        Me.Controls.Add(Me.PB_Loading)
        Me.Controls.Add(Me.Label_Product)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLoading"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Galgame Player"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label_Product As System.Windows.Forms.Label
    Friend WithEvents PB_Loading As System.Windows.Forms.ProgressBar
End Class
