' A plain stand-in for ArcMap's ArcObjects (esriSystem, Framework and ArcMapUI), with the host
' part that plays ArcMap itself: the application, its frame, its document and its add-in loading.
' ArcMap is not rebuilt: this holds only what the add-in calls and what ArcMap does around it.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

Namespace ESRI.ArcGIS.esriSystem

    Public Class UID
        Public Property Value As Object
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Interface IExtension
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
    End Interface

    Public Enum esriDockFlags
        esriDockLeft = 2
    End Enum

    Public Interface IDockableWindow
        Sub Dock(ByVal dockFlags As esriDockFlags)
        Sub Show(ByVal show As Boolean)
        ReadOnly Property UserData As Object
    End Interface

    Public Interface IDockableWindowManager
        Function GetDockableWindow(ByVal guid As UID) As IDockableWindow
    End Interface

    Public Interface IDockableWindowDef
        ReadOnly Property Caption As String
        ReadOnly Property ChildHWND As Integer
        ReadOnly Property Name1 As String
        Sub OnCreate(ByVal hook As Object)
        Sub OnDestroy()
        ReadOnly Property UserData As Object
    End Interface

    Public Class StatusBar
        Implements IStatusBar
        Private ReadOnly m_messages As New Dictionary(Of Integer, String)

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim text As String = Nothing
                m_messages.TryGetValue(pane, text)
                Return text
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
            End Set
        End Property
    End Class

    ''' <summary>A loaded dockable window. Docking places its control in the ArcMap frame.</summary>
    Public Class DockableWindow
        Implements IDockableWindow
        Public ReadOnly Definition As IDockableWindowDef
        Public ReadOnly ClassId As Guid
        Private ReadOnly m_frame As Form

        Public Sub New(ByVal definition As IDockableWindowDef, ByVal classId As Guid, ByVal frame As Form)
            Me.Definition = definition
            Me.ClassId = classId
            m_frame = frame
        End Sub

        Public Sub Dock(ByVal dockFlags As esriDockFlags) Implements IDockableWindow.Dock
            ' ArcMap re-parents the window by its handle. Mono cannot, so the control itself is
            ' placed in the frame once the handle is read.
            Dim hwnd As Integer = Definition.ChildHWND
            Dim control As Control = CType(Definition, Control)
            If dockFlags = esriDockFlags.esriDockLeft Then control.Dock = DockStyle.Left
            m_frame.Controls.Add(control)
            m_frame.Show()
        End Sub

        ''' <summary>Shows or hides the window, as the user does by closing it.</summary>
        Public Sub Show(ByVal show As Boolean) Implements IDockableWindow.Show
            CType(Definition, Control).Visible = show
        End Sub

        Public ReadOnly Property UserData As Object Implements IDockableWindow.UserData
            Get
                Return Definition.UserData
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
    End Interface

    Public Interface IMxDocument
        ReadOnly Property Maps As IMaps
        ReadOnly Property FocusMap As IMap
    End Interface

    Public Interface IDocumentEvents_Event
        Event NewDocument()
        Event OpenDocument()
    End Interface

    ''' <summary>ArcMap's document: one map, filled from shapefiles.</summary>
    Public Class MxDocument
        Implements IDocument, IMxDocument, IMaps, IDocumentEvents_Event
        Public ReadOnly Map As New Map

        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument

        ''' <summary>Starts a new document: an empty map.</summary>
        Public Sub NewDoc()
            Map.Clear()
            RaiseEvent NewDocument()
        End Sub

        ''' <summary>Opens a document whose map holds the shapefiles as layers.</summary>
        Public Sub Open(ByVal ParamArray shapefiles As String())
            Map.Clear()
            For Each path As String In shapefiles
                Map.AddLayer(FeatureLayer.Open(path))
            Next
            RaiseEvent OpenDocument()
        End Sub

        Public ReadOnly Property Maps As IMaps Implements IMxDocument.Maps
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return Map
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ArcMap itself: its frame (the map view beside the docked windows), one document, the
    ''' status bar, the editor, and the add-in classes it loads from their component categories.
    ''' </summary>
    Public Class MxApplication
        Implements IApplication, IMxApplication, IDockableWindowManager
        Public ReadOnly Frame As New Form
        Public ReadOnly MxDocument As New MxDocument
        Public ReadOnly Windows As New List(Of DockableWindow)
        Public ReadOnly Commands As New List(Of BaseCommand)
        Private ReadOnly m_statusBar As New StatusBar
        Private ReadOnly m_editor As New EditorExtension

        Public Sub New()
            Frame.Text = "ArcMap"
            Frame.Size = New Size(1200, 700)
            Dim mapView As New Panel
            mapView.Dock = DockStyle.Fill
            Frame.Controls.Add(mapView)
        End Sub

        ''' <summary>
        ''' Does what regasm does for a COM-visible assembly: calls the ComRegisterFunction (or
        ''' ComUnregisterFunction) of each of its classes.
        ''' </summary>
        Public Shared Sub RegisterAssembly(ByVal assembly As Assembly, ByVal register As Boolean)
            Dim attribute As Type = If(register, GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute))
            For Each t As Type In assembly.GetExportedTypes()
                For Each method As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                    If method.IsDefined(attribute, False) Then method.Invoke(Nothing, New Object() {t})
                Next
            Next
        End Sub

        ''' <summary>
        ''' Loads the registered classes as ArcMap does: first each dockable window, then each
        ''' command and tool, each created once and handed the application in OnCreate.
        ''' </summary>
        Public Sub LoadAddIns()
            For Each key As String In MxDockableWindows.Keys
                Dim windowClass As Type = FindClass(key)
                Dim def As IDockableWindowDef = CType(Activator.CreateInstance(windowClass), IDockableWindowDef)
                Windows.Add(New DockableWindow(def, windowClass.GUID, Frame))
                def.OnCreate(Me)
            Next
            For Each key As String In MxCommands.Keys
                Dim command As BaseCommand = CType(Activator.CreateInstance(FindClass(key)), BaseCommand)
                Commands.Add(command)
                command.OnCreate(Me)
            Next
        End Sub

        ''' <summary>Closing ArcMap destroys its dockable windows.</summary>
        Public Sub Close()
            For Each window As DockableWindow In Windows
                window.Definition.OnDestroy()
            Next
            Windows.Clear()
            Commands.Clear()
            Frame.Hide()
        End Sub

        ''' <summary>The class whose GUID is the one in a registry key HKEY_CLASSES_ROOT\CLSID\{guid}.</summary>
        Private Shared Function FindClass(ByVal regKey As String) As Type
            Dim guid As New Guid(regKey.Substring(regKey.LastIndexOf("{"c)))
            For Each assembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If assembly.IsDynamic Then Continue For
                For Each t As Type In assembly.GetExportedTypes()
                    If t.IsClass AndAlso t.GUID = guid Then Return t
                Next
            Next
            Throw New TypeLoadException("No class is registered as " & regKey)
        End Function

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return MxDocument
            End Get
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return m_statusBar
            End Get
        End Property

        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            If CStr(extensionCLSID.Value) = "esriEditor.Editor" Then Return m_editor
            Return Nothing
        End Function

        Public Function GetDockableWindow(ByVal guid As UID) As IDockableWindow Implements IDockableWindowManager.GetDockableWindow
            Dim wanted As New Guid(CStr(guid.Value))
            For Each window As DockableWindow In Windows
                If window.ClassId = wanted Then Return window
            Next
            Return Nothing
        End Function
    End Class

End Namespace
