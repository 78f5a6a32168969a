Imports ESRI.ArcGIS.MapControl
Imports ESRI.ArcGIS.TOCControl

Namespace Global.MelreRia.LMS.LMS_Control
    ''' <summary>The control that FrmLMS loads from the command file's &lt;control&gt;.</summary>
    Public Interface IAddControl
        Function getMapControl() As IMapControl2
        Function getTocControl() As ITOCControl2
        Sub setPostion(ByVal x As Integer, ByVal y As Integer)
        Sub setName(ByVal name As String)
        Sub initialize()
    End Interface

    ''' <summary>The TOC on the left, bound to the map control (named "AxMapControl") on the right.</summary>
    Public Class MapTocControl
        Inherits UserControl
        Implements IAddControl

        Private m_map As New AxMapControl
        Private m_toc As New TOCControl

        Public Sub New()
            Dim split As New SplitContainer
            split.Size = New Size(800, 600)
            split.SplitterDistance = 180
            split.Dock = DockStyle.Fill
            split.FixedPanel = FixedPanel.Panel1
            m_toc.Dock = DockStyle.Fill
            m_map.Name = "AxMapControl"
            m_map.Dock = DockStyle.Fill
            split.Panel1.Controls.Add(m_toc)
            split.Panel2.Controls.Add(m_map)
            Controls.Add(split)
            m_toc.SetBuddyControl(m_map)
        End Sub

        Public Function getMapControl() As IMapControl2 Implements IAddControl.getMapControl
            Return m_map
        End Function

        Public Function getTocControl() As ITOCControl2 Implements IAddControl.getTocControl
            Return m_toc
        End Function

        ''' <summary>Places the control at x, y and lets it fill the rest of its parent.</summary>
        Public Sub setPostion(ByVal x As Integer, ByVal y As Integer) Implements IAddControl.setPostion
            Location = New Point(x, y)
            Size = New Size(Parent.ClientSize.Width - x, Parent.ClientSize.Height - y)
            Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        End Sub

        Public Sub setName(ByVal name As String) Implements IAddControl.setName
            Me.Name = name
        End Sub

        ''' <summary>After the data is loaded: the TOC shows the map's layers.</summary>
        Public Sub initialize() Implements IAddControl.initialize
            m_toc.Update()
        End Sub
    End Class
End Namespace
