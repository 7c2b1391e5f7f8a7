<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormGameChooser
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LB_GameList = New System.Windows.Forms.ListBox()
        Me.CMS = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.StartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.PropertyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Btn_Load = New System.Windows.Forms.Button()
        Me.Btn_Exit = New System.Windows.Forms.Button()
        Me.Btn_About = New System.Windows.Forms.Button()
        Me.Btn_ViewLog = New System.Windows.Forms.Button()
        Me.PB_Progress = New System.Windows.Forms.ProgressBar()
        Me.CMS.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(149, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Games installed on the system"
        '
        'LB_GameList
        '
        Me.LB_GameList.ContextMenuStrip = Me.CMS
        Me.LB_GameList.FormattingEnabled = True
        Me.LB_GameList.Location = New System.Drawing.Point(19, 32)
        Me.LB_GameList.Name = "LB_GameList"
        Me.LB_GameList.Size = New System.Drawing.Size(247, 251)
        Me.LB_GameList.TabIndex = 1
        '
        'CMS
        '
        Me.CMS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartToolStripMenuItem, Me.DeleteToolStripMenuItem, Me.ToolStripMenuItem1, Me.PropertyToolStripMenuItem})
        Me.CMS.Name = "CMS"
        Me.CMS.Size = New System.Drawing.Size(120, 76)
        '
        'StartToolStripMenuItem
        '
        Me.StartToolStripMenuItem.Name = "StartToolStripMenuItem"
        Me.StartToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.StartToolStripMenuItem.Text = "&Start"
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.DeleteToolStripMenuItem.Text = "&Delete"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(116, 6)
        '
        'PropertyToolStripMenuItem
        '
        Me.PropertyToolStripMenuItem.Name = "PropertyToolStripMenuItem"
        Me.PropertyToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.PropertyToolStripMenuItem.Text = "&Property"
        '
        'Btn_Load
        '
        Me.Btn_Load.Location = New System.Drawing.Point(284, 32)
        Me.Btn_Load.Name = "Btn_Load"
        Me.Btn_Load.Size = New System.Drawing.Size(166, 25)
        Me.Btn_Load.TabIndex = 2
        Me.Btn_Load.Text = "&Load"
        Me.Btn_Load.UseVisualStyleBackColor = True
        '
        'Btn_Exit
        '
        Me.Btn_Exit.Location = New System.Drawing.Point(284, 95)
        Me.Btn_Exit.Name = "Btn_Exit"
        Me.Btn_Exit.Size = New System.Drawing.Size(166, 25)
        Me.Btn_Exit.TabIndex = 3
        Me.Btn_Exit.Text = "&Exit"
        Me.Btn_Exit.UseVisualStyleBackColor = True
        '
        'Btn_About
        '
        Me.Btn_About.Location = New System.Drawing.Point(284, 158)
        Me.Btn_About.Name = "Btn_About"
        Me.Btn_About.Size = New System.Drawing.Size(166, 25)
        Me.Btn_About.TabIndex = 4
        Me.Btn_About.Text = "&About"
        Me.Btn_About.UseVisualStyleBackColor = True
        '
        'Btn_ViewLog
        '
        Me.Btn_ViewLog.Location = New System.Drawing.Point(284, 213)
        Me.Btn_ViewLog.Name = "Btn_ViewLog"
        Me.Btn_ViewLog.Size = New System.Drawing.Size(166, 25)
        Me.Btn_ViewLog.TabIndex = 5
        Me.Btn_ViewLog.Text = "View Log"
        Me.Btn_ViewLog.UseVisualStyleBackColor = True
        '
        'PB_Progress
        '
        Me.PB_Progress.Location = New System.Drawing.Point(284, 264)
        Me.PB_Progress.Name = "PB_Progress"
        Me.PB_Progress.Size = New System.Drawing.Size(166, 19)
        Me.PB_Progress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.PB_Progress.TabIndex = 6
        Me.PB_Progress.Visible = False
        '
        'FormGameChooser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 303)
        Me.Controls.Add(Me.PB_Progress)
        Me.Controls.Add(Me.Btn_ViewLog)
        Me.Controls.Add(Me.Btn_About)
        Me.Controls.Add(Me.Btn_Exit)
        Me.Controls.Add(Me.Btn_Load)
        Me.Controls.Add(Me.LB_GameList)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.Name = "FormGameChooser"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Galgame Player"
        Me.CMS.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LB_GameList As System.Windows.Forms.ListBox
    Friend WithEvents Btn_Load As System.Windows.Forms.Button
    Friend WithEvents Btn_Exit As System.Windows.Forms.Button
    Friend WithEvents Btn_About As System.Windows.Forms.Button
    Friend WithEvents Btn_ViewLog As System.Windows.Forms.Button
    Friend WithEvents CMS As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents StartToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PropertyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PB_Progress As System.Windows.Forms.ProgressBar
End Class
