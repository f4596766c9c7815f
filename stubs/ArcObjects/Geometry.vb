' A plain stand-in for ArcMap's ArcObjects (Geometry): points, multipoints, polylines, polygons
' with their rings, envelopes and spatial references. Project is plain here: a geometry takes the
' new spatial reference without moving its coordinates.
' ArcMap is not rebuilt: this holds only what the add-in calls and what ArcMap does around it.
Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryRing = 11
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name As String
    End Interface

    Public Interface IGeometry
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
        ReadOnly Property GeometryType As esriGeometryType
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Sub PutCoords(ByVal x As Double, ByVal y As Double)
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal index As Integer) As IPoint
    End Interface

    Public Interface IPointCollection4
        Inherits IPointCollection, IGeometry
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IPolyline
        Inherits IGeometry
    End Interface

    Public Interface IRing
        Inherits IGeometry
    End Interface

    Public Interface IGeometryBag
    End Interface

    Public Interface IEnumGeometry
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon
        ReadOnly Property ExteriorRingBag As IGeometryBag
        ReadOnly Property InteriorRingBag(ByVal exteriorRing As IRing) As IGeometryBag
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        ReadOnly Property XMin As Double
        ReadOnly Property YMin As Double
        ReadOnly Property XMax As Double
        ReadOnly Property YMax As Double
        Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
        Sub CenterAt(ByVal p As IPoint)
    End Interface

    Public Structure WKSPoint
        Public X As Double
        Public Y As Double
    End Structure

    Public Interface IGeometryBridge2
        Sub SetWKSPoints(ByVal pointCollection As IPointCollection4, ByRef points As WKSPoint())
    End Interface

    Public Class CoordinateSystem
        Implements ISpatialReference
        Private ReadOnly m_name As String

        Public Sub New(ByVal name As String)
            m_name = name
        End Sub

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return m_name
            End Get
        End Property
    End Class

    Public MustInherit Class GeometryBase
        Implements IGeometry
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint
        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub PutCoords(ByVal x As Double, ByVal y As Double) Implements IPoint.PutCoords
            Me.X = x
            Me.Y = y
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property
    End Class

    ''' <summary>A geometry made of a list of points.</summary>
    Public MustInherit Class PointCollection
        Inherits GeometryBase
        Implements IPointCollection
        Public ReadOnly Points As List(Of IPoint)

        Protected Sub New(ByVal points As IEnumerable(Of IPoint))
            Me.Points = points.ToList()
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points(index)
            End Get
        End Property
    End Class

    Public Class Multipoint
        Inherits PointCollection
        Implements IMultipoint

        Public Sub New(ByVal points As IEnumerable(Of IPoint))
            MyBase.New(points)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
    End Class

    Public Class Polyline
        Inherits PointCollection
        Implements IPolyline

        Public Sub New(ByVal points As IEnumerable(Of IPoint))
            MyBase.New(points)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
    End Class

    ''' <summary>A closed ring; an exterior ring holds its interior rings (holes).</summary>
    Public Class Ring
        Inherits PointCollection
        Implements IRing
        Public ReadOnly Holes As New List(Of Ring)

        Public Sub New(ByVal points As IEnumerable(Of IPoint))
            MyBase.New(points)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property
    End Class

    ''' <summary>A polygon of exterior rings, each with its holes. Its points are all the rings' points.</summary>
    Public Class Polygon
        Inherits GeometryBase
        Implements IPolygon4, IPointCollection4
        Public ReadOnly Rings As New List(Of Ring)

        Private ReadOnly Property AllPoints As List(Of IPoint)
            Get
                Return Rings.SelectMany(Function(r) r.Points.Concat(r.Holes.SelectMany(Function(h) h.Points))).ToList()
            End Get
        End Property

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return AllPoints.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return AllPoints(index)
            End Get
        End Property

        Public ReadOnly Property ExteriorRingBag As IGeometryBag Implements IPolygon4.ExteriorRingBag
            Get
                Return New GeometryBag(Rings)
            End Get
        End Property

        Public ReadOnly Property InteriorRingBag(ByVal exteriorRing As IRing) As IGeometryBag Implements IPolygon4.InteriorRingBag
            Get
                Return New GeometryBag(CType(exteriorRing, Ring).Holes)
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property
    End Class

    Public Class GeometryBag
        Implements IGeometryBag, IEnumGeometry
        Private ReadOnly m_geometries As List(Of IGeometry)
        Private m_next As Integer

        Public Sub New(ByVal geometries As IEnumerable(Of IGeometry))
            m_geometries = geometries.ToList()
        End Sub

        Public Sub Reset() Implements IEnumGeometry.Reset
            m_next = 0
        End Sub

        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If m_next >= m_geometries.Count Then Return Nothing
            m_next += 1
            Return m_geometries(m_next - 1)
        End Function
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope
        Private m_xMin, m_yMin, m_xMax, m_yMax As Double

        Public Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) Implements IEnvelope.PutCoords
            m_xMin = xMin
            m_yMin = yMin
            m_xMax = xMax
            m_yMax = yMax
        End Sub

        ''' <summary>Moves the envelope's centre to the point, keeping its width and height.</summary>
        Public Sub CenterAt(ByVal p As IPoint) Implements IEnvelope.CenterAt
            Dim halfWidth As Double = (m_xMax - m_xMin) / 2
            Dim halfHeight As Double = (m_yMax - m_yMin) / 2
            PutCoords(p.X - halfWidth, p.Y - halfHeight, p.X + halfWidth, p.Y + halfHeight)
        End Sub

        Public ReadOnly Property XMin As Double Implements IEnvelope.XMin
            Get
                Return m_xMin
            End Get
        End Property

        Public ReadOnly Property YMin As Double Implements IEnvelope.YMin
            Get
                Return m_yMin
            End Get
        End Property

        Public ReadOnly Property XMax As Double Implements IEnvelope.XMax
            Get
                Return m_xMax
            End Get
        End Property

        Public ReadOnly Property YMax As Double Implements IEnvelope.YMax
            Get
                Return m_yMax
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property
    End Class

    Public Class GeometryEnvironment
        Implements IGeometryBridge2

        ''' <summary>Makes the polygon one ring of these points.</summary>
        Public Sub SetWKSPoints(ByVal pointCollection As IPointCollection4, ByRef points As WKSPoint()) Implements IGeometryBridge2.SetWKSPoints
            ' Only a Polygon is handled in this stub: any other IPointCollection4, such as a
            ' polyline or multipoint, makes this CType throw InvalidCastException, unlike
            ' ArcObjects, which sets the points of any point collection passed in.
            Dim polygon As Polygon = CType(pointCollection, Polygon)
            polygon.Rings.Clear()
            polygon.Rings.Add(New Ring(points.Select(Function(p) CType(New Point With {.X = p.X, .Y = p.Y}, IPoint))))
        End Sub
    End Class

End Namespace
