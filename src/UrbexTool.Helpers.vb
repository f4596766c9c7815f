Imports ESRI.ArcGIS.Carto

Partial Public NotInheritable Class UrbexTool

    ''' <summary>Fills the table info of the viewer in the dockable window, as the window itself does.</summary>
    Private Sub SetTableInfoForLayer(ByVal layer As ILayer, ByVal parentUrbexID As String)
        UrbexDockableWindow.AddTableInfo(CType(m_dockableWindow.UserData, Urbex20.UrbexViewer), layer, parentUrbexID)
    End Sub

End Class
