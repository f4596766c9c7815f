Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Summary description for UrbexTool.
''' </summary>
<ComClass(UrbexTool.ClassId, UrbexTool.InterfaceId, UrbexTool.EventsId)> _
<ProgId("Urbex20ForArcMap.UrbexTool")> _
Partial Public NotInheritable Class UrbexTool
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "B6691D06-2632-4d16-9BD3-A8394085ED51"
    Public Const InterfaceId As String = "FEFD45FA-7ED3-4846-9C8A-751F13A1D383"
    Public Const EventsId As String = "FEA2852E-EB01-4087-BF01-03563841DB37"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes, giving for example
        ' HKEY_CLASSES_ROOT\CLSID\{B6691D06-2632-4d16-9BD3-A8394085ED51}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As IApplication
    ' dockable window we control
    Private m_dockableWindow As IDockableWindow
    Private m_doc As IMxDocument
    ''' <summary>
    ''' This must match the GUID in UrbexShowViewerCommand so that the tool and the command act
    ''' on the same panel.
    ''' </summary>
    Private Const DockableWindowGuid As String = "{FE44427C-F1AE-411c-9961-88FE20ACA818}"

    Public Sub New()
        ' Use m_* to define the item's properties that will be shown in the UI
        MyBase.m_category = "Fentafen"
        MyBase.m_caption = "Select FentafenURBEX point in map"
        MyBase.m_message = "Tool to select a point the map and show matching FentafenURBEX imagery"
        MyBase.m_toolTip = "Select FentafenURBEX point in map"
        MyBase.m_name = "Fentafen_UrbexTool2"

        Try
            'Requires an embedded bitmap to work

            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
            ' The resource names follow the class name, here "UrbexTool.bmp" and
            ' "UrbexTool.cur". Both loads share one Try, so a missing bitmap also skips the
            ' cursor and leaves m_cursor unset.
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)

            m_cursor = New Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name & ".cur")

        Catch e As Exception
            Trace.WriteLine(e.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)

            ' Set m_enabled to True if this is a Map/PageLayout Document (IMxDocument type),
            ' it's False otherwise.
            If TypeOf hook Is IMxApplication Then
                If Not m_application.Document Is Nothing Then
                    SetupDockableWindow()
                    ' The tool is enabled only if the viewer window was found. Every click
                    ' relies on that window.
                    MyBase.m_enabled = Not m_dockableWindow Is Nothing
                Else
                    MyBase.m_enabled = False
                End If
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    ''' <summary>
    ''' The work happens on mouse release. X and Y are screen pixels of the release point.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' The document is read again on each click because SetTableInfo uses m_doc and
            ' must see the current document.
            m_doc = CType(m_application.Document, IMxDocument)

            If m_doc.Maps.Count = 0 Then
                Return
            End If

            ' This is the application state dependant active datafocus map
            Dim map As IMap = m_doc.FocusMap

            ' If there is no active datafocus map, there's nothing to click
            If map Is Nothing Then
                Return
            End If

            ' Without a spatial reference the click is ignored. The viewer does not move and
            ' the table is left as it was.
            If map.SpatialReference Is Nothing Then
                Return
            End If


            'Convert the location of the user click from screen to map coordinates
            Dim point As IPoint = CType(map, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)


            'Go to point in the Urbex viewer
            If Not m_dockableWindow Is Nothing Then

                ' UserData must be an Urbex20.UrbexViewer, or the cast throws and the message
                ' box shows the error. The viewer moves first, then the table is cleared and
                ' refilled, so no rows from the previous click remain.
                CType(m_dockableWindow.UserData, Urbex20.UrbexViewer).GoToCoord(point.X, point.Y)
                'Update table
                CType(m_dockableWindow.UserData, Urbex20.UrbexViewer).RemoveAllTableInfo()
                SetTableInfo()

            End If

        Catch ex As Exception
            ' Any error is shown to the user here and not passed on to ArcMap.
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub SetupDockableWindow()
        If m_dockableWindow Is Nothing Then
            ' Get the dockable window manager
            Dim windowManager As IDockableWindowManager = CType(m_application, IDockableWindowManager)
            If windowManager IsNot Nothing Then
                Dim dockableWindowID As UID = New UIDClass()
                dockableWindowID.Value = DockableWindowGuid
                m_dockableWindow = windowManager.GetDockableWindow(dockableWindowID)
            End If
        End If
    End Sub

    Private Sub SetTableInfo()
        ' An error while filling is shown to the user. The viewer has already moved, and the
        ' table keeps whatever rows were added before the failure.
        Try
            ' m_doc is only set in OnMouseUp, so this returns when the method is called before
            ' any click.
            If m_doc Is Nothing Then Exit Sub

            Dim map As IMap = m_doc.FocusMap
            Dim parentUrbexID As String = String.Empty

            ' Iterate over map layers
            For i As Integer = 0 To map.LayerCount - 1
                ' Layers are visited by index from 0 to LayerCount - 1. A map with no layers
                ' leaves the just-cleared table empty.
                SetTableInfoForLayer(map.Layer(i), parentUrbexID)
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

End Class
