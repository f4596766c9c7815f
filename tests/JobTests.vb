Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>One test a job of the add-in, run as ArcMap and the user run it.</summary>
Public Class JobTests

    <Fact>
    Public Sub RegistrationPutsEachClassInItsCategoryAndUnregistrationTakesItOut()
        Dim addIn As Reflection.Assembly = GetType(UrbexTool).Assembly
        ' Registering the same assembly the Harness registers.
        MxApplication.RegisterAssembly(addIn, True)
        ' Keys are sorted so the comparison does not depend on registration order: two command
        ' classes and one dockable window class.
        Assert.Equal({"HKEY_CLASSES_ROOT\CLSID\{873b10dd-0829-468b-be7c-287d7e121844}", "HKEY_CLASSES_ROOT\CLSID\{b6691d06-2632-4d16-9bd3-a8394085ed51}"}, MxCommands.Keys.OrderBy(Function(k) k))
        Assert.Equal({"HKEY_CLASSES_ROOT\CLSID\{fe44427c-f1ae-411c-9961-88fe20aca818}"}, MxDockableWindows.Keys)
        Try
            ' False unregisters, which must empty both the command and the dockable window
            ' categories.
            MxApplication.RegisterAssembly(addIn, False)
            Assert.Empty(MxCommands.Keys)
            Assert.Empty(MxDockableWindows.Keys)
        Finally
            ' Registration is restored even when an assertion above fails, so later tests find the
            ' add-in registered in the shared categories.
            MxApplication.RegisterAssembly(addIn, True)
        End Try
    End Sub

    ''' <summary>A host that is not ArcMap.</summary>
    Private Class OtherApplication
        Implements IApplication

        ''' <summary>
        ''' Overridable so that EmptyArcMap can report no document; here each call returns a new
        ''' MxDocument.
        ''' </summary>
        Public Overridable ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return New MxDocument
            End Get
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return New StatusBar
            End Get
        End Property

        ''' <summary>
        ''' Finds no extension for any CLSID.
        ''' </summary>
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Return Nothing
        End Function
    End Class

    ''' <summary>ArcMap without a document.</summary>
    Private Class EmptyArcMap
        Inherits OtherApplication
        Implements IMxApplication

        ''' <summary>
        ''' Together with IMxApplication this makes a host that is ArcMap but has no document.
        ''' </summary>
        Public Overrides ReadOnly Property Document As IDocument
            Get
                Return Nothing
            End Get
        End Property
    End Class

    <Fact>
    Public Sub ShowCommandDocksTheViewerWindowAtTheLeftOnlyInArcMapWithADocument()
        Using h As New Harness
            ' Single also checks that exactly one instance of the command was loaded.
            Dim command As UrbexShowViewerCommand = h.App.Commands.OfType(Of UrbexShowViewerCommand)().Single()
            Assert.True(command.Enabled)
            command.OnClick()
            ' The window's definition is a control, docked at the left inside the application
            ' frame.
            Dim window As Control = CType(h.App.Windows(0).Definition, Control)
            Assert.Equal(DockStyle.Left, window.Dock)
            Assert.Same(h.App.Frame, window.Parent)
            ' The user closes the window; the command shows it again.
            h.App.Windows(0).Show(False)
            command.OnClick()
            Assert.True(window.Visible)
        End Using
        ' Neither a host that is not IMxApplication nor ArcMap without a document enables the
        ' command.
        For Each hook As IApplication In New IApplication() {New OtherApplication, New EmptyArcMap}
            Dim command As New UrbexShowViewerCommand
            command.OnCreate(hook)
            Assert.False(command.Enabled)
        Next
    End Sub

    <Fact>
    Public Sub ToolClickMovesTheViewerToTheMapPointAndRefillsTheTableInfo()
        Using h As New Harness
            ' A group holding roads makes TableInfo list nested entries as group/roads and
            ' group/roads/LENGTH.
            Dim group As New GroupLayer With {.Name = "group"}
            group.Layers.Add(FeatureLayer.Open(h.File("roads")))
            h.Map.AddLayer(group)
            Dim tool As UrbexTool = h.App.Commands.OfType(Of UrbexTool)().Single()
            ' The map shows x 900 to 5050 and y 950 to 5050 in 800 x 600 pixels.
            tool.OnMouseUp(1, 0, 400, 300)
            tool.OnMouseUp(1, 0, 400, 300)
            Assert.True(h.Viewer.IsNearToLastCoord(2975, 3000, 0.001))
            ' Each layer name is followed by its attribute fields; BUILT, a date field, has no
            ' entry.
            Assert.Equal({"buildings", "buildings/ID", "buildings/AREA", "buildings/NAME", "trees", "trees/NAME", "wells", "wells/ID", _
                          "roads", "roads/LENGTH", "group", "group/roads", "group/roads/LENGTH"}, h.Viewer.TableInfo)

            h.App.MxDocument.NewDoc()
            ' After NewDoc a click at pixel 0 0 leaves the viewer at the point it had.
            tool.OnMouseUp(1, 0, 0, 0)
            Assert.True(h.Viewer.IsNearToLastCoord(2975, 3000, 0.001))
        End Using
    End Sub

    <Fact>
    Public Sub MeasurementIsSavedIntoTheSelectedFeaturesOrRefusedWithAMessage()
        Using h As New Harness
            Dim buildings As FeatureLayer = h.Layer("buildings")
            Dim featureClass As FeatureClass = CType(buildings.FeatureClass, FeatureClass)
            ' The measurement the viewer reports, as an area of 12.5.
            Dim measure As Action = Sub() h.Viewer.Measure("area", 12.5)
            Dim editor As IEditor = h.App.FindExtensionByCLSID(New UID With {.Value = "esriEditor.Editor"})
            ' With saving on but no target picked yet, no message box appears.
            h.Viewer.SaveButtonChecked = True
            Assert.Null(Harness.MessageOf(measure))
            h.Viewer.PickSaveTarget("buildings", "AREA")
            Assert.Equal("Layer buildings has no selection", Harness.MessageOf(measure))

            ' Selects the first and third buildings, as the saved values further down show.
            buildings.SelectionSet = New SelectionSet(featureClass, 0, 2)
            ' Each entry holds a layer, a field and the message expected when saving into them.
            For Each refusal As String() In {({"nosuch", "AREA", "Layer nosuch not found"}), _
                                              ({"buildings", "HEIGHT", "Field HEIGHT not found in layer buildings"}), _
                                              ({"buildings", "BUILT", "Field BUILT in layer buildings is not a valid type for measurements"})}
                h.Viewer.PickSaveTarget(refusal(0), refusal(1))
                Assert.Equal(refusal(2), Harness.MessageOf(measure))
                ' A refused measurement leaves no edit session behind.
                Assert.Equal(esriEditState.esriStateNotEditing, editor.EditState)
            Next
            ' A value that does not fit the field is refused with a message, and no edit session stays open.
            h.Viewer.PickSaveTarget("buildings", "ID")
            ' 10000000000 is outside the Int32 range of the ID field, and the overflow's own
            ' message is shown.
            Assert.Equal("Arithmetic operation resulted in an overflow.", Harness.MessageOf(Sub() h.Viewer.Measure("area", 10000000000.0)))
            Assert.Equal(esriEditState.esriStateNotEditing, editor.EditState)
            h.Viewer.PickSaveTarget("buildings", "AREA")
            ' With saving off a measurement writes nothing, so AREA, which is Value(3), stays 0 in
            ' all three buildings.
            h.Viewer.SaveButtonChecked = False
            measure()
            Assert.Equal({0.0, 0.0, 0.0}, featureClass.Features.Select(Function(f) f.Value(3)))

            ' The user is editing already: the measurement goes into that session, which it saves.
            editor.StartEditing(featureClass.Workspace)
            h.Viewer.SaveButtonChecked = True
            Assert.Null(Harness.MessageOf(measure))
            Assert.Equal({12.5, 0.0, 12.5}, featureClass.Features.Select(Function(f) f.Value(3)))
            ' Reopening the shapefile from disk shows that the session's edits were saved, not
            ' only held in memory.
            Assert.Equal({12.5, 0.0, 12.5}, FeatureClass.Open(h.File("buildings")).Features.Select(Function(f) f.Value(3)))

            ' A layer inside a group is found too.
            Dim grouped As New FeatureLayer(FeatureClass.Open(h.File("roads")), "grouped")
            grouped.SelectionSet = New SelectionSet(CType(grouped.FeatureClass, FeatureClass), 0)
            Dim group As New GroupLayer With {.Name = "group"}
            group.Layers.Add(grouped)
            h.Map.AddLayer(group)
            h.Viewer.PickSaveTarget("grouped", "LENGTH")
            Assert.Null(Harness.MessageOf(measure))
            ' The value is read back from the file on disk.
            Assert.Equal(12.5, FeatureClass.Open(h.File("roads")).Features(0).Value(2))
        End Using
    End Sub

    <Fact>
    Public Sub AllowedOverlaysSendEachVisibleLayerWithItsStyleAndTheFeaturesInEachView()
        Using h As New Harness
            ' A hidden layer is not sent as an overlay.
            h.Layer("roads").Visible = False
            h.Viewer.GoToCoord(1000, 1000)
            h.Viewer.AllowOverlays(True)
            ' View 3 is the main ortho view; the trees layer comes with the style of its default
            ' symbol.
            Assert.Equal({"Symbol FilledCircle 70 130 180 255 6 6 0 0 0 1"}, h.Viewer.Layer(3, "trees").Style)
            Assert.Equal("drawn", h.Viewer.Layer(3, "trees").Drawn)
            ' Only t1 and t2 fall in view 3 around 1000 1000; t3 and t4 lie outside it.
            Assert.Equal({"Points 990 990, 1050 1020"}, h.Viewer.Layer(3, "trees").Features)
            ' The oblique view 2 is queried with the box around its turned footprint, which holds 1250 1250 too.
            Assert.Equal("transformed", h.Viewer.Layer(2, "trees").Drawn)
            Assert.Equal({"Points 990 990, 1050 1020, 1250 1250"}, h.Viewer.Layer(2, "trees").Features)
            ' The multipoint's two points are sent as one Points entry.
            Assert.Equal({"Points 980 980, 1020 1020"}, h.Viewer.Layer(3, "wells").Features)
            Assert.Equal({"Polygon exterior(950 950, 950 1000, 1000 1000, 1000 950, 950 950) interior(960 960, 970 960, 970 970, 960 970, 960 960)", _
                          "Polygon exterior(1010 1010, 1010 1050, 1050 1050, 1050 1010, 1010 1010)"}, h.Viewer.Layer(3, "buildings").Features)
            ' The hidden roads layer has no overlay at all.
            Assert.Null(h.Viewer.Layer(3, "roads"))

            h.Layer("roads").Visible = True
            ' A reload is needed for the overlays to pick up the change in visibility.
            h.Viewer.ReloadOverlays()
            Assert.Equal({"Polyline 900 1000, 1100 1000"}, h.Viewer.Layer(3, "roads").Features)

            ' Turning overlays off removes the layers sent before.
            h.Viewer.AllowOverlays(False)
            Assert.Null(h.Viewer.Layer(3, "trees"))
        End Using
    End Sub

    ''' <summary>
    ''' Flattens the geometry's points into x, y pairs; a closed rectangle's five points give ten
    ''' numbers.
    ''' </summary>
    Private Shared Function Vertices(ByVal element As IElement) As Double()
        Dim points As IPointCollection = CType(element.Geometry, IPointCollection)
        Return Enumerable.Range(0, points.PointCount).SelectMany(Function(i) {points.Point(i).X, points.Point(i).Y}).ToArray()
    End Function

    <Fact>
    Public Sub ViewerFootprintsAndCrossAreDrawnOnTheMapReplacingThePreviousOnes()
        Using h As New Harness
            ' An element the add-in did not draw, which its redraw must leave in place.
            Dim mine As New MarkerElement With {.Name = "mine"}
            h.Map.AddElement(mine, 0)
            h.Viewer.GoToCoord(1000, 1000)
            ' The second position replaces the first one's graphics, so only one set of seven
            ' remains.
            h.Viewer.GoToCoord(2000, 2000)
            Dim blom As List(Of IElement) = h.Graphics().Where(Function(e) CType(e, IElementProperties).Name = "Blom").ToList()
            Assert.Contains(mine, h.Graphics())
            ' Views 2, 3 and 4 in turn: the red visible extent, then the blue total extent; the cross last.
            Assert.Equal(7, blom.Count)
            ' Even positions have red outlines and odd ones blue, each view's visible extent
            ' coming before its total extent.
            Assert.Equal({255, 0, 255, 0, 255, 0}, blom.Take(6).Select(Function(e) CType(CType(e, IFillShapeElement).Symbol.Outline.Color, IRgbColor).Red))
            Assert.Equal({0, 255, 0, 255, 0, 255}, blom.Take(6).Select(Function(e) CType(CType(e, IFillShapeElement).Symbol.Outline.Color, IRgbColor).Blue))
            ' blom(2) and blom(3) belong to view 3: a 100-unit square around 2000 2000, then one
            ' of 200 units.
            Assert.Equal({1950.0, 2050, 2050, 2050, 2050, 1950, 1950, 1950, 1950, 2050}, Vertices(blom(2)))
            Assert.Equal({1900.0, 2100, 2100, 2100, 2100, 1900, 1900, 1900, 1900, 2100}, Vertices(blom(3)))
            Dim cross As IPoint = CType(blom(6).Geometry, IPoint)
            Assert.Equal({2000.0, 2000}, {cross.X, cross.Y})

            ' With this on, the map is recentred at the viewer's position and keeps its width and
            ' height.
            h.Viewer.CenterMapAtView = True
            Dim before As IEnvelope = h.Map.Extent
            h.Viewer.GoToCoord(3000, 3500)
            Dim after As IEnvelope = h.Map.Extent
            Assert.Equal({3000, 3500, before.XMax - before.XMin, before.YMax - before.YMin}, _
                         {(after.XMin + after.XMax) / 2, (after.YMin + after.YMax) / 2, after.XMax - after.XMin, after.YMax - after.YMin})
        End Using
    End Sub

    ''' <summary>
    ''' Setting the extent and refreshing makes the map report a refresh, which the viewer can act
    ''' on.
    ''' </summary>
    Private Shared Sub ShowExtent(ByVal h As Harness, ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
        Dim extent As New Envelope
        extent.PutCoords(xMin, yMin, xMax, yMax)
        h.Map.Extent = extent
        h.Map.Refresh()
    End Sub

    <Fact>
    Public Sub WithCenterViewAtMapAMapRefreshSendsTheViewerToTheMapCentreUnlessItIsNear()
        Using h As New Harness
            ShowExtent(h, 0, 0, 2000, 1000)
            ' With CenterViewAtMap off, a refresh does not move the viewer.
            Assert.False(h.Viewer.IsNearToLastCoord(1000, 500, 0.001))
            h.Viewer.CenterViewAtMap = True
            ShowExtent(h, 0, 0, 2000, 1000)
            Assert.True(h.Viewer.IsNearToLastCoord(1000, 500, 0.001))
            ' A shift of 20 leaves the viewer at 1000 500, being near the centre at 1020; a shift
            ' of 40 moves it to 1040.
            ShowExtent(h, 20, 0, 2020, 1000)
            Assert.True(h.Viewer.IsNearToLastCoord(1000, 500, 0.001))
            ShowExtent(h, 40, 0, 2040, 1000)
            Assert.True(h.Viewer.IsNearToLastCoord(1040, 500, 0.001))
        End Using
    End Sub

    <Fact>
    Public Sub NewAndOpenDocumentRedrawTheFootprintsAndRefillTheTableInfoUntilTheWindowIsDestroyed()
        Using h As New Harness
            h.Viewer.GoToCoord(1000, 1000)
            ' Opening another document replaces the table info with that document's layers.
            h.App.MxDocument.Open(h.File("roads"))
            Assert.Equal({"roads", "roads/LENGTH"}, h.Viewer.TableInfo)
            h.App.MxDocument.NewDoc()
            Assert.Empty(h.Viewer.TableInfo)
            ' After NewDoc the seven footprint and cross graphics for 1000 1000 are drawn again.
            Assert.Equal(7, h.Graphics().Count)

            ' Once the window is destroyed, opening a document, a refresh and CenterViewAtMap no
            ' longer reach the viewer.
            h.App.Windows(0).Definition.OnDestroy()
            h.App.MxDocument.Open(h.File("trees"))
            h.Viewer.CenterViewAtMap = True
            h.Map.Refresh()
            Assert.Empty(h.Viewer.TableInfo)
            Assert.True(h.Viewer.IsNearToLastCoord(1000, 1000, 0.001))
        End Using
    End Sub

End Class
