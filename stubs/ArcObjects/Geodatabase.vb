' A plain stand-in for ArcMap's ArcObjects (Geodatabase and Editor): shapefile feature classes,
' read and written with NetTopologySuite, their fields, cursors, selections and edit sessions.
' ArcMap is not rebuilt: this holds only what the add-in calls and what ArcMap does around it.
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    Public Interface IQueryFilter
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Class SpatialFilter
        Implements ISpatialFilter
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
    End Class

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Public Class Field
        Implements IField
        Private ReadOnly m_name As String
        Private ReadOnly m_type As esriFieldType

        Public Sub New(ByVal name As String, ByVal type As esriFieldType)
            m_name = name
            m_type = type
        End Sub

        Public ReadOnly Property Name As String Implements IField.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Return m_type
            End Get
        End Property
    End Class

    Public Class Fields
        Inherits List(Of IField)
        Implements IFields

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return Item(index)
            End Get
        End Property

        ''' <summary>The index of the field of that name, in any case; -1 when there is none.</summary>
        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField
            Return FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Interface IFeature
        ReadOnly Property Shape As IGeometry
        Property Value(ByVal index As Integer) As Object
        Sub Store()
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IFeatureClass
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Interface IDataset
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByRef cursor As IFeatureCursor)
    End Interface

    Public Class FeatureCursor
        Implements IFeatureCursor
        Private ReadOnly m_features As IEnumerator(Of Feature)

        Public Sub New(ByVal features As IEnumerable(Of Feature))
            m_features = features.ToList().GetEnumerator()
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If m_features.MoveNext() Then Return m_features.Current
            Return Nothing
        End Function
    End Class

    ''' <summary>A shapefile's folder, with the feature classes opened from it.</summary>
    Public Class Workspace
        Implements IWorkspace
        Private Shared ReadOnly s_open As New Dictionary(Of String, Workspace)
        Public ReadOnly FeatureClasses As New List(Of FeatureClass)

        Public Shared Function Open(ByVal folder As String) As Workspace
            If Not s_open.ContainsKey(folder) Then s_open(folder) = New Workspace
            Return s_open(folder)
        End Function
    End Class

    ''' <summary>
    ''' A row of a shapefile: value 0 is the FID, value 1 the shape, then the .dbf's values, each
    ''' held in its field's type.
    ''' </summary>
    Public Class Feature
        Implements IFeature
        Private ReadOnly m_class As FeatureClass
        Friend ReadOnly Values As Object()
        Friend ReadOnly Geometry As Nts.Geometry

        Friend Sub New(ByVal featureClass As FeatureClass, ByVal geometry As Nts.Geometry, ByVal values As Object())
            m_class = featureClass
            Me.Geometry = geometry
            Me.Values = values
        End Sub

        Public ReadOnly Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return CType(Values(1), IGeometry)
            End Get
        End Property

        Public Property Value(ByVal index As Integer) As Object Implements IFeature.Value
            Get
                Return Values(index)
            End Get
            Set(ByVal value As Object)
                Select Case m_class.Fields.Field(index).Type
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                        Values(index) = CInt(value)
                    Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                        Values(index) = CDbl(value)
                    Case esriFieldType.esriFieldTypeString
                        Values(index) = CStr(value)
                    Case Else
                        Values(index) = value
                End Select
            End Set
        End Property

        Public Sub Store() Implements IFeature.Store
            ' In this stub, Value's setter has already changed the in-memory row, so Store only
            ' marks the class for saving at StopEditing. In ArcObjects, Store writes the row to
            ' its data source.
            m_class.Edited = True
        End Sub
    End Class

    ''' <summary>The features of one shapefile, read into memory and written back by Save.</summary>
    Public Class FeatureClass
        Implements IFeatureClass, IDataset
        Public ReadOnly Path As String
        Public ReadOnly ShapeType As esriGeometryType
        Public ReadOnly SpatialReference As ISpatialReference
        Public ReadOnly Features As New List(Of Feature)
        Public ReadOnly Extent As New Envelope
        Friend Edited As Boolean
        Private ReadOnly m_fields As New Fields
        Private ReadOnly m_options As ShapefileWriterOptions
        Private ReadOnly m_workspace As Workspace

        Public Shared Function Open(ByVal path As String) As FeatureClass
            Return New FeatureClass(IO.Path.GetFullPath(path))
        End Function

        Private Sub New(ByVal path As String)
            Me.Path = path
            m_workspace = Geodatabase.Workspace.Open(IO.Path.GetDirectoryName(path))
            m_workspace.FeatureClasses.Add(Me)
            Dim envelope As New Nts.Envelope
            Using reader As Shapefiles.Readers.ShapefileReader = Shapefile.OpenRead(path)
                m_options = New ShapefileWriterOptions(reader)
                ' A layer's coordinate system is named by the first quoted name of its .prj.
                Dim name As Match = Regex.Match(If(reader.Projection, String.Empty), """([^""]*)""")
                SpatialReference = New CoordinateSystem(If(name.Success, name.Groups(1).Value, "Unknown"))
                m_fields.Add(New Field("FID", esriFieldType.esriFieldTypeOID))
                m_fields.Add(New Field("Shape", esriFieldType.esriFieldTypeGeometry))
                For Each dbfField As DbfField In reader.Fields
                    m_fields.Add(New Field(dbfField.Name, FieldType(dbfField)))
                Next
                While reader.Read()
                    Dim values As New List(Of Object) From {Features.Count, ToShape(reader.Geometry)}
                    values.AddRange(reader.Fields.GetValues())
                    Features.Add(New Feature(Me, reader.Geometry, values.ToArray()))
                    envelope.ExpandToInclude(reader.Geometry.EnvelopeInternal)
                End While
            End Using
            Extent.PutCoords(envelope.MinX, envelope.MinY, envelope.MaxX, envelope.MaxY)
            Select Case m_options.ShapeType
                Case NetTopologySuite.IO.Esri.ShapeType.Point
                    ShapeType = esriGeometryType.esriGeometryPoint
                Case NetTopologySuite.IO.Esri.ShapeType.MultiPoint
                    ShapeType = esriGeometryType.esriGeometryMultipoint
                Case NetTopologySuite.IO.Esri.ShapeType.PolyLine
                    ShapeType = esriGeometryType.esriGeometryPolyline
                Case Else
                    ShapeType = esriGeometryType.esriGeometryPolygon
            End Select
        End Sub

        Private Shared Function FieldType(ByVal field As DbfField) As esriFieldType
            If TypeOf field Is DbfCharacterField Then Return esriFieldType.esriFieldTypeString
            If TypeOf field Is DbfDateField Then Return esriFieldType.esriFieldTypeDate
            If TypeOf field Is DbfNumericInt32Field Then Return esriFieldType.esriFieldTypeInteger
            Return esriFieldType.esriFieldTypeDouble
        End Function

        ''' <summary>
        ''' A shapefile geometry as ArcObjects holds it: a line of all its parts, a polygon of each
        ''' exterior ring (clockwise) with its holes.
        ''' </summary>
        Private Function ToShape(ByVal geometry As Nts.Geometry) As IGeometry
            Dim shape As GeometryBase
            If TypeOf geometry Is Nts.Point Then
                shape = New Point With {.X = geometry.Coordinate.X, .Y = geometry.Coordinate.Y}
            ElseIf TypeOf geometry Is Nts.MultiPoint Then
                shape = New Multipoint(ToPoints(geometry.Coordinates))
            ElseIf TypeOf geometry Is Nts.ILineal Then
                shape = New Polyline(ToPoints(geometry.Coordinates))
            Else
                Dim polygon As New Polygon
                For i As Integer = 0 To geometry.NumGeometries - 1
                    Dim part As Nts.Polygon = CType(geometry.GetGeometryN(i), Nts.Polygon)
                    Dim exterior As New Ring(ToPoints(part.Shell.Coordinates))
                    For Each hole As Nts.LinearRing In part.Holes
                        exterior.Holes.Add(New Ring(ToPoints(hole.Coordinates)))
                    Next
                    polygon.Rings.Add(exterior)
                Next
                shape = polygon
            End If
            shape.SpatialReference = SpatialReference
            Return shape
        End Function

        Private Shared Function ToPoints(ByVal coordinates As Nts.Coordinate()) As IEnumerable(Of IPoint)
            Return coordinates.Select(Function(c) CType(New Point With {.X = c.X, .Y = c.Y}, IPoint))
        End Function

        ''' <summary>Writes the features back to the shapefile, with their current values.</summary>
        Public Sub Save()
            Dim written As New List(Of NetTopologySuite.Features.IFeature)
            For Each feature As Feature In Features
                Dim attributes As New NetTopologySuite.Features.AttributesTable
                For i As Integer = 2 To m_fields.Count - 1
                    attributes.Add(m_fields(i).Name, feature.Values(i))
                Next
                written.Add(New NetTopologySuite.Features.Feature(feature.Geometry, attributes))
            Next
            Using writer As ShapefileWriter = Shapefile.OpenWrite(Path, m_options)
                writer.Write(written)
            End Using
            Edited = False
        End Sub

        ''' <summary>
        ''' The features whose shape intersects the filter's envelope; all of them without a
        ''' filter.
        ''' </summary>
        Public Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            ' The recycling argument is ignored in this stub, and each NextFeature call returns
            ' one of the stored Feature objects itself. In ArcObjects, a recycling cursor reuses a
            ' single feature object for every row it returns.
            Return New FeatureCursor(Features.Where(Function(f) Matches(f, filter)))
        End Function

        Friend Shared Function Matches(ByVal feature As Feature, ByVal filter As IQueryFilter) As Boolean
            If filter Is Nothing Then Return True
            ' This stub tests only the filter geometry's envelope for intersection and ignores
            ' SpatialRel. A filter whose Geometry is not an IEnvelope fails this cast here.
            ' ArcObjects accepts any geometry and applies the requested relation.
            Dim box As IEnvelope = CType(CType(filter, ISpatialFilter).Geometry, IEnvelope)
            Dim area As New Nts.Envelope(box.XMin, box.XMax, box.YMin, box.YMax)
            Return feature.Geometry.Intersects(feature.Geometry.Factory.ToGeometry(area))
        End Function

        Public ReadOnly Property Fields As IFields Implements IFeatureClass.Fields
            Get
                Return m_fields
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property
    End Class

    ''' <summary>The features of a layer that the user selected, by FID.</summary>
    Public Class SelectionSet
        Implements ISelectionSet
        Private ReadOnly m_featureClass As FeatureClass
        Private ReadOnly m_fids As Integer()

        Public Sub New(ByVal featureClass As FeatureClass, ByVal ParamArray fids As Integer())
            m_featureClass = featureClass
            m_fids = fids
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return m_fids.Length
            End Get
        End Property

        Public Sub Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByRef cursor As IFeatureCursor) Implements ISelectionSet.Search
            cursor = New FeatureCursor(m_fids.Select(Function(fid) m_featureClass.Features(fid)).Where(Function(f) FeatureClass.Matches(f, filter)))
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
    End Enum

    Public Interface IEditor
        Sub StartEditing(ByVal workspace As IWorkspace)
        ReadOnly Property EditState As esriEditState
        Sub StartOperation()
        Sub AbortOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub StopEditing(ByVal saveChanges As Boolean)
    End Interface

    ''' <summary>
    ''' ArcMap's editor extension. Saving an edit session writes each feature class of the
    ''' workspace that has stored features back to its shapefile.
    ''' </summary>
    Public Class EditorExtension
        Implements IEditor, esriSystem.IExtension
        Private m_workspace As Workspace
        Private m_state As esriEditState = esriEditState.esriStateNotEditing

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If m_state = esriEditState.esriStateEditing Then Throw New InvalidOperationException("An edit session is already started")
            m_workspace = CType(workspace, Workspace)
            m_state = esriEditState.esriStateEditing
        End Sub

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return m_state
            End Get
        End Property

        ''' <summary>
        ''' The body is empty in this stub, so no edit operation is recorded. ArcMap starts an
        ''' undoable operation here, and StopOperation closes it under the given menu text.
        ''' </summary>
        Public Sub StartOperation() Implements IEditor.StartOperation
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
        End Sub

        ''' <summary>Stored values are not kept per operation here, so there is nothing to undo.</summary>
        Public Sub AbortOperation() Implements IEditor.AbortOperation
        End Sub

        ''' <summary>
        ''' When saveChanges is False, this stub only leaves the editing state. Values already set
        ''' on features stay changed in memory, and their Edited flags stay set. In ArcObjects,
        ''' stopping without saving discards the session's edits.
        ''' </summary>
        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If saveChanges Then
                For Each featureClass As FeatureClass In m_workspace.FeatureClasses.Where(Function(c) c.Edited)
                    featureClass.Save()
                Next
            End If
            m_state = esriEditState.esriStateNotEditing
        End Sub
    End Class

End Namespace
