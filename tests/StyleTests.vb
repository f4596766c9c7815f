Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

''' <summary>How Styles.vb turns a layer's renderer symbol into the viewer's style, as overlays send it.</summary>
Public Class StyleTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit constructs the class once for each test, so each test gets its own Harness and Dispose
    ''' removes it.
    ''' </summary>
    Private ReadOnly h As New Harness
    ''' <summary>
    ''' Shared by the tests as the colour of symbols and of outline pens.
    ''' </summary>
    Private ReadOnly orange As New RgbColor With {.RGB = 16744512}

    Public Sub New()
        ' Overlays must be allowed for ReloadOverlays to send the layer styles.
        h.Viewer.AllowOverlays(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        h.Dispose()
    End Sub

    ''' <summary>The viewer's style of the trees layer drawn with this symbol.</summary>
    Private Function Style(ByVal symbol As ISymbol, Optional ByVal transparency As Integer = 0) As String()
        Dim trees As FeatureLayer = h.Layer("trees")
        ' A simple renderer makes symbol the one symbol of the trees layer.
        trees.Renderer = New SimpleRenderer With {.Symbol = symbol}
        trees.Transparency = transparency
        h.Viewer.ReloadOverlays()
        ' The style sent for the trees layer in view 1.
        Return h.Viewer.Layer(1, "trees").Style.ToArray()
    End Function

    <Fact>
    Public Sub SimpleMarkersGiveABodyAndAnOutlineWithTheLayerAlpha()
        ' Colour code 16744512 is hex FF8040: red 64, green 128, blue 255. 40 % transparent is alpha 153.
        Dim marker As New SimpleMarkerSymbol With {.Style = esriSimpleMarkerStyle.esriSMSCircle, .Color = orange, .Outline = True, .Size = 8.5, .Angle = 30, .XOffset = 2, .YOffset = 3}
        ' Body first, then a black outline with the same alpha; size 8.5 comes out as 8 8, angle
        ' 30 as -30, offsets as 2 3.
        Assert.Equal({"Symbol FilledCircle 64 128 255 153 8 8 2 3 -30 1", "Symbol Circle 0 0 0 153 8 8 2 3 -30 1"}, Style(marker, 40))
        marker.Color = New RgbColor With {.NullColor = True}
        ' A null colour drops the body and keeps only the outline; with no transparency alpha is
        ' 255.
        Assert.Equal({"Symbol Circle 0 0 0 255 8 8 2 3 -30 1"}, Style(marker))
        marker.Color = orange
        marker.Style = esriSimpleMarkerStyle.esriSMSDiamond
        ' A diamond is sent as a square, with the angle 15 in place of -30.
        Assert.Equal({"Symbol FilledSquare 64 128 255 255 8 8 2 3 15 1", "Symbol Square 0 0 0 255 8 8 2 3 15 1"}, Style(marker))
        marker.Style = esriSimpleMarkerStyle.esriSMSCross
        ' Cross and X markers give one entry in the marker colour, with no outline entry.
        Assert.Equal({"Symbol Cross 64 128 255 255 8 8 2 3 -30 1"}, Style(marker))
        marker.Style = esriSimpleMarkerStyle.esriSMSX
        Assert.Equal({"Symbol X 64 128 255 255 8 8 2 3 -30 1"}, Style(marker))
    End Sub

    <Fact>
    Public Sub LinesGivePensWithTheirDashCapJoinOffsetAndWidth()
        Dim line As New SimpleLineSymbol With {.Color = orange, .Width = 2}
        ' The pen's dash style is the number of System.Drawing's DashStyle, solid for any other line style
        ' and for cartographic lines.
        Dim dashes As esriSimpleLineStyle() = {esriSimpleLineStyle.esriSLSInsideFrame, esriSimpleLineStyle.esriSLSDash, esriSimpleLineStyle.esriSLSDot, _
                                               esriSimpleLineStyle.esriSLSDashDot, esriSimpleLineStyle.esriSLSDashDotDot}
        For i As Integer = 0 To 4
            line.Style = dashes(i)
            ' InsideFrame gives dash 0, solid; Dash, Dot, DashDot and DashDotDot give 1 to 4; the
            ' width 2 ends the pen.
            Assert.Equal({"Pen 64 128 255 255 Flat 0 " & i & " Flat Flat Miter 2"}, Style(line))
        Next

        Dim cartographic As New CartographicLineSymbol With {.Color = orange, .Width = 3, .Offset = 4}
        For Each capAndJoin As Object() In {({esriLineCapStyle.esriLCSButt, esriLineJoinStyle.esriLJSBevel, "Flat", "Bevel"}), _
                                            ({esriLineCapStyle.esriLCSRound, esriLineJoinStyle.esriLJSRound, "Round", "Round"}), _
                                            ({esriLineCapStyle.esriLCSSquare, esriLineJoinStyle.esriLJSMiter, "Flat", "Miter"})}
            cartographic.Cap = CType(capAndJoin(0), esriLineCapStyle)
            cartographic.Join = CType(capAndJoin(1), esriLineJoinStyle)
            Dim cap As String = CStr(capAndJoin(2))
            ' A square cap comes out as Flat like a butt cap; the offset 4 comes before dash 0 and
            ' the width 3 ends the pen.
            Assert.Equal({String.Join(" ", "Pen 64 128 255 255", cap, "4 0", cap, cap, capAndJoin(3), "3")}, Style(cartographic))
        Next

        Dim multiLayer As New MultiLayerLineSymbol
        multiLayer.Layers.AddRange({cartographic, line})
        ' A multi-layer line gives one pen for each of its layers, in their order.
        Assert.Equal({"Pen 64 128 255 255 Flat 4 0 Flat Flat Miter 3", "Pen 64 128 255 255 Flat 0 4 Flat Flat Miter 2"}, Style(multiLayer))
    End Sub

    <Fact>
    Public Sub FillsGiveTheirOutlinePenThenABrush()
        Dim outline As New SimpleLineSymbol With {.Color = orange, .Width = 1}
        Dim fill As New SimpleFillSymbol With {.Color = New RgbColor With {.Red = 10, .Green = 20, .Blue = 30}, .Outline = outline}
        ' The outline's pen comes first, then the solid brush of the fill colour.
        Assert.Equal({"Pen 64 128 255 255 Flat 0 0 Flat Flat Miter 1", "Brush Solid 10 20 30 255"}, Style(fill))
        fill.Color.NullColor = True
        ' A null fill colour drops the brush and leaves the pen.
        Assert.Equal({"Pen 64 128 255 255 Flat 0 0 Flat Flat Miter 1"}, Style(fill))

        Dim hatch As New LineFillSymbol With {.Outline = outline, .LineSymbol = New SimpleLineSymbol With {.Color = New RgbColor With {.Red = 200}}}
        ' Separation 5 gives the light hatches and 10 the plain ones; 180 hatches like 0, 200
        ' gives BackwardDiagonal and -30 ForwardDiagonal.
        For Each angleAndSeparation As Object() In {({0.0, 5.0, "LightHorizontal"}), ({180.0, 10.0, "Horizontal"}), ({45.0, 5.0, "LightUpwardDiagonal"}), _
                                                    ({200.0, 10.0, "BackwardDiagonal"}), ({90.0, 5.0, "LightVertical"}), ({270.0, 10.0, "Vertical"}), _
                                                    ({135.0, 5.0, "LightDownwardDiagonal"}), ({-30.0, 10.0, "ForwardDiagonal"})}
            hatch.Angle = CDbl(angleAndSeparation(0))
            hatch.Separation = CDbl(angleAndSeparation(1))
            ' The hatch line's colour 200 0 0 with alpha 255 closes the brush.
            Assert.Equal({"Pen 64 128 255 255 Flat 0 0 Flat Flat Miter 1", "Brush Hatch " & CStr(angleAndSeparation(2)) & " -1 -1 -1 255 200 0 0 255"}, Style(hatch))
        Next
    End Sub

End Class
