' A plain stand-in for ArcMap's ArcObjects (Display): colours, the symbols that layers are drawn
' with, and the screen display's transformation from pixels to map points.
' ArcMap is not rebuilt: this holds only what the add-in calls and what ArcMap does around it.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
        esriSLSDash = 1
        esriSLSDot = 2
        esriSLSDashDot = 3
        esriSLSDashDotDot = 4
        esriSLSNull = 5
        esriSLSInsideFrame = 6
    End Enum

    Public Enum esriLineCapStyle
        esriLCSButt = 0
        esriLCSRound = 1
        esriLCSSquare = 2
    End Enum

    Public Enum esriLineJoinStyle
        esriLJSMiter = 0
        esriLJSRound = 1
        esriLJSBevel = 2
    End Enum

    ''' <summary>
    ''' Only the solid and null fill styles exist in this stub, unlike ArcObjects, whose enumeration
    ''' also has esriSFSHollow (the same value as null) and hatch styles numbered 2 to 7.
    ''' </summary>
    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSNull = 1
    End Enum

    Public Interface IScreenDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

    Public Interface IDisplayTransformation
        Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
    End Interface

    Public Interface IColor
        ''' <summary>Red in the low byte, then green, then blue.</summary>
        Property RGB As Integer
        Property NullColor As Boolean
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Public Class RgbColor
        Implements IRgbColor
        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue
        Public Property NullColor As Boolean Implements IColor.NullColor

        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return Red + Green * 256 + Blue * 65536
            End Get
            Set(ByVal value As Integer)
                Red = value Mod 256
                Green = (value \ 256) Mod 256
                Blue = (value \ 65536) Mod 256
            End Set
        End Property
    End Class

    Public Interface ISymbol
    End Interface

    Public Interface IMarkerSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Size As Double
        Property Angle As Double
        Property XOffset As Double
        Property YOffset As Double
    End Interface

    ''' <summary>
    ''' This stub's simple marker has no OutlineSize, which the ArcObjects interface has beside
    ''' Outline and OutlineColor.
    ''' </summary>
    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
        Property Outline As Boolean
        Property OutlineColor As IColor
    End Interface

    Public Interface ICharacterMarkerSymbol
        Inherits IMarkerSymbol
        Property CharacterIndex As Integer
        ''' <summary>An OLE font.</summary>
        Property Font As Object
    End Interface

    Public Interface IPictureMarkerSymbol
        Inherits IMarkerSymbol
        ''' <summary>An OLE picture.</summary>
        Property Picture As Object
    End Interface

    Public Interface IMultiLayerMarkerSymbol
        Inherits IMarkerSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As IMarkerSymbol
    End Interface

    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    ''' <summary>
    ''' This stub's cartographic line has no MiterLimit, which the ArcObjects interface has beside
    ''' Cap and Join.
    ''' </summary>
    Public Interface ICartographicLineSymbol
        Inherits ILineSymbol
        Property Cap As esriLineCapStyle
        Property Join As esriLineJoinStyle
    End Interface

    Public Interface ILineProperties
        Property Offset As Double
    End Interface

    Public Interface IMultiLayerLineSymbol
        Inherits ILineSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILineSymbol
    End Interface

    Public Interface IFillSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Public Interface ILineFillSymbol
        Inherits IFillSymbol
        Property Angle As Double
        Property Separation As Double
        Property LineSymbol As ILineSymbol
    End Interface

    Public Interface IPictureFillSymbol
        Inherits IFillSymbol
        ''' <summary>An OLE picture.</summary>
        Property Picture As Object
    End Interface

    Public Interface IMultiLayerFillSymbol
        Inherits IFillSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As IFillSymbol
    End Interface

    Public MustInherit Class MarkerSymbolBase
        Implements IMarkerSymbol
        Public Property Color As IColor = New RgbColor Implements IMarkerSymbol.Color
        Public Property Size As Double Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property XOffset As Double Implements IMarkerSymbol.XOffset
        Public Property YOffset As Double Implements IMarkerSymbol.YOffset
    End Class

    Public Class SimpleMarkerSymbol
        Inherits MarkerSymbolBase
        Implements ISimpleMarkerSymbol
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
        Public Property Outline As Boolean Implements ISimpleMarkerSymbol.Outline
        Public Property OutlineColor As IColor = New RgbColor Implements ISimpleMarkerSymbol.OutlineColor
    End Class

    Public Class MultiLayerMarkerSymbol
        Inherits MarkerSymbolBase
        Implements IMultiLayerMarkerSymbol
        Public ReadOnly Layers As New List(Of IMarkerSymbol)

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerMarkerSymbol.LayerCount
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As IMarkerSymbol Implements IMultiLayerMarkerSymbol.Layer
            Get
                Return Layers(index)
            End Get
        End Property
    End Class

    Public MustInherit Class LineSymbolBase
        Implements ILineSymbol
        Public Property Color As IColor = New RgbColor Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
    End Class

    Public Class SimpleLineSymbol
        Inherits LineSymbolBase
        Implements ISimpleLineSymbol
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Public Class CartographicLineSymbol
        Inherits LineSymbolBase
        Implements ICartographicLineSymbol, ILineProperties
        Public Property Cap As esriLineCapStyle Implements ICartographicLineSymbol.Cap
        Public Property Join As esriLineJoinStyle Implements ICartographicLineSymbol.Join
        Public Property Offset As Double Implements ILineProperties.Offset
    End Class

    Public Class MultiLayerLineSymbol
        Inherits LineSymbolBase
        Implements IMultiLayerLineSymbol
        Public ReadOnly Layers As New List(Of ILineSymbol)

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerLineSymbol.LayerCount
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILineSymbol Implements IMultiLayerLineSymbol.Layer
            Get
                Return Layers(index)
            End Get
        End Property
    End Class

    Public MustInherit Class FillSymbolBase
        Implements IFillSymbol
        Public Property Color As IColor = New RgbColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol = New SimpleLineSymbol Implements IFillSymbol.Outline
    End Class

    Public Class SimpleFillSymbol
        Inherits FillSymbolBase
        Implements ISimpleFillSymbol
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    Public Class LineFillSymbol
        Inherits FillSymbolBase
        Implements ILineFillSymbol
        Public Property Angle As Double Implements ILineFillSymbol.Angle
        Public Property Separation As Double Implements ILineFillSymbol.Separation
        Public Property LineSymbol As ILineSymbol = New SimpleLineSymbol Implements ILineFillSymbol.LineSymbol
    End Class

    Public Class MultiLayerFillSymbol
        Inherits FillSymbolBase
        Implements IMultiLayerFillSymbol
        Public ReadOnly Layers As New List(Of IFillSymbol)

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerFillSymbol.LayerCount
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As IFillSymbol Implements IMultiLayerFillSymbol.Layer
            Get
                Return Layers(index)
            End Get
        End Property
    End Class

End Namespace
