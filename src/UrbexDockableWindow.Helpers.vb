Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Partial Public Class UrbexDockableWindow

    ''' <summary>
    ''' Hooks the document's new and open events and the focus map's refresh to the window's
    ''' handlers. SetDownDocumentEvents unhooks the same three.
    ''' </summary>
    Private Sub SetUpDocumentEvent(ByVal doc As IMxDocument)
        AddHandler CType(doc, IDocumentEvents_Event).NewDocument, AddressOf OnNewDocument
        AddHandler CType(doc, IDocumentEvents_Event).OpenDocument, AddressOf OnOpenDocument
        AddHandler CType(doc.FocusMap, IActiveViewEvents_Event).ViewRefreshed, AddressOf OnViewRefreshed
    End Sub

    Private Sub SetDownDocumentEvents(ByVal doc As IMxDocument)
        RemoveHandler CType(doc, IDocumentEvents_Event).NewDocument, AddressOf OnNewDocument
        RemoveHandler CType(doc, IDocumentEvents_Event).OpenDocument, AddressOf OnOpenDocument
        RemoveHandler CType(doc.FocusMap, IActiveViewEvents_Event).ViewRefreshed, AddressOf OnViewRefreshed
    End Sub

    ''' <summary>
    ''' Finds the layer of that name in the map, looking inside group layers.
    ''' </summary>
    ''' <remarks>As with GetLayerNames, layer is Nothing when the call does not come from the
    ''' function itself; the recursion passes each layer to look at.</remarks>
    Private Function GetLayerByName(ByVal map As IMap, ByVal name As String, ByRef layer As ILayer) As ILayer
        Dim found As ILayer = Nothing
        If layer Is Nothing Then
            For i As Int32 = 0 To map.LayerCount - 1
                If found Is Nothing Then found = GetLayerByName(map, name, map.Layer(i))
            Next
            Return found
        End If

        If layer.Name = name Then Return layer
        If TypeOf layer Is ICompositeLayer Then
            For j As Int32 = 0 To CType(layer, ICompositeLayer).Count - 1
                If found Is Nothing Then found = GetLayerByName(map, name, CType(layer, ICompositeLayer).Layer(j))
            Next
        End If
        Return found
    End Function

    Private Sub SetTableInfoForLayer(ByVal layer As ILayer, ByVal parentUrbexID As String)
        AddTableInfo(UrbexViewer1, layer, parentUrbexID)
    End Sub

    ''' <summary>
    ''' Fills the viewer's table info, from which the user picks the table and field that
    ''' SaveMeasurement receives. A feature layer's entry holds its fields of the types that
    ''' SaveMeasurement accepts; a group layer's entry holds its sublayers in order.
    ''' </summary>
    ''' <param name="parentUrbexID">the viewer's ID of the parent entry, empty at the top</param>
    Friend Shared Sub AddTableInfo(ByVal uv As Urbex20.UrbexViewer, ByVal layer As ILayer, ByVal parentUrbexID As String)
        Dim urbexID As String
        If TypeOf layer Is IGroupLayer Then
            urbexID = uv.AddTableInfo(layer.Name, parentUrbexID)
            For j As Int32 = 0 To CType(layer, ICompositeLayer).Count - 1
                AddTableInfo(uv, CType(layer, ICompositeLayer).Layer(j), urbexID)
            Next
        ElseIf TypeOf layer Is IFeatureLayer Then
            urbexID = uv.AddTableInfo(layer.Name, parentUrbexID)
            Dim fields As IFields = CType(layer, IFeatureLayer).FeatureClass.Fields
            For i As Integer = 0 To fields.FieldCount - 1
                Select Case fields.Field(i).Type
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeString
                        uv.AddTableInfo(fields.Field(i).Name, urbexID)
                End Select
            Next
        End If
    End Sub

End Class
