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

    ''' <summary>A colour kept as a Windows COLORREF (ColorTranslator.ToWin32/FromWin32).</summary>
    Public Class RgbColorClass
        Implements IColor
        Public Property RGB() As Integer Implements IColor.RGB
    End Class

    ''' <summary>A point symbol: the map draws it as a plain dot of its colour.</summary>
    Public Class SimpleMarkerSymbolClass
        Implements ISimpleMarkerSymbol
        Public Property Color() As IColor = New RgbColorClass Implements ISimpleMarkerSymbol.Color
    End Class
End Namespace
