' Converts the symbology of an ArcGIS feature layer that uses a single-symbol renderer into style
' entries on the viewer object passed as uv, keyed by the layer's name. SetVectorLayerStyle is the
' only public entry point. It clears the layer's existing symbols, pens and brushes, works out one
' opacity value for the layer, and then picks a private Add helper by testing which interfaces the
' renderer's symbol implements. Multi-layer symbols are unpacked, and each sub-symbol goes through
' the same helpers in index order. Fill helpers reuse the line helpers for their outlines, and
' every helper splits ArcGIS colour codes with ColorCodeToRGB.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports System.Drawing.Drawing2D

''' <summary>
''' The module keeps no state of its own. Every routine works only on its arguments and on the
''' viewer it is handed, so the only state shared between calls is the viewer's style store.
''' </summary>
Module Styles

    ''' <summary>
    ''' Rebuilds the viewer style for one layer. The clearing below runs for every layer. A layer
    ''' that is not an IGeoFeatureLayer, or whose renderer is not an ISimpleRenderer, therefore ends
    ''' with an empty style. The same happens when the symbol matches none of the tested kinds.
    ''' </summary>
    Public Sub SetVectorLayerStyle(ByRef uv As Urbex20.UrbexViewer, ByRef layer As ESRI.ArcGIS.Carto.ILayer)
        Dim i As Integer
        Dim layerEffects As ILayerEffects
        ' Opacity on a 0 to 255 scale. A layer without ILayerEffects keeps 255, which is fully
        ' opaque.
        Dim transparency As Integer = 255
        ' Clearing first makes each call replace the layer's style rather than add to entries left
        ' by an earlier call. The layer name is the key for every viewer call in this module.
        uv.ClearSymbolsInLayerStyle(layer.Name, 0, False)
        uv.ClearPensInLayerStyle(layer.Name, 0, False)
        uv.ClearBrushesInLayerStyle(layer.Name, 0, False)

        If TypeOf layer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
            If TypeOf layer Is ESRI.ArcGIS.Carto.IGeoFeatureLayer Then
                Dim geoFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer
                geoFeatureLayer = CType(layer, ESRI.ArcGIS.Carto.IGeoFeatureLayer)
                Dim featureRenderer As ESRI.ArcGIS.Carto.IFeatureRenderer
                If TypeOf layer Is ILayerEffects Then
                    layerEffects = CType(layer, ILayerEffects)
                    ' ArcGIS transparency is a percentage where 100 means invisible, so it is
                    ' inverted and scaled. A layer that is 40% transparent gives (100 - 40) * 255
                    ' / 100 = 153.
                    transparency = CInt((100 - layerEffects.Transparency) * 255 / 100.0)
                End If
                featureRenderer = geoFeatureLayer.Renderer
                If TypeOf featureRenderer Is ESRI.ArcGIS.Carto.ISimpleRenderer Then
                    Dim simpleRenderer As ESRI.ArcGIS.Carto.ISimpleRenderer
                    simpleRenderer = CType(featureRenderer, ESRI.ArcGIS.Carto.ISimpleRenderer)
                    ' The symbol is classified first as marker, line or fill, and only then by its
                    ' concrete kind. Any kind not tested here adds nothing to the style.
                    If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMarkerSymbol Then
                        If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ISimpleMarkerSymbol Then
                            AddSimpleSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ISimpleMarkerSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ICharacterMarkerSymbol Then
                            AddCharacterSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ICharacterMarkerSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IPictureMarkerSymbol Then
                            AddBitmapSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IPictureMarkerSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMultiLayerMarkerSymbol Then
                            ' Each sub-layer of a multi-layer marker is added in index order with
                            ' the layer-wide opacity, so the viewer gets one or more entries per
                            ' supported sub-symbol. Unsupported sub-layers are skipped and the
                            ' rest still go through.
                            For i = 0 To CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerMarkerSymbol).LayerCount - 1
                                Dim simpleMarkerSymbol As ESRI.ArcGIS.Display.IMarkerSymbol
                                simpleMarkerSymbol = CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerMarkerSymbol).Layer(i)
                                If TypeOf simpleMarkerSymbol Is ESRI.ArcGIS.Display.ISimpleMarkerSymbol Then
                                    AddSimpleSymbolInLayerStyle(uv, _
                                        CType(simpleMarkerSymbol, ESRI.ArcGIS.Display.ISimpleMarkerSymbol), _
                                        layer.Name, transparency)
                                ElseIf TypeOf simpleMarkerSymbol Is ESRI.ArcGIS.Display.ICharacterMarkerSymbol Then
                                    AddCharacterSymbolInLayerStyle(uv, _
                                        CType(simpleMarkerSymbol, ESRI.ArcGIS.Display.ICharacterMarkerSymbol), _
                                        layer.Name, transparency)
                                ElseIf TypeOf simpleMarkerSymbol Is ESRI.ArcGIS.Display.IPictureMarkerSymbol Then
                                    AddBitmapSymbolInLayerStyle(uv, _
                                        CType(simpleMarkerSymbol, ESRI.ArcGIS.Display.IPictureMarkerSymbol), _
                                        layer.Name, transparency)
                                End If
                            Next
                        End If
                    ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ILineSymbol Then
                        ' Simple lines map to a pen with only a dash pattern. Cartographic lines
                        ' also carry cap, join and offset.
                        If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                            AddSimpleLineSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.CartographicLineSymbol Then
                            AddCartographicLineSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.CartographicLineSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMultiLayerLineSymbol Then
                            ' Sub-layers of a multi-layer line each become their own pen, added in
                            ' index order.
                            For i = 0 To CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).LayerCount - 1
                                Dim lineSymbol As ESRI.ArcGIS.Display.ILineSymbol
                                lineSymbol = CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).Layer(i)
                                If TypeOf lineSymbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                                    AddSimpleLineSymbolInLayerStyle(uv, _
                                        CType(lineSymbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), _
                                        layer.Name, transparency)
                                ElseIf TypeOf lineSymbol Is ESRI.ArcGIS.Display.ICartographicLineSymbol Then
                                    AddCartographicLineSymbolInLayerStyle(uv, _
                                        CType(lineSymbol, ESRI.ArcGIS.Display.CartographicLineSymbol), _
                                        layer.Name, transparency)
                                End If
                            Next
                        End If
                    ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IFillSymbol Then
                        ' Every fill helper adds outline pens before its brush, so a fill produces
                        ' pens followed by one brush.
                        If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ISimpleFillSymbol Then
                            AddSimpleFillSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ISimpleFillSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ILineFillSymbol Then
                            AddLineFillSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ILineFillSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IPictureFillSymbol Then
                            AddPictureFillSymbolInLayerStyle(uv, _
                                CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IPictureFillSymbol), _
                                layer.Name, transparency)
                        ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMultiLayerFillSymbol Then
                            ' Each sub-layer of a multi-layer fill is handled on its own, so each
                            ' supported sub-layer adds its own outline pens and brush, one after
                            ' another in index order.
                            For i = 0 To CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerFillSymbol).LayerCount - 1
                                Dim fillSymbol As ESRI.ArcGIS.Display.IFillSymbol
                                fillSymbol = CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerFillSymbol).Layer(i)
                                If TypeOf fillSymbol Is ESRI.ArcGIS.Display.ISimpleFillSymbol Then
                                    AddSimpleFillSymbolInLayerStyle(uv, _
                                        CType(fillSymbol, ESRI.ArcGIS.Display.ISimpleFillSymbol), _
                                        layer.Name, transparency)
                                ElseIf TypeOf fillSymbol Is ESRI.ArcGIS.Display.ILineFillSymbol Then
                                    AddLineFillSymbolInLayerStyle(uv, _
                                        CType(fillSymbol, ESRI.ArcGIS.Display.ILineFillSymbol), _
                                        layer.Name, transparency)
                                ElseIf TypeOf fillSymbol Is ESRI.ArcGIS.Display.IPictureFillSymbol Then
                                    AddPictureFillSymbolInLayerStyle(uv, _
                                        CType(fillSymbol, ESRI.ArcGIS.Display.IPictureFillSymbol), _
                                        layer.Name, transparency)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Maps a simple marker onto named shapes in the viewer. The size is used for both width and
    ''' height. CInt rounds the size and offsets to whole numbers using banker's rounding, so 7.5
    ''' becomes 8 and 6.5 becomes 6.
    ''' </summary>
    Private Sub AddSimpleSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.ISimpleMarkerSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim symblue As Integer
        Dim symgreen As Integer
        Dim symred As Integer
        Dim ocblue As Integer
        Dim ocgreen As Integer
        Dim ocred As Integer
        Dim symSize As Integer
        Dim xoff As Integer
        Dim yoff As Integer
        Dim lAngle As Integer
        ' Both colours are split even when one of them is NullColor. The NullColor checks below
        ' decide which colours are actually sent.
        ColorCodeToRGB(symbol.Color.RGB, symred, symgreen, symblue)
        ColorCodeToRGB(symbol.OutlineColor.RGB, ocred, ocgreen, ocblue)
        symSize = CInt(symbol.Size)
        xoff = CInt(symbol.XOffset)
        yoff = CInt(symbol.YOffset)
        ' The angle's sign is flipped before it reaches the viewer, so a marker rotated 30 degrees
        ' is sent as -30.
        lAngle = 0 - CInt(symbol.Angle)
        Select Case symbol.Style
            Case esriSimpleMarkerStyle.esriSMSCircle
                ' With an outline, the filled shape is added first and the outline shape second,
                ' both with the same size, offset and angle. Either one is skipped when its colour
                ' is NullColor.
                If symbol.Outline Then
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "FilledCircle", symred, symgreen, symblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle, 1)
                    End If
                    If Not symbol.OutlineColor.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "Circle", ocred, ocgreen, ocblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle, 1)
                    End If
                Else
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "FilledCircle", symred, symgreen, symblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle, 1)
                    End If
                End If
            ' Cross and X have no filled form, so only the main colour is used and any outline
            ' setting is ignored.
            Case esriSimpleMarkerStyle.esriSMSCross
                If Not symbol.Color.NullColor Then
                    uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                        "Cross", symred, symgreen, symblue, transparency, _
                        symSize, symSize, xoff, yoff, lAngle, 1)
                End If
            ' A diamond is sent as a square turned a further 45 degrees. A diamond at 30 degrees
            ' becomes -30 + 45 = 15.
            Case esriSimpleMarkerStyle.esriSMSDiamond
                If symbol.Outline Then
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "FilledSquare", symred, symgreen, symblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle + 45, 1)
                    End If
                    If Not symbol.OutlineColor.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "Square", ocred, ocgreen, ocblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle + 45, 1)
                    End If
                Else
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "FilledSquare", symred, symgreen, symblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle + 45, 1)
                    End If
                End If
            Case esriSimpleMarkerStyle.esriSMSSquare
                If symbol.Outline Then
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "FilledSquare", symred, symgreen, symblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle, 1)
                    End If
                    If Not symbol.OutlineColor.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "Square", ocred, ocgreen, ocblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle, 1)
                    End If
                Else
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                            "FilledSquare", symred, symgreen, symblue, transparency, _
                            symSize, symSize, xoff, yoff, lAngle, 1)
                    End If
                End If
            ' Marker styles not matched by any case in this Select add no entry.
            Case esriSimpleMarkerStyle.esriSMSX
                If Not symbol.Color.NullColor Then
                    uv.AddSimpleSymbolInLayerStyle(layername, 0, False, _
                        "X", symred, symgreen, symblue, transparency, _
                        symSize, symSize, xoff, yoff, lAngle, 1)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends a character marker as a one-character string plus the font family and style names.
    ''' When the colour is NullColor, nothing is added and no font conversion is attempted.
    ''' </summary>
    Private Sub AddCharacterSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.ICharacterMarkerSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim symblue As Integer
        Dim symgreen As Integer
        Dim symred As Integer
        Dim letter As String
        Dim ftFont As Font
        Dim lAngle As Integer
        ' ChrW treats the glyph index as a UTF-16 code unit and yields a one-character string.
        letter = ChrW(symbol.CharacterIndex)   'convert ascii value in Unicode
        If Not symbol.Color.NullColor Then
            ColorCodeToRGB(symbol.Color.RGB, symred, symgreen, symblue)
            ftFont = AxConverter.GetFontFromIFont(symbol.Font)
            lAngle = 0 - CInt(symbol.Angle)
            ' Font style is sent as the FontStyle flag names, such as "Bold, Italic" for a
            ' combined style. Size and offsets are rounded by CInt.
            uv.AddCharacterSymbolInLayerStyle(layername, 0, False, _
                letter, symred, symgreen, symblue, transparency, _
                ftFont.FontFamily.Name, ftFont.Style.ToString, CInt(symbol.Size), _
                CInt(symbol.XOffset), CInt(symbol.YOffset), lAngle, 1)
        End If
    End Sub

    ''' <summary>
    ''' Writes a picture marker's image to a file in the viewer's cache and refers to it by path.
    ''' Nothing is added when the cache folder is empty or when GetNextCacheFile returns an empty
    ''' name.
    ''' </summary>
    Private Sub AddBitmapSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.IPictureMarkerSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim img As Image
        Dim bmpFilename As Object
        Dim xoff As Integer
        Dim yoff As Integer
        Dim lAngle As Integer
        If uv.CacheFolder <> String.Empty Then
            ' The image is created before the file name is known. The Dispose after the inner If
            ' releases it in both outcomes.
            img = AxConverter.GetPictureFromIPicture(symbol.Picture)
            bmpFilename = uv.GetNextCacheFile
            If bmpFilename <> String.Empty Then
                img.Save(CStr(bmpFilename))
                xoff = CInt(symbol.XOffset)
                yoff = CInt(symbol.YOffset)
                lAngle = 0 - CInt(symbol.Angle)
                ' The bitmap entry takes opacity as a percentage instead of 0 to 255, so the layer
                ' value is scaled back: 153 * 100 / 255 = 60.
                uv.AddBitmapSymbolInLayerStyle(layername, 0, False, CStr(bmpFilename), xoff, yoff, lAngle, _
                    CInt(transparency * 100 / 255.0), 1)
            End If
            img.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Turns a simple line into one pen. A NullColor line adds nothing.
    ''' </summary>
    Private Sub AddSimpleLineSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.ISimpleLineSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim symblue As Integer
        Dim symgreen As Integer
        Dim symred As Integer
        Dim brushdashstyle As DashStyle
        If Not symbol.Color.NullColor Then
            ColorCodeToRGB(symbol.Color.RGB, symred, symgreen, symblue)
            brushdashstyle = DashStyle.Solid
            ' Only the four dash patterns are mapped. Any other style, such as a null or
            ' inside-frame line, keeps the Solid default.
            Select Case symbol.Style
                Case esriSimpleLineStyle.esriSLSDash
                    brushdashstyle = DashStyle.Dash
                Case esriSimpleLineStyle.esriSLSDashDot
                    brushdashstyle = DashStyle.DashDot
                Case esriSimpleLineStyle.esriSLSDashDotDot
                    brushdashstyle = DashStyle.DashDotDot
                Case esriSimpleLineStyle.esriSLSDot
                    brushdashstyle = DashStyle.Dot
            End Select
            ' The dash style is passed as its numeric enum value in string form, so Dash is sent
            ' as "1" and Solid as "0". Caps are fixed at Flat, the join at Miter and the offset at
            ' 0. CInt rounds the width, so 1.5 becomes 2 and 2.5 also becomes 2.
            uv.AddPenInLayerStyle(layername, 0, False, _
                symred, symgreen, symblue, transparency, _
                "Flat", 0, CStr(CType(brushdashstyle, Integer)), "Flat", "Flat", "Miter", CInt(symbol.Width))
        End If
    End Sub

    ''' <summary>
    ''' Turns a cartographic line into one pen that carries its cap, join, offset and width. The
    ''' dash style stays Solid, because nothing here reads a dash pattern from the symbol.
    ''' </summary>
    Private Sub AddCartographicLineSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.CartographicLineSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim symblue As Integer
        Dim symgreen As Integer
        Dim symred As Integer
        Dim brushdashstyle As DashStyle
        Dim brushdashcap As DashCap
        Dim brushlinejoin As System.Drawing.Drawing2D.LineJoin
        ' Colour, cap, join and width are read through ICartographicLineSymbol, and the offset
        ' through ILineProperties, each by casting the same object.
        If Not CType(symbol, ICartographicLineSymbol).Color.NullColor Then
            ColorCodeToRGB(CType(symbol, ICartographicLineSymbol).Color.RGB, symred, symgreen, symblue)
            brushdashcap = DashCap.Flat
            ' Butt and square caps both become Flat, and round becomes Round. The resulting name,
            ' "Flat" or "Round", is used for the start cap, the end cap and the dash cap.
            Select Case CType(symbol, ICartographicLineSymbol).Cap
                Case esriLineCapStyle.esriLCSButt
                    brushdashcap = DashCap.Flat
                Case esriLineCapStyle.esriLCSRound
                    brushdashcap = DashCap.Round
                Case esriLineCapStyle.esriLCSSquare
                    brushdashcap = DashCap.Flat
            End Select
            brushdashstyle = DashStyle.Solid
            brushlinejoin = System.Drawing.Drawing2D.LineJoin.Miter
            ' The join is sent by its enum name, for example "Bevel". Any join not listed keeps
            ' Miter.
            Select Case CType(symbol, ICartographicLineSymbol).Join
                Case esriLineJoinStyle.esriLJSBevel
                    brushlinejoin = System.Drawing.Drawing2D.LineJoin.Bevel
                Case esriLineJoinStyle.esriLJSMiter
                    brushlinejoin = System.Drawing.Drawing2D.LineJoin.Miter
                Case esriLineJoinStyle.esriLJSRound
                    brushlinejoin = System.Drawing.Drawing2D.LineJoin.Round
            End Select
            uv.AddPenInLayerStyle(layername, 0, False, symred, symgreen, symblue, _
                transparency, brushdashcap.ToString, CInt(CType(symbol, ILineProperties).Offset), _
                CStr(CType(brushdashstyle, Integer)), brushdashcap.ToString, brushdashcap.ToString, _
                brushlinejoin.ToString, CInt(CType(symbol, ICartographicLineSymbol).Width))
        End If
    End Sub

    ''' <summary>
    ''' Turns a simple fill into its outline pens followed by one solid brush. The outline goes
    ''' through the same line helpers as line layers, including each sub-layer of a multi-layer
    ''' outline. An outline of any other kind adds no pen.
    ''' </summary>
    Private Sub AddSimpleFillSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.ISimpleFillSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim i As Integer
        Dim lineSymbol As ILineSymbol
        Dim layerSymbol As ILineSymbol
        Dim simpleLineSymbol As ISimpleLineSymbol
        Dim cartographicLineSymbol As CartographicLineSymbol
        Dim symblue As Integer
        Dim symgreen As Integer
        Dim symred As Integer
        ' The fill colour is split before the outline is handled, but it is only used if the
        ' NullColor check at the end passes.
        ColorCodeToRGB(symbol.Color.RGB, symred, symgreen, symblue)
        lineSymbol = symbol.Outline
        If TypeOf lineSymbol Is ISimpleLineSymbol Then
            simpleLineSymbol = CType(lineSymbol, ISimpleLineSymbol)
            AddSimpleLineSymbolInLayerStyle(uv, simpleLineSymbol, _
                layername, transparency)
        ElseIf TypeOf lineSymbol Is CartographicLineSymbol Then
            cartographicLineSymbol = CType(lineSymbol, CartographicLineSymbol)
            AddCartographicLineSymbolInLayerStyle(uv, cartographicLineSymbol, _
                layername, transparency)
        ElseIf TypeOf lineSymbol Is IMultiLayerLineSymbol Then
            For i = 0 To CType(lineSymbol, IMultiLayerLineSymbol).LayerCount - 1
                layerSymbol = CType(lineSymbol, IMultiLayerLineSymbol).Layer(i)
                If TypeOf layerSymbol Is ISimpleLineSymbol Then
                    simpleLineSymbol = CType(layerSymbol, ISimpleLineSymbol)
                    AddSimpleLineSymbolInLayerStyle(uv, simpleLineSymbol, _
                        layername, transparency)
                ElseIf TypeOf layerSymbol Is ICartographicLineSymbol Then
                    cartographicLineSymbol = CType(layerSymbol, CartographicLineSymbol)
                    AddCartographicLineSymbolInLayerStyle(uv, cartographicLineSymbol, _
                        layername, transparency)
                End If
            Next
        End If
        ' The brush is added after the pens, and only when the fill colour is not NullColor, so a
        ' hollow fill yields outline pens alone.
        If Not symbol.Color.NullColor Then
            uv.AddSolidBrushInLayerStyle(layername, 0, False, symred, symgreen, symblue, transparency)
        End If
    End Sub

    ''' <summary>
    ''' Approximates a line fill with one GDI+ hatch pattern chosen from the line angle and spacing,
    ''' plus pens for the fill's outline.
    ''' </summary>
    Private Sub AddLineFillSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.ILineFillSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim brushhatchstyle As System.Drawing.Drawing2D.HatchStyle
        Dim angle As Double
        Dim i As Integer
        Dim symblue As Integer
        Dim symgreen As Integer
        Dim symred As Integer
        Dim lineSymbol As ILineSymbol
        Dim layerSymbol As ILineSymbol
        Dim simpleLineSymbol As ISimpleLineSymbol
        Dim cartographicLineSymbol As CartographicLineSymbol
        ' Vertical is the fallback when no angle band below matches.
        brushhatchstyle = HatchStyle.Vertical
        angle = symbol.Angle
        ' A negative angle is shifted once into the 0 to 360 range, so -45 becomes 315. An angle
        ' still outside that range, such as 400 or -400, matches no band and keeps the Vertical
        ' fallback.
        If angle < 0.0 Then
            angle += 360.0
        End If
        ' The bands are exact matches on the Double angle. 0, 180 and 360 count as horizontal and
        ' 90 and 270 as vertical. Angles strictly between them fall into the diagonal bands, so
        ' 89.9 is treated as diagonal. For example, 45 with separation 5 gives
        ' LightUpwardDiagonal, while separation 12 gives BackwardDiagonal.
        If angle = 0 OrElse angle = 180 OrElse angle = 360 Then
            ' A separation below 10 picks the light variant of each pattern, and 10 or more picks
            ' the heavier one.
            If symbol.Separation < 10 Then
                brushhatchstyle = HatchStyle.LightHorizontal
            Else
                brushhatchstyle = HatchStyle.Horizontal
            End If
        ElseIf (angle > 0 AndAlso angle < 90) OrElse _
            (angle > 180 AndAlso angle < 270) Then
            If symbol.Separation < 10 Then
                brushhatchstyle = HatchStyle.LightUpwardDiagonal
            Else
                brushhatchstyle = HatchStyle.BackwardDiagonal
            End If
        ElseIf angle = 90 OrElse angle = 270 Then
            If symbol.Separation < 10 Then
                brushhatchstyle = HatchStyle.LightVertical
            Else
                brushhatchstyle = HatchStyle.Vertical
            End If
        ElseIf (angle > 90 AndAlso angle < 180) OrElse _
            (angle > 270 AndAlso angle < 360) Then
            ' Angles from 90 to 180 and from 270 to 360 (exclusive) fall here, so 315 with
            ' separation 12 gives ForwardDiagonal.
            If symbol.Separation < 10 Then
                brushhatchstyle = HatchStyle.LightDownwardDiagonal
            Else
                brushhatchstyle = HatchStyle.ForwardDiagonal
            End If
        End If
        ' The hatch colour comes from the fill's line symbol, because a line fill has no separate
        ' fill colour of its own.
        ColorCodeToRGB(symbol.LineSymbol.Color.RGB, symred, symgreen, symblue)
        lineSymbol = symbol.Outline
        If TypeOf lineSymbol Is ISimpleLineSymbol Then
            simpleLineSymbol = CType(lineSymbol, ISimpleLineSymbol)
            AddSimpleLineSymbolInLayerStyle(uv, simpleLineSymbol, _
                layername, transparency)
        ElseIf TypeOf lineSymbol Is CartographicLineSymbol Then
            cartographicLineSymbol = CType(lineSymbol, CartographicLineSymbol)
            AddCartographicLineSymbolInLayerStyle(uv, cartographicLineSymbol, _
                layername, transparency)
        ElseIf TypeOf lineSymbol Is IMultiLayerLineSymbol Then
            For i = 0 To CType(lineSymbol, IMultiLayerLineSymbol).LayerCount - 1
                layerSymbol = CType(lineSymbol, IMultiLayerLineSymbol).Layer(i)
                If TypeOf layerSymbol Is ISimpleLineSymbol Then
                    simpleLineSymbol = CType(layerSymbol, ISimpleLineSymbol)
                    AddSimpleLineSymbolInLayerStyle(uv, simpleLineSymbol, _
                        layername, transparency)
                ElseIf TypeOf layerSymbol Is ICartographicLineSymbol Then
                    cartographicLineSymbol = CType(layerSymbol, CartographicLineSymbol)
                    AddCartographicLineSymbolInLayerStyle(uv, cartographicLineSymbol, _
                        layername, transparency)
                End If
            Next
        End If
        ' The hatch brush is added after the outline pens, and only when the line colour is not
        ' NullColor. The hatch is passed by enum name, such as "LightUpwardDiagonal". A -1 triple
        ' with the layer opacity precedes the line colour, which is sent with the same opacity.
        If Not symbol.LineSymbol.Color.NullColor Then
            uv.AddHatchBrushInLayerStyle(layername, 0, False, _
                brushhatchstyle.ToString, -1, -1, -1, transparency, _
                symred, symgreen, symblue, transparency)
        End If
    End Sub

    ''' <summary>
    ''' Turns a picture fill into outline pens followed by a texture brush that names a cached image
    ''' file.
    ''' </summary>
    Private Sub AddPictureFillSymbolInLayerStyle( _
        ByRef uv As Urbex20.UrbexViewer, _
        ByRef symbol As ESRI.ArcGIS.Display.IPictureFillSymbol, _
        ByVal layername As String, ByVal transparency As Integer)
        Dim lineSymbol As ILineSymbol
        Dim layerSymbol As ILineSymbol
        Dim simpleLineSymbol As ISimpleLineSymbol
        Dim cartographicLineSymbol As CartographicLineSymbol
        Dim i As Integer
        Dim img As Image
        Dim bmpFilename As Object
        ' Without a cache folder or a cache file name the picture fill adds neither its texture
        ' nor its outline.
        If uv.CacheFolder <> String.Empty Then
            img = AxConverter.GetPictureFromIPicture(symbol.Picture)
            bmpFilename = uv.GetNextCacheFile
            ' An empty cache file name still releases the image before leaving, so no pens or
            ' brush are added.
            If bmpFilename = String.Empty Then
                img.Dispose()
                Exit Sub
            End If
            ' The image is saved and released before any pens are added, so the file exists by the
            ' time the texture brush names it.
            img.Save(CStr(bmpFilename))
            img.Dispose()
            ' The outline handling here matches the other fill helpers: simple, cartographic and
            ' multi-layer outlines each add pens, and other kinds add none.
            lineSymbol = symbol.Outline
            If TypeOf lineSymbol Is ISimpleLineSymbol Then
                simpleLineSymbol = CType(lineSymbol, ISimpleLineSymbol)
                AddSimpleLineSymbolInLayerStyle(uv, simpleLineSymbol, _
                    layername, transparency)
            ElseIf TypeOf lineSymbol Is CartographicLineSymbol Then
                cartographicLineSymbol = CType(lineSymbol, CartographicLineSymbol)
                AddCartographicLineSymbolInLayerStyle(uv, cartographicLineSymbol, _
                    layername, transparency)
            ElseIf TypeOf lineSymbol Is IMultiLayerLineSymbol Then
                For i = 0 To CType(lineSymbol, IMultiLayerLineSymbol).LayerCount - 1
                    layerSymbol = CType(lineSymbol, IMultiLayerLineSymbol).Layer(i)
                    If TypeOf layerSymbol Is ISimpleLineSymbol Then
                        simpleLineSymbol = CType(layerSymbol, ISimpleLineSymbol)
                        AddSimpleLineSymbolInLayerStyle(uv, simpleLineSymbol, _
                            layername, transparency)
                    ElseIf TypeOf layerSymbol Is ICartographicLineSymbol Then
                        cartographicLineSymbol = CType(layerSymbol, CartographicLineSymbol)
                        AddCartographicLineSymbolInLayerStyle(uv, cartographicLineSymbol, _
                            layername, transparency)
                    End If
                Next
            End If
            ' The texture brush is added last, after the outline pens. It has no colour or opacity
            ' argument, so the layer transparency does not reach it.
            uv.AddTextureBrushInLayerStyle(layername, 0, False, CStr(bmpFilename))
        End If
    End Sub

    'lColorCode: color of a feature style
    'return R, G and B components
    Private Sub ColorCodeToRGB(ByVal lColorCode As Integer, ByRef iRed As Integer, ByRef iGreen As Integer, ByRef iBlue As Integer)
        ' ArcGIS colour codes hold red in the lowest byte, then green, then blue. Each step takes
        ' the low byte with Mod 256 and then drops it with integer division by 256. For example,
        ' 16744512 (hex FF8040) gives red 64, green 128 and blue 255.
        Dim l As Integer
        l = lColorCode
        iRed = l Mod 256
        l = l \ 256
        iGreen = l Mod 256
        l = l \ 256
        ' The final Mod 256 discards any bits above the blue byte.
        iBlue = l Mod 256
    End Sub

End Module
