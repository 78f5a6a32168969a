' Stand-in for the ArcObjects engine (ESRI.ArcGIS.Display): the screen display's window handle
' and the colour of a layer's point symbol. Not ESRI's code; see README.md.
Namespace ESRI.ArcGIS.Display
    Public Interface IScreenDisplay
        ''' <summary>The map control's window handle.</summary>
        ReadOnly Property hWnd() As Integer
    End Interface

    Public Interface IColor
        ''' <summary>A Windows COLORREF (red in the low byte).</summary>
        Property RGB() As Integer
    End Interface

    Public Interface ISymbol
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits ISymbol
        Property Color() As IColor
    End Interface
End Namespace
