Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Summary description for UrbexShowViewerCommand.
''' </summary>
<ComClass(UrbexShowViewerCommand.ClassId, UrbexShowViewerCommand.InterfaceId, UrbexShowViewerCommand.EventsId)> _
<ProgId("Urbex20ForArcMap.UrbexShowViewerCommand")> _
Public NotInheritable Class UrbexShowViewerCommand
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "873b10dd-0829-468b-be7c-287d7e121844"
    Public Const InterfaceId As String = "6dece919-1d68-4dcf-9f40-fcefee803a92"
    Public Const EventsId As String = "06f07fe0-02c9-4deb-9956-928b2fefd7ae"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes, so the key wraps the GUID in single braces, for
        ' example HKEY_CLASSES_ROOT\CLSID\{873b10dd-0829-468b-be7c-287d7e121844}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering the class under the ArcMap commands category is what makes ArcMap list
        ' and load it as a command.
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
    ''' This must equal the GUID the viewer window is registered under. UrbexTool looks up the
    ''' same window with the same value.
    ''' </summary>
    Private Const DockableWindowGuid As String = "{FE44427C-F1AE-411c-9961-88FE20ACA818}"

    Public Sub New()
        ' Use m_* to define the item's properties that will be shown in the UI
        m_category = "Fentafen"
        m_caption = "Show FentafenURBEX Window"
        m_message = "Command shows FentafenURBEX dockable window"
        m_toolTip = "Show FentafenURBEX Window"
        m_name = "Fentafen_UrbexShowViewerCommand2"

        Try
            'Requires an embedded bitmap to work
            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
            ' The resource name follows the class name, here "UrbexShowViewerCommand.bmp". If
            ' it is not embedded, the error is only traced and the command is still created
            ' without an image.
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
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
                ' The window is looked up only when a document exists, and the command stays
                ' disabled unless that lookup returned a window.
                If Not m_application.Document Is Nothing Then
                    SetupDockableWindow()
                    m_enabled = Not m_dockableWindow Is Nothing
                Else
                    m_enabled = False
                End If
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' Each click docks the viewer panel on the left side and shows it, also after it was closed.
        m_dockableWindow.Dock(esriDockFlags.esriDockLeft)
        m_dockableWindow.Show(True)
    End Sub

    Private Sub SetupDockableWindow()
        ' The lookup runs only while no window is held, so later calls keep the window already
        ' found.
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

End Class
