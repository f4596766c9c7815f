' A plain stand-in for ArcMap's ArcObjects (Carto): the map, its view, its graphics and its layers.
' ArcMap is not rebuilt: this holds only what the add-in calls and what ArcMap does around it.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Public Enum esriViewDrawPhase
        esriViewGeography = 2
        esriViewGraphics = 8
    End Enum

    Public Interface IMaps
        ReadOnly Property Count As Integer
    End Interface

    Public Interface IMap
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IActiveView
        ReadOnly Property ScreenDisplay As IScreenDisplay
        ReadOnly Property GraphicsContainer As IGraphicsContainer
        Property Extent As IEnvelope
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
        Sub Refresh()
    End Interface

    Public Interface IActiveViewEvents_Event
        Event ViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Sub AddElement(ByVal element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal element As IElement)
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface IFillShapeElement
        Property Symbol As IFillSymbol
    End Interface

    Public Interface IMarkerElement
        Property Symbol As IMarkerSymbol
    End Interface

    Public MustInherit Class Element
        Implements IElement, IElementProperties
        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Name As String Implements IElementProperties.Name
    End Class

    Public Class PolygonElement
        Inherits Element
        Implements IFillShapeElement
        Public Property Symbol As IFillSymbol Implements IFillShapeElement.Symbol
    End Class

    Public Class MarkerElement
        Inherits Element
        Implements IMarkerElement
        Public Property Symbol As IMarkerSymbol Implements IMarkerElement.Symbol
    End Class

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        ReadOnly Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface

    Public Interface ILayerEffects
        ''' <summary>A percentage: 0 is opaque.</summary>
        Property Transparency As Integer
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface ISimpleRenderer
        Inherits IFeatureRenderer
        Property Symbol As ISymbol
    End Interface

    Public Class SimpleRenderer
        Implements ISimpleRenderer
        Public Property Symbol As ISymbol Implements ISimpleRenderer.Symbol
    End Class

    ''' <summary>A layer of one shapefile, as ArcMap adds it: visible, with a simple renderer.</summary>
    Public Class FeatureLayer
        Implements IGeoFeatureLayer, ILayerEffects, IFeatureSelection
        Private ReadOnly m_featureClass As FeatureClass

        Public Sub New(ByVal featureClass As FeatureClass, ByVal name As String)
            m_featureClass = featureClass
            Me.Name = name
            SelectionSet = New SelectionSet(featureClass)
            Dim renderer As New SimpleRenderer
            ' Every new layer gets this one colour, whereas layers that ArcMap adds get a randomly
            ' chosen colour.
            Dim color As New RgbColor With {.Red = 70, .Green = 130, .Blue = 180}
            Select Case featureClass.ShapeType
                Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                    renderer.Symbol = New SimpleMarkerSymbol With {.Color = color, .Size = 6}
                Case esriGeometryType.esriGeometryPolyline
                    renderer.Symbol = New SimpleLineSymbol With {.Color = color}
                Case Else
                    renderer.Symbol = New SimpleFillSymbol With {.Color = color}
            End Select
            Me.Renderer = renderer
        End Sub

        ''' <summary>A layer named after the shapefile.</summary>
        Public Shared Function Open(ByVal path As String) As FeatureLayer
            Return New FeatureLayer(Geodatabase.FeatureClass.Open(path), IO.Path.GetFileNameWithoutExtension(path))
        End Function

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
        Public Property Transparency As Integer Implements ILayerEffects.Transparency
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                ' Always True in this stub; in ArcObjects a layer whose data source cannot be
                ' reached reports False.
                Return True
            End Get
        End Property

        Public ReadOnly Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_featureClass
            End Get
        End Property
    End Class

    Public Class GroupLayer
        Implements IGroupLayer, ICompositeLayer
        Public ReadOnly Layers As New List(Of ILayer)

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return Layers(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The map and its view: layers, graphic elements, and an extent shown in a view of
    ''' ViewSize pixels. It has the first layer's spatial reference, and none without a layer.
    ''' </summary>
    Public Class Map
        Implements IMap, IActiveView, IGraphicsContainer, IActiveViewEvents_Event, IScreenDisplay, IDisplayTransformation
        Public ViewSize As New Size(800, 600)
        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_elements As New List(Of IElement)
        Private m_next As Integer
        Private m_extent As New Envelope

        Public Event ViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveViewEvents_Event.ViewRefreshed

        ''' <summary>Adds a layer; the view's extent becomes the full extent of the map's layers.</summary>
        Public Sub AddLayer(ByVal layer As ILayer)
            m_layers.Add(layer)
            Dim first As Boolean = True
            For Each featureLayer As FeatureLayer In m_layers.OfType(Of FeatureLayer)()
                Dim layerExtent As IEnvelope = CType(featureLayer.FeatureClass, FeatureClass).Extent
                If first Then
                    m_extent.PutCoords(layerExtent.XMin, layerExtent.YMin, layerExtent.XMax, layerExtent.YMax)
                Else
                    m_extent.PutCoords(Math.Min(m_extent.XMin, layerExtent.XMin), Math.Min(m_extent.YMin, layerExtent.YMin), _
                                       Math.Max(m_extent.XMax, layerExtent.XMax), Math.Max(m_extent.YMax, layerExtent.YMax))
                End If
                first = False
            Next
        End Sub

        ''' <summary>Empties the map of layers and graphics, as a new document does.</summary>
        Public Sub Clear()
            m_layers.Clear()
            m_elements.Clear()
        End Sub

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
            Get
                Dim first As FeatureLayer = m_layers.OfType(Of FeatureLayer)().FirstOrDefault()
                If first Is Nothing Then Return Nothing
                Return CType(first.FeatureClass, FeatureClass).SpatialReference
            End Get
        End Property

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A pixel of the view to map coordinates. Pixel rows grow downward.</summary>
        Public Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim point As New Point With {.SpatialReference = SpatialReference}
            ' x and y are scaled separately to the view's width and height, so any extent shape
            ' fills the view; ArcMap keeps one scale for both axes.
            point.PutCoords(m_extent.XMin + x * (m_extent.XMax - m_extent.XMin) / ViewSize.Width, _
                            m_extent.YMax - y * (m_extent.YMax - m_extent.YMin) / ViewSize.Height)
            Return point
        End Function

        Public ReadOnly Property GraphicsContainer As IGraphicsContainer Implements IActiveView.GraphicsContainer
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A copy of the view's extent; setting it copies the corners in.</summary>
        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Dim copy As New Envelope
                copy.PutCoords(m_extent.XMin, m_extent.YMin, m_extent.XMax, m_extent.YMax)
                Return copy
            End Get
            Set(ByVal value As IEnvelope)
                m_extent.PutCoords(value.XMin, value.YMin, value.XMax, value.YMax)
            End Set
        End Property

        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            RaiseEvent ViewRefreshed(Me, phase, data, envelope)
        End Sub

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent ViewRefreshed(Me, esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_next = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_next >= m_elements.Count Then Return Nothing
            m_next += 1
            Return m_elements(m_next - 1)
        End Function

        Public Sub AddElement(ByVal element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(element)
        End Sub

        ''' <summary>Deleting an element already walked past keeps the walk on the next one.</summary>
        Public Sub DeleteElement(ByVal element As IElement) Implements IGraphicsContainer.DeleteElement
            Dim index As Integer = m_elements.IndexOf(element)
            If index < 0 Then Return
            m_elements.RemoveAt(index)
            If index < m_next Then m_next -= 1
        End Sub
    End Class

End Namespace
