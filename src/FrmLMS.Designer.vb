<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLMS
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.BottomToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.RightToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.LeftToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.ContentPanel = New System.Windows.Forms.ToolStripContentPanel()
        Me.theToolContainer = New System.Windows.Forms.ToolStripContainer()
        Me.ContextMenutool = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.theStatusBar = New System.Windows.Forms.StatusBar()
        Me.theToolContainer.SuspendLayout()
        Me.SuspendLayout()
        '
        'BottomToolStripPanel
        '
        Me.BottomToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.BottomToolStripPanel.Name = "BottomToolStripPanel"
        Me.BottomToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.BottomToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.BottomToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'RightToolStripPanel
        '
        Me.RightToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.RightToolStripPanel.Name = "RightToolStripPanel"
        Me.RightToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.RightToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.RightToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'LeftToolStripPanel
        '
        Me.LeftToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.LeftToolStripPanel.Name = "LeftToolStripPanel"
        Me.LeftToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.LeftToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.LeftToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'ContentPanel
        '
        Me.ContentPanel.AutoScroll = True
        Me.ContentPanel.Size = New System.Drawing.Size(593, 368)
        '
        'theToolContainer
        '
        Me.theToolContainer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        '
        'theToolContainer.ContentPanel
        '
        Me.theToolContainer.ContentPanel.Size = New System.Drawing.Size(593, 365)
        Me.theToolContainer.Location = New System.Drawing.Point(0, 0)
        Me.theToolContainer.Name = "theToolContainer"
        Me.theToolContainer.Size = New System.Drawing.Size(593, 390)
        Me.theToolContainer.TabIndex = 0
        Me.theToolContainer.Text = "ToolStripContainer1"
        '
        'theToolContainer.TopToolStripPanel
        '
        Me.theToolContainer.TopToolStripPanel.ContextMenuStrip = Me.ContextMenutool
        '
        'ContextMenutool
        '
        Me.ContextMenutool.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
        Me.ContextMenutool.Name = "ContextMenutool"
        Me.ContextMenutool.Size = New System.Drawing.Size(61, 4)
        '
        'theStatusBar
        '
        Me.theStatusBar.Location = New System.Drawing.Point(0, 396)
        Me.theStatusBar.Name = "theStatusBar"
        Me.theStatusBar.Size = New System.Drawing.Size(593, 21)
        Me.theStatusBar.TabIndex = 1
        Me.theStatusBar.Text = "状态栏"
        '
        'FrmLMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(593, 417)
        Me.Controls.Add(Me.theStatusBar)
        Me.Controls.Add(Me.theToolContainer)
        Me.Name = "FrmLMS"
        Me.Text = "FrmLMS_Example"
        Me.theToolContainer.ResumeLayout(False)
        Me.theToolContainer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BottomToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents RightToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents LeftToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents ContentPanel As System.Windows.Forms.ToolStripContentPanel
    Friend WithEvents theToolContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ContextMune As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ContextMenutool As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents theStatusBar As System.Windows.Forms.StatusBar

    Private WithEvents mapcontrol As ESRI.ArcGIS.MapControl.AxMapControl


End Class
