' The start: a host example that does ArcMap's part and no more. It registers the add-in, opens a
' document of the shapefiles named on its command line, loads the add-in as ArcMap does, then
' reads one user action a line from standard input, in ArcMap or in the viewer.
Imports System.Globalization
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Module ArcMapHost
    ''' <summary>
    ''' Help text, printed by Act for any first word it does not know; each line gives an action's
    ''' first word and the words that follow it, in the order Act reads them.
    ''' </summary>
    Private ReadOnly Actions As String = String.Join(Environment.NewLine, _
        "ArcMap: click <command> | tool <tool> <x> <y> | select <layer> <fid>... | extent <xmin> <ymin> <xmax> <ymax>", _
        "        close (the viewer window) | edit <layer> (start editing its workspace)", _
        "        show <layer> | hide <layer> | map | graphics | table <layer> | new | open <a.shp>... | unregister", _
        "Viewer: overlays on|off | reload | layout <views, such as -OVO-> | mode <mode> <view> | point <x> <y>", _
        "        target <table> <field> | save on|off | option <CenterMapAtView|CenterViewAtMap|ShowVisibleExtents|ShowTotalExtents> on|off", _
        "        measure <area|bearing|distance|elevation|height|locationx|locationy> <value> | viewer", _
        "quit")

    ''' <summary>
    ''' The one application, made in Main before any input is read; every helper below reaches the
    ''' document, its map and the loaded commands through it.
    ''' </summary>
    Private m_app As MxApplication

    <STAThread()> _
    Sub Main(ByVal args As String())
        ' The add-in's assembly is found through a type it contains; the unregister action looks
        ' it up the same way and passes False instead of True.
        Dim addIn As Reflection.Assembly = GetType(Urbex20ForArcMap.UrbexTool).Assembly
        MxApplication.RegisterAssembly(addIn, True)
        PrintCategories()

        m_app = New MxApplication
        ' The command-line arguments go straight to Open as shapefile paths; PrintMap then lists
        ' the layers they gave, with their feature counts and the resulting extent.
        m_app.MxDocument.Open(args)
        PrintMap()

        m_app.LoadAddIns()
        ' Each command prints as its type name, Name, Caption and enabled state; Command accepts
        ' either of the first two, so these are the names that click and tool take.
        For Each command As BaseCommand In m_app.Commands
            Console.WriteLine("{0} {1} '{2}' {3}", command.GetType().Name, command.Name, command.Caption, If(command.Enabled, "enabled", "disabled"))
        Next

        Dim line As String = Console.ReadLine()
        ' The loop ends at the end of standard input, where ReadLine gives Nothing, or at a line
        ' that trims to quit; an exception from any action is printed and the next line is read,
        ' so a missing word or a bad number does not end the host.
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Try
                Act(line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
            ' Main never calls Application.Run, so queued window messages are handled only here,
            ' once after each action.
            Application.DoEvents()
            line = Console.ReadLine()
        End While
        m_app.Close()
    End Sub

    Private Function Number(ByVal text As String) As Double
        ' The invariant culture makes "1.5" parse the same on any system locale; text that is not
        ' a number throws FormatException, which Main prints.
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Function Layer(ByVal name As String) As FeatureLayer
        ' Only top-level layers are searched and the first exact name wins; a match that is not a
        ' FeatureLayer fails the cast, and no match throws ArgumentException.
        For i As Integer = 0 To m_app.MxDocument.Map.LayerCount - 1
            If m_app.MxDocument.Map.Layer(i).Name = name Then Return CType(m_app.MxDocument.Map.Layer(i), FeatureLayer)
        Next
        Throw New ArgumentException("No layer " & name)
    End Function

    Private Function Command(ByVal name As String) As BaseCommand
        ' A command matches by its Name or by its class name; First throws
        ' InvalidOperationException when none does.
        Return m_app.Commands.First(Function(c) c.Name = name OrElse c.GetType().Name = name)
    End Function

    Private Sub Act(ByVal words As String())
        If words.Length = 0 Then Return
        ' The viewer is read from the first window's UserData on every action, though only the
        ' Viewer actions below use it.
        Dim viewer As Urbex20.UrbexViewer = CType(m_app.Windows(0).UserData, Urbex20.UrbexViewer)
        Dim map As Map = m_app.MxDocument.Map
        Select Case words(0)
            Case "click"
                Command(words(1)).OnClick()
            Case "tool"
                Dim tool As BaseTool = CType(Command(words(1)), BaseTool)
                ' A press and release of button 1, with no shift key, at one pixel and no move
                ' between them; CInt rounds text such as "2.5" to 2.
                tool.OnMouseDown(1, 0, CInt(words(2)), CInt(words(3)))
                tool.OnMouseUp(1, 0, CInt(words(2)), CInt(words(3)))
            Case "select"
                Dim featureLayer As FeatureLayer = Layer(words(1))
                ' The words after the layer name are feature IDs that make a new selection set in
                ' place of the old one; with no IDs the array passed is empty.
                featureLayer.SelectionSet = New SelectionSet(CType(featureLayer.FeatureClass, FeatureClass), words.Skip(2).Select(Function(w) CInt(w)).ToArray())
            Case "extent"
                Dim extent As New Envelope
                ' PutCoords takes xmin, ymin, xmax, ymax, the order the action's words are given
                ' in; Refresh follows so that the map's refresh is raised for the new extent.
                extent.PutCoords(Number(words(1)), Number(words(2)), Number(words(3)), Number(words(4)))
                map.Extent = extent
                map.Refresh()
            Case "close"
                m_app.Windows(0).Show(False)
            Case "edit"
                Dim editor As ESRI.ArcGIS.Editor.IEditor = m_app.FindExtensionByCLSID(New ESRI.ArcGIS.esriSystem.UID With {.Value = "esriEditor.Editor"})
                ' Editing starts on the workspace of the named layer's feature class, reached
                ' through its IDataset.
                editor.StartEditing(CType(Layer(words(1)).FeatureClass, IDataset).Workspace)
            Case "show", "hide"
                ' Both actions share one case: Visible becomes True only for show.
                Layer(words(1)).Visible = (words(0) = "show")
            Case "map"
                PrintMap()
            Case "graphics"
                PrintGraphics()
            Case "table"
                PrintTable(Layer(words(1)))
            Case "new"
                m_app.MxDocument.NewDoc()
            Case "open"
                m_app.MxDocument.Open(words.Skip(1).ToArray())
            Case "unregister"
                MxApplication.RegisterAssembly(GetType(Urbex20ForArcMap.UrbexTool).Assembly, False)
                PrintCategories()
            Case "overlays"
                viewer.AllowOverlays(words(1) = "on")
            Case "reload"
                viewer.ReloadOverlays()
            Case "layout"
                viewer.ChooseLayout(words(1))
            Case "mode"
                viewer.ChangeMode(words(1), CInt(words(2)))
            Case "point"
                viewer.SelectPoint(Number(words(1)), Number(words(2)))
            Case "target"
                viewer.PickSaveTarget(words(1), words(2))
            Case "save"
                ' Any word but on, including a misspelt one, unchecks the button.
                viewer.SaveButtonChecked = (words(1) = "on")
            Case "option"
                ' The second word names a property of the viewer, set by late binding; a name the
                ' viewer lacks throws MissingMemberException, and any word but on sets False.
                CallByName(viewer, words(1), CallType.Set, words(2) = "on")
            Case "measure"
                viewer.Measure(words(1), Number(words(2)))
            Case "viewer"
                Console.Write(viewer.Describe())
            Case Else
                Console.WriteLine(Actions)
        End Select
    End Sub

    Private Sub PrintCategories()
        Console.WriteLine("MxCommands: " & String.Join(", ", MxCommands.Keys))
        Console.WriteLine("MxDockableWindows: " & String.Join(", ", MxDockableWindows.Keys))
    End Sub

    Private Sub PrintMap()
        Dim map As Map = m_app.MxDocument.Map
        For i As Integer = 0 To map.LayerCount - 1
            ' Every layer is cast to FeatureLayer and its FeatureClass to the concrete
            ' FeatureClass, because the shape type and feature list are read from that class.
            Dim featureClass As FeatureClass = CType(CType(map.Layer(i), FeatureLayer).FeatureClass, FeatureClass)
            Console.WriteLine("Layer {0}: {1} {2} features{3}", map.Layer(i).Name, featureClass.ShapeType, featureClass.Features.Count, If(map.Layer(i).Visible, "", ", hidden"))
        Next
        Dim extent As IEnvelope = map.Extent
        ' The invariant culture keeps decimal points in the extent whatever the locale; a map with
        ' no spatial reference prints none.
        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Map: spatial reference {0}, extent {1} {2} {3} {4}, view {5} x {6} pixels", _
            If(map.SpatialReference Is Nothing, "none", map.SpatialReference.Name), extent.XMin, extent.YMin, extent.XMax, extent.YMax, map.ViewSize.Width, map.ViewSize.Height))
    End Sub

    Private Sub PrintGraphics()
        Dim container As IGraphicsContainer = m_app.MxDocument.Map
        ' Reset puts the walk back at the first element; Next then gives each element in turn and
        ' Nothing after the last.
        container.Reset()
        Dim element As IElement = container.Next()
        While element IsNot Nothing
            Dim color As IColor
            Dim vertices As New List(Of String)
            ' A marker element prints its single point; any other element is taken as a fill
            ' shape, prints its outline colour, and lists every vertex with at most two decimals,
            ' so 3.14159 prints as 3.14 and 2 as 2.
            If TypeOf element Is IMarkerElement Then
                color = CType(element, IMarkerElement).Symbol.Color
                vertices.Add(String.Format(CultureInfo.InvariantCulture, "{0} {1}", CType(element.Geometry, IPoint).X, CType(element.Geometry, IPoint).Y))
            Else
                color = CType(element, IFillShapeElement).Symbol.Outline.Color
                Dim points As IPointCollection = CType(element.Geometry, IPointCollection)
                For i As Integer = 0 To points.PointCount - 1
                    vertices.Add(String.Format(CultureInfo.InvariantCulture, "{0:0.##} {1:0.##}", points.Point(i).X, points.Point(i).Y))
                Next
            End If
            ' The colour must be an RGB colour, or this cast throws.
            Dim rgb As IRgbColor = CType(color, IRgbColor)
            Console.WriteLine("{0} {1} rgb({2},{3},{4}): {5}", CType(element, IElementProperties).Name, element.GetType().Name, rgb.Red, rgb.Green, rgb.Blue, String.Join(", ", vertices))
            element = container.Next()
        End While
    End Sub

    Private Sub PrintTable(ByVal featureLayer As FeatureLayer)
        Dim fields As IFields = featureLayer.FeatureClass.Fields
        Console.WriteLine(String.Join(" | ", Enumerable.Range(0, fields.FieldCount).Select(Function(i) fields.Field(i).Name)))
        ' A Nothing filter returns all features, and False asks for a fresh object for each row
        ' rather than one reused object.
        Dim cursor As IFeatureCursor = featureLayer.FeatureClass.Search(Nothing, False)
        Dim feature As IFeature = cursor.NextFeature()
        While feature IsNot Nothing
            Dim row As IFeature = feature
            ' Column 1 prints the shape's geometry type in place of the field's value; every other
            ' column goes through the invariant culture, so 1.5 prints as 1.5 on any system.
            Console.WriteLine(String.Join(" | ", Enumerable.Range(0, fields.FieldCount).Select(Function(i) If(i = 1, row.Shape.GeometryType.ToString(), Convert.ToString(row.Value(i), CultureInfo.InvariantCulture)))))
            feature = cursor.NextFeature()
        End While
    End Sub
End Module
