' Hosts a viewer control as a dockable window and keeps it in step with the focus map of the
' current document. Viewer extent and point events are stored per view and redrawn as red and blue
' outlines and a red cross in the map's graphics layer. Map and viewer can center each other. When
' overlays are permitted, the visible feature layers are queried by each view's total extent and
' their geometry is fed into the viewer. Measurement events write the measured value into a field
' of the selected features inside an edit session. OnCreate must run first, because it supplies
' the application, document and editor that every handler depends on.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.Globalization

<ComClass("FE44427C-F1AE-411c-9961-88FE20ACA818", "104BE47F-DF23-41c7-8A63-8773366C91A1", "BD0A1FD1-F8F4-4abb-AD88-D9833425BE1B"), ProgId("Urbex20ForArcMap.UrbexDockableWindow")> _
Partial Public Class UrbexDockableWindow : Inherits UserControl
    Implements IDockableWindowDef


    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    '''Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes that produce literal braces, so the key ends in the class
        ' GUID wrapped in braces under HKEY_CLASSES_ROOT\CLSID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Adds the class to the ArcMap dockable-window component category so that the application
        ' can find and create this window.
        MxDockableWindows.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    '''Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Unregister(regKey)

    End Sub

    ''' <summary>
    ''' COM registration calls this shared method when the assembly is registered, and the
    ''' unregister method below when it is unregistered. Marking them not COM-visible keeps them off
    ''' the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The designer-generated InitializeComponent creates UrbexViewer1, so it has to run before the
    ''' viewer is called on the next line.
    ''' </summary>
    Sub New()
        MyBase.New()

        InitializeComponent()
        Me.UrbexViewer1.SetProductNameAndVersion("BlomURBEX plug-in for ArcMap 9.x", "3.0")
    End Sub

    ''' <summary>
    ''' Set in OnCreate from the hook. The handlers use it for the status bar, and the editor is
    ''' found through it.
    ''' </summary>
    Private _application As IApplication
    ''' <summary>
    ''' Stays Nothing when the application had no document at creation. Most methods return early in
    ''' that case.
    ''' </summary>
    Private _doc As IMxDocument
    ''' <summary>
    ''' Visible extent of each viewer view. Views 1 to 5 map to slots 0 to 4, so view 3 is stored at
    ''' index 2.
    ''' </summary>
    Private _innerBounds As Bound() = New Bound() {New Bound(), New Bound(), New Bound(), New Bound(), New Bound()}
    ''' <summary>
    ''' Total extent of each viewer view, indexed the same way as _innerBounds.
    ''' </summary>
    Private _outerBounds As Bound() = New Bound() {New Bound(), New Bound(), New Bound(), New Bound(), New Bound()}
    Private _numberFormat_EnUS As NumberFormatInfo = New CultureInfo("en-US", False).NumberFormat
    ''' <summary>
    ''' Editor extension found in OnCreate. SaveMeasurement uses it to open edit sessions and
    ''' operations.
    ''' </summary>
    Private _editor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' NaN means no point has been selected yet. RefreshMap draws the cross only when both
    ''' coordinates are numbers.
    ''' </summary>
    Private _selectedx As Double = Double.NaN
    Private _selectedy As Double = Double.NaN
    ''' <summary>
    ''' Mirrors the viewer's overlay permission. Every overlay rebuild checks it first.
    ''' </summary>
    Private _overlays As Boolean = False
    ''' <summary>
    ''' Names of the visible feature layers collected by GetLayerNames. Overlay, draw and transform
    ''' calls all iterate this list.
    ''' </summary>
    Private _layernames As New Generic.List(Of String)
    Private _bothSyncs As Boolean = False

    ''' <summary>
    ''' Compared with GetViewType to choose how overlays are applied: oblique views get
    ''' TransformFeatures and ortho views get DrawLayer.
    ''' </summary>
    Const ViewTypeOblique As String = "Oblique"
    Const ViewTypeOrtho As String = "DotNetOrtho"

#Region "IDockableWindowDef Members"

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Return "BlomURBEX"
        End Get
    End Property

    ''' <summary>
    ''' The host embeds the window by its native handle, which is converted to a 32-bit integer as
    ''' the interface requires.
    ''' </summary>
    ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            Return Me.Handle.ToInt32
        End Get
    End Property

    ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name1
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' The hook is the application. Document events are wired only when a document exists, so _doc
    ''' can remain Nothing.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        _application = CType(hook, IApplication)
        If Not _application.Document Is Nothing Then
            _doc = CType(_application.Document, IMxDocument)
            SetUpDocumentEvent(_doc)
        End If
        ' Finds the editor extension by its ProgID. SaveMeasurement calls _editor later without
        ' checking it.
        Dim uid As New ESRI.ArcGIS.esriSystem.UID
        uid.Value = "esriEditor.Editor"
        _editor = _application.FindExtensionByCLSID(uid)
    End Sub
    ''' <summary>
    ''' Unhooks the document events that OnCreate wired, but only if a document was captured.
    ''' </summary>
    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        If Not _doc Is Nothing Then
            SetDownDocumentEvents(_doc)
        End If

    End Sub

    ''' <summary>
    ''' Returns the viewer control, so code that reaches this window through the framework gets
    ''' direct access to the viewer.
    ''' </summary>
    ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            Return UrbexViewer1
        End Get
    End Property

#End Region

    Private Sub UrbexDockableWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' All seven measurement events pass their value and target table and field straight to
    ''' SaveMeasurement. The event type decides nothing here.
    ''' </summary>
    Private Sub UrbexViewer1_AreaMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.AreaMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Sub UrbexViewer1_BearingMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.BearingMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Sub UrbexViewer1_DistanceMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.DistanceMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Sub UrbexViewer1_ElevationMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.ElevationMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Sub UrbexViewer1_HeightMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.HeightMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Sub UrbexViewer1_LocationXMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.LocationXMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Sub UrbexViewer1_LocationYMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles UrbexViewer1.LocationYMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    ''' <summary>
    ''' A new layout can change which views are active. Bounds are therefore reset before being
    ''' re-read, and overlays are rebuilt from scratch.
    ''' </summary>
    Private Sub UrbexViewer1_LayoutChanged(ByVal layout As String) Handles UrbexViewer1.LayoutChanged
        Try
            InitializeAllBounds()
            UpdateAllBounds()
            RefreshMap()

            ' Removes every overlay layer before the name list is rebuilt. If overlays are off,
            ' nothing is added back, which leaves the views clear.
            UrbexViewer1.RemoveLayers(0, True, True, True)
            If _overlays = True Then
                InitLayerNames()
                GetLayerNames(Nothing)
                AddLayers(0, False)

                ' Returning inside the Try still runs the Finally, so the status bar is cleared
                ' even without a document.
                If _doc Is Nothing Then Return
                Dim sr As ISpatialReference = _doc.FocusMap.SpatialReference
                For i As Integer = 1 To 5
                    If UrbexViewer1.IsViewActive(i) = True Then
                        Dim queryFilter As IQueryFilter = GetQueryFilter(i, sr)
                        If queryFilter IsNot Nothing Then
                            AddFeatures(i, queryFilter)
                            ' Oblique imagery needs features transformed into image space, while
                            ' ortho views draw the layer directly.
                            Dim bOblique As Boolean = (UrbexViewer1.GetViewType(i) = ViewTypeOblique)
                            For Each layername As String In _layernames
                                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & i & " from layer " & layername & " ..."
                                If bOblique = True Then
                                    UrbexViewer1.TransformFeatures(layername, i, True)
                                Else
                                    UrbexViewer1.DrawLayer(layername, i, True)
                                End If
                            Next
                            UrbexViewer1.RepaintViewer(i)
                        End If
                    End If
                Next
            End If

        Finally
            ' Clears the progress text set in the loop, whether the rebuild finished or threw.
            _application.StatusBar.Message(0) = String.Empty
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes and redraws the extents only. The overlays are left untouched.
    ''' </summary>
    Private Sub UrbexViewer1_ModeChanged(ByVal mode As String, ByVal ViewIndex As Integer) Handles UrbexViewer1.ModeChanged
        Try
            InitializeAllBounds()
            UpdateAllBounds()
            RefreshMap()
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only the view that loaded is queried, and only when it is oblique.
    ''' </summary>
    Private Sub UrbexViewer1_ObliqueLoaded(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ulx As Double, ByVal uly As Double, ByVal urx As Double, ByVal ury As Double, ByVal llx As Double, ByVal lly As Double, ByVal lrx As Double, ByVal lry As Double, ByVal ViewIndex As Integer) Handles UrbexViewer1.ObliqueLoaded
        ' Unlike a layout change, the bounds are not reset here, so slots for views that are no
        ' longer active keep their last extent.
        Try
            UpdateAllBounds()
            RefreshMap()

            If _overlays = True Then
                If _doc Is Nothing Then Return
                Dim sr As ISpatialReference = _doc.FocusMap.SpatialReference
                If UrbexViewer1.IsViewActive(ViewIndex) = True AndAlso UrbexViewer1.GetViewType(ViewIndex) = ViewTypeOblique Then
                    Dim queryFilter As IQueryFilter = GetQueryFilter(ViewIndex, sr)
                    If queryFilter IsNot Nothing Then
                        AddFeatures(ViewIndex, queryFilter)
                        For Each layername As String In _layernames
                            _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & ViewIndex & " from layer " & layername & " ..."
                            UrbexViewer1.TransformFeatures(layername, ViewIndex, True)
                        Next
                        UrbexViewer1.RepaintViewer(ViewIndex)
                    End If
                End If
            End If

        Finally
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Stores the new permission and always clears the overlays. When permission is granted, it
    ''' rebuilds the layer list and fills every active view.
    ''' </summary>
    Private Sub UrbexViewer1_OverlaysPermissionChanged(ByVal accept As Boolean) Handles UrbexViewer1.OverlaysPermissionChanged
        Try
            _overlays = accept
            UrbexViewer1.RemoveLayers(0, True, True, True)
            If _overlays = True Then
                InitLayerNames()
                GetLayerNames(Nothing)
                AddLayers(0, False)

                If _doc Is Nothing Then Return
                Dim sr As ISpatialReference = _doc.FocusMap.SpatialReference
                For i As Integer = 1 To 5
                    If UrbexViewer1.IsViewActive(i) = True Then
                        Console.WriteLine(i.ToString + " is active view")
                        Dim queryFilter As IQueryFilter = GetQueryFilter(i, sr)
                        If queryFilter IsNot Nothing Then
                            AddFeatures(i, queryFilter)
                            Dim bOblique As Boolean = (UrbexViewer1.GetViewType(i) = ViewTypeOblique)
                            For Each layername As String In _layernames
                                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & i & " from layer " & layername & " ..."
                                If bOblique = True Then
                                    UrbexViewer1.TransformFeatures(layername, i, True)
                                Else
                                    UrbexViewer1.DrawLayer(layername, i, True)
                                End If
                            Next
                            ' After the transform, oblique views are redrawn while ortho views are
                            ' only repainted. The layout and extent handlers repaint in both
                            ' cases.
                            If bOblique = True Then
                                UrbexViewer1.RedrawViewer(i)
                            Else
                                UrbexViewer1.RepaintViewer(i)
                            End If
                        End If
                    End If
                Next
            End If
        Finally
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    Private Sub UrbexViewer1_SelectedPointChanged(ByVal x As Double, ByVal y As Double) Handles UrbexViewer1.SelectedPointChanged
        Try
            ' True when either coordinate differs. NaN differs from everything, so the first event
            ' after start-up always stores the point and redraws.
            If _selectedx <> x Or _selectedy <> y Then
                _selectedx = x
                _selectedy = y
                RefreshMap()
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Fired when a view pans or zooms. It updates the bounds and the selected point, may recenter
    ''' the map, and refreshes overlays for ortho views only.
    ''' </summary>
    Private Sub UrbexViewer1_ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer) Handles UrbexViewer1.ExtentChanged
        Try
            UpdateAllBounds()
            ' Only events from view index 3 update the stored selected point. Events from other
            ' views leave the cross where it was.
            If ViewIndex = 3 Then
                If _selectedx <> x Or _selectedy <> y Then
                    _selectedx = x
                    _selectedy = y
                End If
            End If
            RefreshMap()
            ' The map is recentered only when the viewer option is on and the event came from the
            ' view the viewer reports as main.
            If UrbexViewer1.CenterMapAtView = True AndAlso UrbexViewer1.IsViewMain(ViewIndex) = True Then
                CenterMap(x, y)
            End If

            If _overlays = True Then
                If _doc Is Nothing Then Return
                Dim sr As ISpatialReference = _doc.FocusMap.SpatialReference
                For i As Integer = 1 To 5
                    ' Oblique views are skipped here. Their overlays are filled in the
                    ' ObliqueLoaded handler once the image has loaded.
                    If UrbexViewer1.IsViewActive(i) = True AndAlso UrbexViewer1.GetViewType(i) = ViewTypeOrtho Then
                        Dim queryFilter As IQueryFilter = GetQueryFilter(i, sr)
                        If queryFilter IsNot Nothing Then
                            AddFeatures(i, queryFilter)
                            For Each layername As String In _layernames
                                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & i & " from layer " & layername & " ..."
                                UrbexViewer1.DrawLayer(layername, i, True)
                            Next
                            UrbexViewer1.RepaintViewer(i)
                        End If
                    End If
                Next
            End If

        Finally
            ' This is the only Finally that guards _application, so an extent event that arrives
            ' before OnCreate does not fail while clearing the status bar.
            If Not _application Is Nothing Then
                _application.StatusBar.Message(0) = String.Empty
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while overlays are not permitted. Otherwise it performs the same full rebuild
    ''' as a permission change.
    ''' </summary>
    Private Sub UrbexViewer1_ReloadOverlaysClicked() Handles UrbexViewer1.ReloadOverlaysClicked
        Try
            If _overlays = False Then Return

            UrbexViewer1.RemoveLayers(0, True, True, True)
            InitLayerNames()
            GetLayerNames(Nothing)
            AddLayers(0, False)

            If _doc Is Nothing Then Return
            Dim sr As ISpatialReference = _doc.FocusMap.SpatialReference
            For i As Integer = 1 To 5
                If UrbexViewer1.IsViewActive(i) = True Then
                    Dim queryFilter As IQueryFilter = GetQueryFilter(i, sr)
                    If queryFilter IsNot Nothing Then
                        AddFeatures(i, queryFilter)
                        Dim bOblique As Boolean = (UrbexViewer1.GetViewType(i) = ViewTypeOblique)
                        For Each layername As String In _layernames
                            _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & i & " from layer " & layername & " ..."
                            If bOblique = True Then
                                UrbexViewer1.TransformFeatures(layername, i, True)
                            Else
                                UrbexViewer1.DrawLayer(layername, i, True)
                            End If
                        Next
                        If bOblique = True Then
                            UrbexViewer1.RedrawViewer(i)
                        Else
                            UrbexViewer1.RepaintViewer(i)
                        End If
                    End If
                End If
            Next

        Finally
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' UpdateAllBounds writes only the active views. Replacing the arrays first drops extents left
    ''' over from views that are no longer active.
    ''' </summary>
    Private Sub InitializeAllBounds()
        _innerBounds = New Bound() {New Bound(), New Bound(), New Bound(), New Bound(), New Bound()}
        _outerBounds = New Bound() {New Bound(), New Bound(), New Bound(), New Bound(), New Bound()}
    End Sub

    ''' <summary>
    ''' Copies the viewer's total-extent corners for one view into its slot. For example, ViewIndex
    ''' 2 is stored in _outerBounds(1).
    ''' </summary>
    Private Sub TotalExtentChanged(ByVal ViewIndex As Integer)
        Dim totalExtent As New Bound
        totalExtent.SetValues(UrbexViewer1.GetTotalULx(ViewIndex), UrbexViewer1.GetTotalULy(ViewIndex), _
                              UrbexViewer1.GetTotalURx(ViewIndex), UrbexViewer1.GetTotalURy(ViewIndex), _
                              UrbexViewer1.GetTotalLRx(ViewIndex), UrbexViewer1.GetTotalLRy(ViewIndex), _
                              UrbexViewer1.GetTotalLLx(ViewIndex), UrbexViewer1.GetTotalLLy(ViewIndex))
        _outerBounds(ViewIndex - 1) = totalExtent
    End Sub

    Private Sub VisibleExtentChanged(ByVal ViewIndex As Integer)
        Dim visibleExtent As New Bound()
        visibleExtent.SetValues(UrbexViewer1.GetVisibleULx(ViewIndex), _
                                UrbexViewer1.GetVisibleULy(ViewIndex), UrbexViewer1.GetVisibleURx(ViewIndex), _
                                UrbexViewer1.GetVisibleURy(ViewIndex), UrbexViewer1.GetVisibleLRx(ViewIndex), _
                                UrbexViewer1.GetVisibleLRy(ViewIndex), UrbexViewer1.GetVisibleLLx(ViewIndex), _
                                UrbexViewer1.GetVisibleLLy(ViewIndex))
        _innerBounds(ViewIndex - 1) = visibleExtent
    End Sub

    ''' <summary>
    ''' Only active views among indexes 1 to 5 are read. Inactive slots keep whatever Bound they
    ''' held before.
    ''' </summary>
    Private Sub UpdateAllBounds()
        For i As Integer = 1 To 5
            If UrbexViewer1.IsViewActive(i) = True Then
                Me.TotalExtentChanged(i)
                Me.VisibleExtentChanged(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes all previously drawn named elements and then redraws them. Without the delete, each
    ''' refresh would stack another copy of every outline and cross.
    ''' </summary>
    Private Sub RefreshMap()
        DeleteGraphics("Blom")

        For i As Integer = 0 To 4

            Dim drawLineVisibleExtents As Boolean = True
            ' The red visible-extent outline is drawn only when the viewer option is on and the
            ' slot reports Initialized.
            drawLineVisibleExtents = UrbexViewer1.ShowVisibleExtents = True And _innerBounds(i).Initialized = True
            If drawLineVisibleExtents Then
                DrawExtent(_innerBounds(i).ULx, _innerBounds(i).ULy, _innerBounds(i).URx, _innerBounds(i).URy, _
                           _innerBounds(i).LRx, _innerBounds(i).LRy, _innerBounds(i).LLx, _
                           _innerBounds(i).LLy, "red")
            End If

            Dim drawLineTotalExtents As Boolean = True
            drawLineTotalExtents = UrbexViewer1.ShowTotalExtents = True And _outerBounds(i).Initialized = True
            If drawLineTotalExtents Then
                DrawExtent(_outerBounds(i).ULx, _outerBounds(i).ULy, _outerBounds(i).URx, _outerBounds(i).URy, _
                           _outerBounds(i).LRx, _outerBounds(i).LRy, _outerBounds(i).LLx, _
                           _outerBounds(i).LLy, "blue")
            End If

        Next
        'draw selected point
        If Double.IsNaN(_selectedx) = False And Double.IsNaN(_selectedy) = False Then
            DrawPoint(_selectedx, _selectedy)
        End If

    End Sub

    ''' <summary>
    ''' Walks every element in the focus map's graphics container and deletes those whose element
    ''' name matches. DrawExtent and DrawPoint give their elements the same name that RefreshMap
    ''' passes here.
    ''' </summary>
    Private Sub DeleteGraphics(ByVal name As String)
        If _doc Is Nothing Then Return
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = _
            CType(_doc.FocusMap, IActiveView).GraphicsContainer

        pGraphicsContainer.Reset()
        Dim pElement As IElement = pGraphicsContainer.Next()
        While (Not pElement Is Nothing)
            If CType(pElement, IElementProperties).Name = name Then
                pGraphicsContainer.DeleteElement(pElement)
            End If

            pElement = pGraphicsContainer.Next()
        End While

        pGraphicsContainer = Nothing
    End Sub
    ''' <summary>
    ''' Draws one view extent as an unfilled outline polygon in the focus map's spatial reference.
    ''' </summary>
    Private Sub DrawExtent(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, _
                           ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, _
                           ByVal color As String)

        ' Any failure while drawing is swallowed, so that outline is silently missing.
        Try
            If _doc Is Nothing Then Return
            Dim polyElement As IElement = New PolygonElement
            polyElement.Geometry = CreatePolygon(ULx, ULy, URx, URy, LRx, LRy, LLx, LLy, _
                                                  _doc.FocusMap.SpatialReference)
            Dim simpleFillSymbol As ISimpleFillSymbol = New SimpleFillSymbol
            Dim rgbColor As IRgbColor = New RgbColor
            ' Only the exact string red gives red. Any other value gives blue.
            If color = "red" Then
                rgbColor.Blue = 0
                rgbColor.Green = 0
                rgbColor.Red = 255
            Else
                rgbColor.Blue = 255
                rgbColor.Green = 0
                rgbColor.Red = 0
            End If
            ' A null fill leaves only the 2-point outline visible, so the map underneath remains
            ' readable.
            simpleFillSymbol.Style = esriSimpleFillStyle.esriSFSNull
            Dim pLineSymbol As ILineSymbol = New SimpleLineSymbol
            pLineSymbol.Color = rgbColor
            pLineSymbol.Width = 2
            simpleFillSymbol.Outline = pLineSymbol

            CType(polyElement, IFillShapeElement).Symbol = simpleFillSymbol
            CType(polyElement, IElementProperties).Name = "Blom"
            ' Index 0 is the z-order argument, and each outline triggers a partial refresh of the
            ' graphics phase only.
            CType(_doc.FocusMap, IActiveView).GraphicsContainer.AddElement(polyElement, 0)
            CType(_doc.FocusMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Draws the selected point as a red cross of size 20, named like the outlines so that
    ''' DeleteGraphics removes it on the next refresh.
    ''' </summary>
    Private Sub DrawPoint(ByVal x As Double, ByVal y As Double)
        Try
            If _doc Is Nothing Then Return
            Dim pointElement As IElement = New MarkerElement
            Dim thePoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            Dim markerSymbol As IMarkerSymbol = New SimpleMarkerSymbol
            Dim rgbColor As IRgbColor = New RgbColor
            rgbColor.Blue = 0
            rgbColor.Green = 0
            rgbColor.Red = 255
            thePoint.X = x
            thePoint.Y = y
            pointElement.Geometry = thePoint
            markerSymbol.Color = rgbColor
            markerSymbol.Size = 20
            CType(markerSymbol, ISimpleMarkerSymbol).Style = esriSimpleMarkerStyle.esriSMSCross
            CType(pointElement, IMarkerElement).Symbol = markerSymbol
            CType(pointElement, IElementProperties).Name = "Blom"
            CType(_doc.FocusMap, IActiveView).GraphicsContainer.AddElement(pointElement, 0)
            CType(_doc.FocusMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        Catch ex As Exception
            ' Unlike DrawExtent, a failure here is shown to the user.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' creates a polygon piped through the corners: UL, UR, LR, LL in that order.
    ''' </summary>
    Private Function CreatePolygon(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, _
                                   ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, _
                                   ByRef sr As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geometry.IPolygon
        ' The bridge writes the WKS array into the polygon in one call. The spatial reference is
        ' set on the collection first, so the returned polygon carries it.
        Dim geomBridge As IGeometryBridge2 = New GeometryEnvironment
        Dim pointColl As IPointCollection4 = New Polygon
        pointColl.SpatialReference = sr


        ' Five vertices for four corners: vertices(4) repeats UL so the ring closes. For example,
        ' corners (0,10), (10,10), (10,0), (0,0) become a five-point ring ending at (0,10).
        Dim numVertices As Long = 5
        Dim vertices(numVertices - 1) As WKSPoint
        vertices(0) = New WKSPoint()
        vertices(0).X = ULx
        vertices(0).Y = ULy

        vertices(1) = New WKSPoint()
        vertices(1).X = URx
        vertices(1).Y = URy

        vertices(2) = New WKSPoint()
        vertices(2).X = LRx
        vertices(2).Y = LRy

        vertices(3) = New WKSPoint()
        vertices(3).X = LLx
        vertices(3).Y = LLy

        vertices(4) = New WKSPoint()
        vertices(4).X = ULx
        vertices(4).Y = ULy

        geomBridge.SetWKSPoints(pointColl, vertices)
        Return pointColl
    End Function

    ''' <summary>
    ''' A new document starts with no stale extents. The outlines are redrawn and the viewer's table
    ''' info is rebuilt from the new map.
    ''' </summary>
    Private Sub OnNewDocument()
        InitializeAllBounds()
        UpdateAllBounds()
        RefreshMap()
        SetTableInfo()
    End Sub
    ''' <summary>
    ''' Same sequence as for a new document, because the opened document brings a different map and
    ''' layer set.
    ''' </summary>
    Private Sub OnOpenDocument()
        InitializeAllBounds()
        UpdateAllBounds()
        RefreshMap()
        SetTableInfo()
    End Sub

    ''' <summary>
    ''' When the map redraws and the viewer option is on, the viewer is moved to the center of the
    ''' map extent.
    ''' </summary>
    Private Sub OnViewRefreshed(ByVal view As ESRI.ArcGIS.Carto.IActiveView, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase, ByVal Data As Object, ByVal envelope As ESRI.ArcGIS.Geometry.IEnvelope)
        If UrbexViewer1.CenterViewAtMap = False Then
            Return
        End If

        If _doc Is Nothing Then Return
        Dim env As IEnvelope = CType(_doc.FocusMap, IActiveView).Extent
        ' The center is the midpoint of each axis. For example, XMin 100 and XMax 300 give xCenter
        ' 200.
        Dim xCenter As Double = (env.XMin + env.XMax) / 2
        Dim yCenter As Double = (env.YMin + env.YMax) / 2
        ' Skips GoToCoord when the viewer reports the center as near its last coordinate, using 30
        ' as the argument.
        If UrbexViewer1.IsNearToLastCoord(xCenter, yCenter, 30) Then
            Return
        End If
        UrbexViewer1.GoToCoord(xCenter, yCenter)
    End Sub
    ''' <summary>
    ''' Skipped when there is no document or the map has no layers.
    ''' </summary>
    Private Sub CenterMap(ByVal x As Double, ByVal y As Double)
        If _doc Is Nothing Then Return
        If _doc.FocusMap.LayerCount = 0 Then Return

        Dim p As IPoint = New ESRI.ArcGIS.Geometry.Point
        p.SpatialReference = _doc.FocusMap.SpatialReference
        p.PutCoords(x, y)

        Dim env As IEnvelope = CType(_doc.FocusMap, IActiveView).Extent
        ' CenterAt keeps the envelope's width and height and moves only its center. For example, 0
        ' to 1000 centered at x 2000 becomes 1500 to 2500. A full refresh follows.
        env.CenterAt(p)
        CType(_doc.FocusMap, IActiveView).Extent = env
        CType(_doc.FocusMap, IActiveView).Refresh()
    End Sub

    ''' <summary>
    ''' A new list replaces the old one, so names from earlier rebuilds do not accumulate.
    ''' </summary>
    Private Sub InitLayerNames()
        _layernames = New Generic.List(Of String)
    End Sub
    ''' <summary>
    ''' gets the names of the layers in the focus map
    ''' </summary>
    ''' <remarks>this is a recursive function, group layers are processed by calling this function for the group layer's sub layers.
    ''' layers which are not visible are skipped.<value>layer</value> will be overwritten after the call. 
    ''' the layer is set to nothing when the call did not come from the function itself</remarks>
    Private Sub GetLayerNames(ByRef layer As ILayer)
        If _doc Is Nothing Then Return

        Dim map As IMap = _doc.FocusMap
        ' A Nothing argument means a top-level call. The loop then reuses the ByRef parameter as
        ' its own variable while visiting each map layer.
        If layer Is Nothing Then
            ' Walks the layers from the last index to the first, so the list ends up in reverse
            ' map order.
            For i As Int32 = map.LayerCount - 1 To 0 Step -1
                layer = map.Layer(i)
                ' Only one level of grouping is expanded. A group layer inside a group reaches the
                ' else branch, fails the feature-layer check and is dropped. The visibility of the
                ' group itself is not checked.
                If TypeOf layer Is IGroupLayer Then
                    For j As Int32 = CType(layer, ICompositeLayer).Count - 1 To 0 Step -1
                        GetLayerNames(CType(layer, ICompositeLayer).Layer(j))
                    Next
                Else
                    GetLayerNames(layer)
                End If
            Next

        Else
            ' Only visible geographic feature layers are kept. Rasters, groups and hidden layers
            ' return without adding a name.
            If Not TypeOf layer Is IFeatureLayer Then Return
            If Not TypeOf layer Is IGeoFeatureLayer Then Return
            If Not layer.Visible = True Then Return

            ' The name is added as is. Two visible layers with the same name produce two identical
            ' entries.
            _layernames.Add(layer.Name)
        End If
    End Sub

    ''' <summary>
    ''' Registers each collected layer name with the viewer as a vector layer, then applies a style
    ''' taken from the matching map layer when one is found by name.
    ''' </summary>
    Private Sub AddLayers(ByVal viewIndex As Integer, ByVal activeViews As Boolean)
        Dim map As IMap = _doc.FocusMap

        For Each layerName As String In _layernames
            UrbexViewer1.AddVectorLayer(layerName, viewIndex, activeViews, False, False)
            'apply style to internal vector layers
            Dim layer As ILayer = GetLayerByName(map, layerName, Nothing)
            If layer IsNot Nothing Then
                Styles.SetVectorLayerStyle(UrbexViewer1, layer)
            End If
        Next
    End Sub

    Private Sub RemoveAllFeatures(ByVal viewIndex As Integer)
        For Each layerName As String In _layernames
            UrbexViewer1.RemoveAllFeatures(layerName, viewIndex, False)
        Next
    End Sub
    ''' <summary>
    ''' Builds an intersects filter from the axis-aligned envelope around the view's four
    ''' total-extent corners, so a rotated or skewed footprint is covered by its bounding box.
    ''' </summary>
    Private Function GetQueryFilter(ByVal viewIndex As Integer, ByRef sr As ISpatialReference) As IQueryFilter

        Dim ulx, uly, urx, ury, lrx, lry, llx, lly As Double
        ulx = UrbexViewer1.GetTotalULx(viewIndex)
        uly = UrbexViewer1.GetTotalULy(viewIndex)
        urx = UrbexViewer1.GetTotalURx(viewIndex)
        ury = UrbexViewer1.GetTotalURy(viewIndex)
        llx = UrbexViewer1.GetTotalLLx(viewIndex)
        lly = UrbexViewer1.GetTotalLLy(viewIndex)
        lrx = UrbexViewer1.GetTotalLRx(viewIndex)
        lry = UrbexViewer1.GetTotalLRy(viewIndex)

        ' For example, UL (100,200), UR (150,210), LR (160,120) and LL (90,110) give xMin 90, xMax
        ' 160, yMin 110 and yMax 210.
        Dim xMin As Double = GetMin(ulx, urx, llx, lrx)
        Dim xMax As Double = GetMax(ulx, urx, llx, lrx)
        Dim yMax As Double = GetMax(uly, ury, lly, lry)
        Dim yMin As Double = GetMin(uly, ury, lly, lry)

        Dim filter As ISpatialFilter = New SpatialFilter
        Dim env As IEnvelope = New Envelope

        env.PutCoords(xMin, yMin, xMax, yMax)

        filter.Geometry = env
        ' Any feature that touches or overlaps the box is returned, not only features fully inside
        ' it.
        filter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

        Return filter
    End Function

    ''' <summary>
    ''' Keeps the largest of four values by comparing against a running result. A NaN in v1 stays
    ''' the result, because every comparison with NaN is false.
    ''' </summary>
    Private Function GetMax(ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double, ByVal v4 As Double) As Double
        Dim m As Double = v1
        If v2 > m Then m = v2
        If v3 > m Then m = v3
        If v4 > m Then m = v4
        Return m
    End Function

    Private Function GetMin(ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double, ByVal v4 As Double) As Double
        Dim m As Double = v1
        If v2 < m Then m = v2
        If v3 < m Then m = v3
        If v4 < m Then m = v4
        Return m
    End Function
    Private Function EnvelopeContains(ByVal x As Double, ByVal y As Double, ByRef envelope As IEnvelope) As Boolean
        If Not (x >= envelope.XMin) OrElse Not (x <= envelope.XMax) OrElse Not (y >= envelope.YMin) OrElse Not (y <= envelope.YMax) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' For each collected layer name, it clears that layer's features in the view and re-adds
    ''' features from the matching visible map layer that pass the filter.
    ''' </summary>
    Private Sub AddFeatures(ByVal viewIndex As Integer, ByRef queryFilter As IQueryFilter)
        If _doc Is Nothing Then Return
        Dim layer As ILayer
        Dim map As IMap = _doc.FocusMap

        Dim mapSR As ISpatialReference = map.SpatialReference
        For Each layername As String In _layernames
            ' The view is emptied before it is refilled, so a repeated query does not add
            ' duplicate features.
            UrbexViewer1.RemoveAllFeatures(layername, viewIndex, True)
            UrbexViewer1.ClearLayer(layername, viewIndex, True)
            layer = GetLayerByName(map, layername, Nothing)
            If layer IsNot Nothing AndAlso layer.Visible = True Then
                OverlayVectorLayer(layer, queryFilter, viewIndex, mapSR)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Reads the features that match the filter, brings each geometry into the map's spatial
    ''' reference, and passes the vertices to the viewer in a way that depends on the geometry type.
    ''' </summary>
    Private Sub OverlayVectorLayer(ByVal layer As ILayer, ByVal pQueryFilter As IQueryFilter, ByVal viewIndex As Integer, ByVal sr As ISpatialReference)
        If Not TypeOf layer Is IFeatureLayer Then Return
        If Not TypeOf layer Is IGeoFeatureLayer Then Return
        If Not layer.Valid Then Return

        Dim bAddedVertex As Boolean = False

        Dim cursor As IFeatureCursor
        Dim feature As IFeature
        Dim geometry As IGeometry

        ' If the search fails, the layer is skipped silently.
        Try
            ' False asks for a non-recycling cursor, so each feature fetched is its own object.
            cursor = CType(layer, IFeatureLayer).FeatureClass.Search(pQueryFilter, False)
            feature = cursor.NextFeature
        Catch ex As Exception
            Return
        End Try

        ' The Try has no Catch. If a feature throws, the Finally still fetches the next one, but
        ' the exception then leaves the method, so the remaining features and the final point
        ' emission are skipped.
        While Not feature Is Nothing
            Try
                geometry = feature.Shape
                Dim spatRefName As String = geometry.SpatialReference.Name
                'for some media imported with addwatermark command, geometry had unknown spatial reference
                If spatRefName = "Unknown" Then
                    'assign geometry the baseline spatial reference
                    geometry.SpatialReference = sr
                    spatRefName = sr.Name
                End If
                ' Projects only when both references are known and their names differ. Geometry
                ' that arrived without a reference was already given the map's reference above.
                If spatRefName <> "Unknown" And sr.Name <> "Unknown" And spatRefName <> sr.Name Then
                    geometry.Project(sr)
                End If

                Dim pointObject As IPoint
                Dim multipointObject As IMultipoint
                Dim pointCollectionObject As IPointCollection
                Dim pointCollectionPoints As IPointCollection
                Dim iPointCounter As Integer
                Dim polylineObject As IPolyline
                Dim polygonObject As IPolygon4
                Dim exteriorRingBag As IGeometryBag
                Dim enumExteriorRings As IEnumGeometry
                Dim exteriorRing As IRing
                Dim exteriorRingPoints As IPointCollection
                Dim interiorRing As IRing
                Dim interiorRingBag As IGeometryBag
                Dim enumInteriorRings As IEnumGeometry
                Dim interiorRingPoints As IPointCollection
                Dim iCounter1 As Int32
                Dim iCounter2 As Int32
                Select Case geometry.GeometryType
                    Case esriGeometryType.esriGeometryPoint
                        pointObject = CType(geometry, IPoint)
                        ' Points and multipoints from every feature share one vertex batch. The
                        ' batch is started only once, and all points are emitted together after
                        ' the loop.
                        If bAddedVertex = False Then
                            UrbexViewer1.StartAddingVertexes()
                        End If
                        bAddedVertex = True
                        UrbexViewer1.AddVertex(pointObject.X, pointObject.Y)

                    Case esriGeometryType.esriGeometryMultipoint
                        multipointObject = CType(geometry, IMultipoint)
                        pointCollectionObject = CType(multipointObject, IPointCollection)
                        If bAddedVertex = False Then
                            UrbexViewer1.StartAddingVertexes()
                        End If
                        bAddedVertex = True
                        For iPointCounter = 0 To pointCollectionObject.PointCount - 1
                            UrbexViewer1.AddVertex(pointCollectionObject.Point(iPointCounter).X, pointCollectionObject.Point(iPointCounter).Y)
                        Next
                    Case esriGeometryType.esriGeometryPolyline
                        polylineObject = CType(geometry, IPolyline)
                        pointCollectionPoints = CType(polylineObject, IPointCollection)
                        ' Each polyline starts its own batch and is emitted right away as one
                        ' polyline in the view.
                        UrbexViewer1.StartAddingVertexes()
                        For iPointCounter = 0 To pointCollectionPoints.PointCount - 1
                            UrbexViewer1.AddVertex(pointCollectionPoints.Point(iPointCounter).X, pointCollectionPoints.Point(iPointCounter).Y)
                        Next
                        UrbexViewer1.AddPolylineFromVertexes(layer.Name, viewIndex, True, True)
                    Case esriGeometryType.esriGeometryPolygon
                        ' For each exterior ring, its vertices are sent and then each of its
                        ' interior rings as holes. EndPolygon then closes the whole feature, so
                        ' multipart polygons remain one feature.
                        polygonObject = CType(geometry, IPolygon4)
                        'Reference the polygon's exterior rings
                        exteriorRingBag = polygonObject.ExteriorRingBag
                        'Create an enumerator for the exterior ring bag
                        enumExteriorRings = CType(exteriorRingBag, IEnumGeometry)
                        enumExteriorRings.Reset()
                        'Query the next geometry off the exterior ring enumerator
                        exteriorRing = CType(enumExteriorRings.Next(), IRing)
                        Do Until exteriorRing Is Nothing
                            'Get the exterior ring as a point collection
                            exteriorRingPoints = CType(exteriorRing, IPointCollection)
                            'Reset the vertex key
                            UrbexViewer1.StartAddingVertexes()
                            For iCounter1 = 0 To exteriorRingPoints.PointCount - 1
                                'Add each point in the exterior ring to the feature accumulator
                                UrbexViewer1.AddVertex(exteriorRingPoints.Point(iCounter1).X, _
                                    exteriorRingPoints.Point(iCounter1).Y)
                            Next

                            'Add the encapsulated vertices to the exterior ring on the screen
                            UrbexViewer1.AddExteriorRingFromVertexes(viewIndex)
                            'Reference the interior ring bag to the polygon
                            interiorRingBag = polygonObject.InteriorRingBag(exteriorRing)
                            'Create an enumerator for the interior ring bag
                            enumInteriorRings = CType(interiorRingBag, IEnumGeometry)
                            enumInteriorRings.Reset()
                            'Query the next ring off the interior ring enumerator
                            interiorRing = CType(enumInteriorRings.Next(), IRing)
                            Do Until interiorRing Is Nothing
                                'Get the interior ring as a point collection
                                interiorRingPoints = CType(interiorRing, _
                                    IPointCollection)
                                'Reset the vertex key
                                UrbexViewer1.StartAddingVertexes()
                                For iCounter2 = 0 To interiorRingPoints.PointCount - 1
                                    'Add each point in the interior ring to the feature accumulator
                                    UrbexViewer1.AddVertex(interiorRingPoints.Point(iCounter2).X, _
                                        interiorRingPoints.Point(iCounter2).Y)
                                Next

                                'Add the encapsulated vertices to the interior ring on the screen
                                UrbexViewer1.AddInteriorRingFromVertexes(viewIndex)
                                'Query the next ring off the interior ring enumerator
                                interiorRing = CType(enumInteriorRings.Next, IRing)
                            Loop
                            'Query the next ring off the exterior ring enumerator
                            exteriorRing = CType(enumExteriorRings.Next(), IRing)
                        Loop
                        'End the feature
                        UrbexViewer1.EndPolygon(layer.Name, viewIndex, True, True)
                End Select
                ' Updated after every feature so the status bar shows progress during long layers.
                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & viewIndex & " from layer " & layer.Name & " ..."
            Finally
                feature = cursor.NextFeature
            End Try
        End While

        ' Emits the shared point batch once, and only when at least one point or multipoint
        ' feature was seen.
        If bAddedVertex = True Then
            UrbexViewer1.AddPointsFromVertexes(layer.Name, viewIndex, True, True)
        End If
    End Sub

#Region "CheckTablesAndFields"
    ''' <summary>
    ''' Rebuilds the viewer's list of tables from the current map.
    ''' </summary>
    Private Sub SetTableInfo()
        Try
            If _doc Is Nothing Then Exit Sub
            ' Clears the existing entries first, so calling this again after a document change
            ' does not leave stale tables.
            UrbexViewer1.RemoveAllTableInfo()
            Dim map As IMap = _doc.FocusMap
            Dim parentUrbexID As String = String.Empty
            ' Only top-level layers are passed here. A failure is shown to the user.
            For i As Integer = 0 To map.LayerCount - 1
                SetTableInfoForLayer(map.Layer(i), parentUrbexID)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one measured value into one field of every selected feature of a named layer. Each
    ''' failed check shows a message and stops before any edit.
    ''' </summary>
    Public Sub SaveMeasurement(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Dim startedEditing As Boolean = False
        Try
            ' Nothing is saved unless the viewer's save option is checked.
            If UrbexViewer1.SaveButtonChecked = False Then Exit Sub
            ' "<None>" means no target layer or field was chosen in the viewer.
            If tablename = "<None>" Or fieldname = "<None>" Then Exit Sub
            If _doc Is Nothing Then Return

            Dim map As IMap = _doc.FocusMap
            Dim layer As ILayer = GetLayerByName(map, tablename, Nothing)
            If layer Is Nothing Then
                MsgBox("Layer " & tablename & " not found", MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                Exit Sub
            End If

            ' The checks run in order: layer found, selectable, has a selection, feature layer,
            ' dataset. Each failure names the layer in a message.
            If Not TypeOf layer Is IFeatureSelection Then
                MsgBox("Layer " & tablename & " is not selectable", MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                Exit Sub
            End If

            Dim selectionSet As ISelectionSet = CType(layer, IFeatureSelection).SelectionSet
            If selectionSet.Count = 0 Then
                MsgBox("Layer " & tablename & " has no selection", MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                Exit Sub
            End If

            If Not TypeOf layer Is IFeatureLayer Then
                MsgBox("Layer " & tablename & " is not a IFeatureLayer", MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                Exit Sub
            End If

            Dim featureClass As IFeatureClass = CType(layer, IFeatureLayer).FeatureClass
            If Not TypeOf featureClass Is IDataset Then
                MsgBox("Layer " & tablename & " is not a IDataset", MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                Exit Sub
            End If
            Dim workspace As IWorkspace = CType(featureClass, IDataset).Workspace

            Dim fields As IFields = featureClass.Fields
            ' FindField returns -1 when no field has that name.
            Dim fieldIndex As Integer = fields.FindField(fieldname)
            If fieldIndex = -1 Then
                MsgBox("Field " & fieldname & " not found in layer " & tablename, MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                Exit Sub
            End If

            Dim fieldType As ESRI.ArcGIS.Geodatabase.esriFieldType = fields.Field(fieldIndex).Type
            ' Only integer, floating-point and string fields accept the value. Dates, blobs,
            ' geometry and other types are rejected with a message.
            Select Case fieldType
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeString
                    'valid field types, no need to do anything
                Case Else
                    MsgBox("Field " & fieldname & " in layer " & tablename & " is not a valid type for measurements", MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
                    Exit Sub
            End Select

            ' An edit session is started on the layer's workspace only when none is active. The
            ' flag records this so that the error path ends only a session opened here.
            If _editor.EditState <> esriEditState.esriStateEditing Then
                _editor.StartEditing(workspace)
                startedEditing = True
            End If

            ' All writes happen inside one edit operation, so the save is a single undoable step.
            _editor.StartOperation()
            Dim cursor As IFeatureCursor = Nothing
            ' A Nothing filter returns every row of the selection set, and the cursor comes back
            ' through the ByRef argument.
            selectionSet.Search(Nothing, False, cursor)

            Dim feature As IFeature = cursor.NextFeature
            Do While Not feature Is Nothing
                ' Every selected feature receives the same value. For example, three selected
                ' parcels and a measure of 12.5 give three stores of 12.5.
                feature.Value(fieldIndex) = measure
                feature.Store()
                feature = cursor.NextFeature
            Loop

            ' Closes the operation under the label shown in the undo list, then stops the session
            ' with edits saved.
            _editor.StopOperation("Save measurement")
            _editor.StopEditing(True)

        Catch ex As Exception
            ' A failed save is undone: its edit operation is aborted and a session that it started
            ' is ended unsaved, while the user's own session stays open. The user is told.
            If _editor.EditState = esriEditState.esriStateEditing Then _editor.AbortOperation()
            If startedEditing Then _editor.StopEditing(False)
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "BlomURBEX plug-in")
        End Try

    End Sub

#End Region
End Class
