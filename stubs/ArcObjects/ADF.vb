' A plain stand-in for ArcMap's ArcObjects (ADF base classes and component categories).
' ArcMap is not rebuilt: this holds only what the add-in calls and what ArcMap does around it.
Namespace ESRI.ArcGIS.ADF.BaseClasses

    ''' <summary>A command as ArcMap loads it: the add-in fills the m_ fields, ArcMap reads them.</summary>
    Public MustInherit Class BaseCommand
        Protected m_category As String
        Protected m_caption As String
        Protected m_message As String
        Protected m_toolTip As String
        Protected m_name As String
        Protected m_bitmap As Bitmap
        Protected m_enabled As Boolean = True

        Public ReadOnly Property Caption As String
            Get
                Return m_caption
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Enabled As Boolean
            Get
                Return m_enabled
            End Get
        End Property

        Public MustOverride Sub OnCreate(ByVal hook As Object)

        Public Overridable Sub OnClick()
        End Sub
    End Class

    ''' <summary>A map tool: a command that also gets the mouse events of the map view.</summary>
    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Protected m_cursor As Cursor

        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub

        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub

        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>A component category: the registry keys (HKEY_CLASSES_ROOT\CLSID\{guid}) of its classes.</summary>
    Public Class ComponentCategory(Of T)
        Public Shared ReadOnly Keys As New List(Of String)

        Public Shared Sub Register(ByVal regKey As String)
            If Not Keys.Contains(regKey) Then Keys.Add(regKey)
        End Sub

        Public Shared Sub Unregister(ByVal regKey As String)
            Keys.Remove(regKey)
        End Sub
    End Class

    ''' <summary>ArcMap's commands and tools.</summary>
    Public NotInheritable Class MxCommands
        Inherits ComponentCategory(Of MxCommands)
    End Class

    ''' <summary>ArcMap's dockable windows.</summary>
    Public NotInheritable Class MxDockableWindows
        Inherits ComponentCategory(Of MxDockableWindows)
    End Class

End Namespace
