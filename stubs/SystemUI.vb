' Stand-in for the ArcObjects engine (ESRI.ArcGIS.SystemUI): the command and tool interfaces.
' Not ESRI's code; see README.md.
Namespace ESRI.ArcGIS.SystemUI
    Public Interface ICommand
        ReadOnly Property Bitmap() As Integer
        ReadOnly Property Caption() As String
        ReadOnly Property Checked() As Boolean
        ReadOnly Property Enabled() As Boolean
        ReadOnly Property Tooltip() As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
    End Interface

    ''' <summary>The map control hands its mouse events to its current tool.</summary>
    Public Interface ITool
        Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
    End Interface
End Namespace
