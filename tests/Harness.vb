Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

''' <summary>
''' ArcMap as the host example plays it: the add-in registered and loaded, on a document of
''' shapefiles written in a temporary folder. The viewer's views start at -OVO-: 2 and 4 oblique,
''' 3 the main ortho view.
''' </summary>
Public NotInheritable Class Harness
    Implements IDisposable
    ''' <summary>
    ''' A random subfolder of the temporary directory, so each Harness writes its shapefiles apart
    ''' from any other; the constructor creates it and Dispose deletes it with everything in it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly App As New MxApplication
    ''' <summary>
    ''' Shared by Point, Square and the constructor to build every geometry written into the
    ''' shapefiles.
    ''' </summary>
    Private Shared ReadOnly Factory As New GeometryFactory

    Public Sub New()
        ' The folder must exist before Write opens its shapefile writers in it.
        Directory.CreateDirectory(Folder)
        ' The order in which fields are added matters, because Write pairs each row's values after
        ' the geometry with options.Fields by position: ID, AREA, NAME and BUILT take 1, 0.0, "b1"
        ' and Date.Today.
        Dim buildings As New ShapefileWriterOptions(ShapeType.Polygon)
        buildings.AddNumericInt32Field("ID")
        buildings.AddNumericDoubleField("AREA")
        buildings.AddCharacterField("NAME", 10)
        buildings.AddDateField("BUILT")
        ' b1 is a 50-unit square at 950 950 with a 10-unit hole at 960 960, b2 a 40-unit square at
        ' 1010 1010, and b3 lies far from both at 5000 5000.
        Write("buildings", buildings, _
            Row(Factory.CreatePolygon(Square(950, 950, 50), {Square(960, 960, 10)}), 1, 0.0, "b1", Date.Today), _
            Row(Factory.CreatePolygon(Square(1010, 1010, 40)), 2, 0.0, "b2", Date.Today), _
            Row(Factory.CreatePolygon(Square(5000, 5000, 50)), 3, 0.0, "b3", Date.Today))
        Dim trees As New ShapefileWriterOptions(ShapeType.Point)
        trees.AddCharacterField("NAME", 10)
        ' t1 and t2 lie near 1000 1000, t3 and t4 farther out at 1250 and 1500.
        Write("trees", trees, Row(Point(990, 990), "t1"), Row(Point(1050, 1020), "t2"), Row(Point(1250, 1250), "t3"), Row(Point(1500, 1500), "t4"))
        Dim wells As New ShapefileWriterOptions(ShapeType.MultiPoint)
        wells.AddNumericInt32Field("ID")
        ' A single feature holding two points on the diagonal through 1000 1000.
        Write("wells", wells, Row(Factory.CreateMultiPoint({Point(980, 980), Point(1020, 1020)}), 1))
        Dim roads As New ShapefileWriterOptions(ShapeType.PolyLine)
        roads.AddNumericDoubleField("LENGTH")
        ' A horizontal road along y 1000 from x 900 to 1100, stored with LENGTH 200.
        Write("roads", roads, Row(Factory.CreateLineString({New Coordinate(900, 1000), New Coordinate(1100, 1000)}), 200.0))

        ' True registers the add-in's classes; JobTests passes False to take them out again.
        MxApplication.RegisterAssembly(GetType(Urbex20ForArcMap.UrbexTool).Assembly, True)
        ' Opening the four shapefiles in this order gives the layer order that the expected
        ' TableInfo in JobTests follows.
        App.MxDocument.Open(File("buildings"), File("trees"), File("wells"), File("roads"))
        App.LoadAddIns()
    End Sub

    Private Shared Function Point(ByVal x As Double, ByVal y As Double) As NetTopologySuite.Geometries.Point
        Return Factory.CreatePoint(New Coordinate(x, y))
    End Function

    ''' <summary>A square ring, clockwise as a shapefile's exterior ring.</summary>
    Private Shared Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As LinearRing
        ' Corners run (x, y), (x, y+size), (x+size, y+size), (x+size, y) and back, so Square(950,
        ' 950, 50) gives 950 950, 950 1000, 1000 1000, 1000 950, 950 950.
        Return Factory.CreateLinearRing({New Coordinate(x, y), New Coordinate(x, y + size), New Coordinate(x + size, y + size), New Coordinate(x + size, y), New Coordinate(x, y)})
    End Function

    Private Shared Function Row(ByVal geometry As Geometry, ByVal ParamArray values As Object()) As Object()
        ' Puts the geometry first and the attribute values after it; Row(point, "t1") gives
        ' {point, "t1"}.
        Return New Object() {geometry}.Concat(values).ToArray()
    End Function

    Private Sub Write(ByVal name As String, ByVal options As ShapefileWriterOptions, ByVal ParamArray rows As Object()())
        Using writer As ShapefileWriter = Shapefile.OpenWrite(Path.Combine(Folder, name), options)
            For Each values As Object() In rows
                Dim attributes As New AttributesTable
                ' Starts at 1 to skip the geometry in values(0); value i goes to field i - 1.
                For i As Integer = 1 To values.Length - 1
                    attributes.Add(options.Fields(i - 1).Name, values(i))
                Next
                writer.Write(New Feature(CType(values(0), Geometry), attributes))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The .shp path of a shapefile that Write created under this name.
    ''' </summary>
    Public Function File(ByVal name As String) As String
        Return Path.Combine(Folder, name & ".shp")
    End Function

    Public ReadOnly Property Viewer As Urbex20.UrbexViewer
        Get
            ' Reads the viewer from the UserData of the first dockable window, where the loaded
            ' add-in keeps it.
            Return CType(App.Windows(0).UserData, Urbex20.UrbexViewer)
        End Get
    End Property

    Public ReadOnly Property Map As Map
        Get
            Return App.MxDocument.Map
        End Get
    End Property

    Public Function Layer(ByVal name As String) As FeatureLayer
        ' Searches only the map's top-level layers, so a layer inside a group layer is not found;
        ' First throws when no feature layer has the name.
        Return Enumerable.Range(0, Map.LayerCount).Select(Function(i) Map.Layer(i)).OfType(Of FeatureLayer)().First(Function(l) l.Name = name)
    End Function

    ''' <summary>The map's graphic elements, walked as the add-in walks them.</summary>
    Public Function Graphics() As List(Of IElement)
        Dim elements As New List(Of IElement)
        Dim container As IGraphicsContainer = Map
        ' Reset puts the container back at its first element, so a walk left unfinished earlier
        ' cannot shorten this one.
        container.Reset()
        Dim element As IElement = container.Next()
        ' Next returns Nothing after the last element, which ends the walk.
        While element IsNot Nothing
            elements.Add(element)
            element = container.Next()
        End While
        Return elements
    End Function

    ''' <summary>Runs the action and returns the text of the message box it showed, closing it; Nothing without one.</summary>
    Public Shared Function MessageOf(ByVal action As Action) As String
        ' Stays Nothing when no message box appeared while the action ran.
        Dim text As String = Nothing
        ' A Windows Forms timer ticks on the UI thread through the message loop, so it still fires
        ' while a modal message box is running its own loop inside action.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each form As Form In Application.OpenForms
                                           If form.GetType().Name = "MessageBoxForm" Then
                                               ' The box is found by its type's name, and its text
                                               ' is read through reflection from the non-public
                                               ' field msgbox_text.
                                               text = CStr(form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form))
                                               ' Closing the box ends its modal loop, so action can
                                               ' return.
                                               form.Close()
                                               Exit For
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder is deleted only after the application is closed and its frame disposed.
        App.Close()
        App.Frame.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
