' A plain stand-in for Urbex20.UrbexViewer, the aerial-imagery viewer control, which draws its
' imagery from its maker's server; neither can be had here. No imagery is drawn: the control
' keeps what the add-in's calls leave (views and their footprints, vector layers with their
' styles and features, the table info), paints it as text, and offers the user's acts as methods
' that raise the events the real viewer raises.
Imports System.Globalization

Namespace Urbex20

    ''' <summary>A vector layer in one view: its style entries in the order added, and its features.</summary>
    Public Class VectorLayer
        Public ReadOnly Name As String
        Public ReadOnly Style As New List(Of String)
        Public ReadOnly Features As New List(Of String)
        ''' <summary>"drawn" (ortho), "transformed" (oblique), or empty.</summary>
        Public Drawn As String = String.Empty

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class UrbexViewer
        Inherits UserControl

        Public Event AreaMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event BearingMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event DistanceMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event ElevationMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event HeightMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event LocationXMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event LocationYMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Public Event LayoutChanged(ByVal layout As String)
        Public Event ModeChanged(ByVal mode As String, ByVal ViewIndex As Integer)
        Public Event ObliqueLoaded(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ulx As Double, ByVal uly As Double, ByVal urx As Double, ByVal ury As Double, ByVal llx As Double, ByVal lly As Double, ByVal lrx As Double, ByVal lry As Double, ByVal ViewIndex As Integer)
        Public Event OverlaysPermissionChanged(ByVal accept As Boolean)
        Public Event SelectedPointChanged(ByVal x As Double, ByVal y As Double)
        Public Event ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
        Public Event ReloadOverlaysClicked()

        Public Property BackgroundColor As Integer
        Public Property ForegroundColor As Integer
        Public Property CacheFolder As String = String.Empty
        Public Property SaveButtonChecked As Boolean
        Public Property CenterMapAtView As Boolean
        Public Property CenterViewAtMap As Boolean
        Public Property ShowVisibleExtents As Boolean = True
        Public Property ShowTotalExtents As Boolean = True

        ''' <summary>One letter a view, 1 to 5: V an ortho view, O an oblique one, - inactive. View 3 is the main view.</summary>
        Private m_layout As String = "-OVO-"
        Private m_x As Double = Double.NaN
        Private m_y As Double = Double.NaN
        Private m_product As String = String.Empty
        Private m_cacheFiles As Integer
        Private ReadOnly m_layers As New Dictionary(Of Integer, List(Of VectorLayer))
        Private ReadOnly m_vertexes As New List(Of String)
        Private ReadOnly m_rings As New List(Of String)
        ''' <summary>Table info entries: ID, parent ID (empty at the top) and name.</summary>
        Private ReadOnly m_tableInfo As New List(Of String())
        Private m_table As String = "<None>"
        Private m_field As String = "<None>"

        Public Sub New()
            For i As Integer = 1 To 5
                m_layers(i) = New List(Of VectorLayer)
            Next
        End Sub

        Public Sub SetProductNameAndVersion(ByVal name As String, ByVal version As String)
            m_product = name & " " & version
        End Sub

        ''' <summary>A new file path in the cache folder; empty without a cache folder.</summary>
        Public Function GetNextCacheFile() As String
            If CacheFolder = String.Empty Then Return String.Empty
            m_cacheFiles += 1
            Return IO.Path.Combine(CacheFolder, "symbol" & m_cacheFiles & ".bmp")
        End Function

#Region "Views"
        ''' <summary>
        ''' Centres every active view on the point, then tells of each view's new extent and of
        ''' each oblique image as it arrives.
        ''' </summary>
        Public Sub GoToCoord(ByVal x As Double, ByVal y As Double)
            m_x = x
            m_y = y
            For i As Integer = 1 To 5
                If IsViewActive(i) Then
                    RaiseEvent ExtentChanged(GetVisibleULx(i), GetVisibleULy(i), GetVisibleURx(i), GetVisibleURy(i), _
                        GetVisibleLRx(i), GetVisibleLRy(i), GetVisibleLLx(i), GetVisibleLLy(i), x, y, i)
                End If
            Next
            For i As Integer = 1 To 5
                If IsViewActive(i) AndAlso GetViewType(i) = "Oblique" Then
                    RaiseEvent ObliqueLoaded(String.Format(CultureInfo.InvariantCulture, "oblique {0} at {1} {2}", i, x, y), 4000, 3000, _
                        GetTotalULx(i), GetTotalULy(i), GetTotalURx(i), GetTotalURy(i), GetTotalLLx(i), GetTotalLLy(i), GetTotalLRx(i), GetTotalLRy(i), i)
                End If
            Next
            Invalidate()
        End Sub

        ''' <summary>Whether the point is within the tolerance of the last point gone to; false before any.</summary>
        Public Function IsNearToLastCoord(ByVal x As Double, ByVal y As Double, ByVal tolerance As Double) As Boolean
            Return Math.Sqrt((x - m_x) ^ 2 + (y - m_y) ^ 2) <= tolerance
        End Function

        ''' <summary>A view shows imagery once the viewer has gone to a point and the layout shows it.</summary>
        Public Function IsViewActive(ByVal viewIndex As Integer) As Boolean
            Return Not Double.IsNaN(m_x) AndAlso m_layout(viewIndex - 1) <> "-"c
        End Function

        Public Function IsViewMain(ByVal viewIndex As Integer) As Boolean
            Return viewIndex = 3
        End Function

        Public Function GetViewType(ByVal viewIndex As Integer) As String
            Select Case m_layout(viewIndex - 1)
                Case "V"c
                    Return "DotNetOrtho"
                Case "O"c
                    Return "Oblique"
            End Select
            Return String.Empty
        End Function

        ''' <summary>
        ''' A corner (0 UL, 1 UR, 2 LR, 3 LL) of a view's total or visible footprint around the
        ''' centre: an ortho view shows a square 200 wide (visible 100), an oblique one a square
        ''' twice as large, turned by 30 degrees more for each view.
        ''' </summary>
        Private Function Corner(ByVal viewIndex As Integer, ByVal total As Boolean, ByVal k As Integer, ByVal isY As Boolean) As Double
            Dim oblique As Boolean = (GetViewType(viewIndex) = "Oblique")
            Dim half As Double = If(total, 100, 50) * If(oblique, 2, 1)
            Dim angle As Double = If(oblique, viewIndex * Math.PI / 6, 0)
            Dim dx As Double = If(k = 0 OrElse k = 3, -half, half)
            Dim dy As Double = If(k < 2, half, -half)
            If isY Then Return m_y + dx * Math.Sin(angle) + dy * Math.Cos(angle)
            Return m_x + dx * Math.Cos(angle) - dy * Math.Sin(angle)
        End Function

        Public Function GetTotalULx(ByVal i As Integer) As Double
            Return Corner(i, True, 0, False)
        End Function
        Public Function GetTotalULy(ByVal i As Integer) As Double
            Return Corner(i, True, 0, True)
        End Function
        Public Function GetTotalURx(ByVal i As Integer) As Double
            Return Corner(i, True, 1, False)
        End Function
        Public Function GetTotalURy(ByVal i As Integer) As Double
            Return Corner(i, True, 1, True)
        End Function
        Public Function GetTotalLRx(ByVal i As Integer) As Double
            Return Corner(i, True, 2, False)
        End Function
        Public Function GetTotalLRy(ByVal i As Integer) As Double
            Return Corner(i, True, 2, True)
        End Function
        Public Function GetTotalLLx(ByVal i As Integer) As Double
            Return Corner(i, True, 3, False)
        End Function
        Public Function GetTotalLLy(ByVal i As Integer) As Double
            Return Corner(i, True, 3, True)
        End Function
        Public Function GetVisibleULx(ByVal i As Integer) As Double
            Return Corner(i, False, 0, False)
        End Function
        Public Function GetVisibleULy(ByVal i As Integer) As Double
            Return Corner(i, False, 0, True)
        End Function
        Public Function GetVisibleURx(ByVal i As Integer) As Double
            Return Corner(i, False, 1, False)
        End Function
        Public Function GetVisibleURy(ByVal i As Integer) As Double
            Return Corner(i, False, 1, True)
        End Function
        Public Function GetVisibleLRx(ByVal i As Integer) As Double
            Return Corner(i, False, 2, False)
        End Function
        Public Function GetVisibleLRy(ByVal i As Integer) As Double
            Return Corner(i, False, 2, True)
        End Function
        Public Function GetVisibleLLx(ByVal i As Integer) As Double
            Return Corner(i, False, 3, False)
        End Function
        Public Function GetVisibleLLy(ByVal i As Integer) As Double
            Return Corner(i, False, 3, True)
        End Function
#End Region

#Region "Table info"
        Public Sub RemoveAllTableInfo()
            m_tableInfo.Clear()
        End Sub

        ''' <summary>Adds an entry under the parent entry (empty: at the top) and returns the new entry's ID.</summary>
        Public Function AddTableInfo(ByVal name As String, ByVal parentID As String) As String
            m_tableInfo.Add(New String() {CStr(m_tableInfo.Count + 1), parentID, name})
            Return CStr(m_tableInfo.Count)
        End Function

        ''' <summary>Each entry as its path from the top, such as "group/layer/field".</summary>
        Public ReadOnly Property TableInfo As String()
            Get
                Return m_tableInfo.Select(Function(entry) EntryPath(entry)).ToArray()
            End Get
        End Property

        Private Function EntryPath(ByVal entry As String()) As String
            Dim parent As String() = m_tableInfo.FirstOrDefault(Function(e) e(0) = entry(1))
            If parent Is Nothing Then Return entry(2)
            Return EntryPath(parent) & "/" & entry(2)
        End Function
#End Region

#Region "Vector layers"
        ''' <summary>The views a call names: one view, every view for 0, or every active view.</summary>
        Private Function Views(ByVal viewIndex As Integer, ByVal activeViews As Boolean) As IEnumerable(Of Integer)
            Return Enumerable.Range(1, 5).Where(Function(i) If(activeViews, IsViewActive(i), viewIndex = 0 OrElse i = viewIndex))
        End Function

        ''' <summary>The layer of that name in the view, or Nothing.</summary>
        Public Function Layer(ByVal viewIndex As Integer, ByVal name As String) As VectorLayer
            Return m_layers(viewIndex).FirstOrDefault(Function(l) l.Name = name)
        End Function

        Private Function Layers(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean) As IEnumerable(Of VectorLayer)
            Return Views(viewIndex, activeViews).Select(Function(i) Layer(i, name)).Where(Function(l) l IsNot Nothing).ToList()
        End Function

        Public Sub RemoveLayers(ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal features As Boolean, ByVal refresh As Boolean)
            For Each i As Integer In Views(viewIndex, False)
                m_layers(i).Clear()
            Next
            Invalidate()
        End Sub

        Public Sub AddVectorLayer(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal editable As Boolean, ByVal refresh As Boolean)
            For Each i As Integer In Views(viewIndex, activeViews)
                If Layer(i, name) Is Nothing Then m_layers(i).Add(New VectorLayer(name))
            Next
        End Sub

        Public Sub RemoveAllFeatures(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean)
            For Each target As VectorLayer In Layers(name, viewIndex, False)
                target.Features.Clear()
            Next
        End Sub

        Public Sub ClearLayer(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean)
            For Each target As VectorLayer In Layers(name, viewIndex, False)
                target.Drawn = String.Empty
            Next
        End Sub

        Public Sub DrawLayer(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean)
            For Each target As VectorLayer In Layers(name, viewIndex, False)
                target.Drawn = "drawn"
            Next
        End Sub

        Public Sub TransformFeatures(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean)
            For Each target As VectorLayer In Layers(name, viewIndex, False)
                target.Drawn = "transformed"
            Next
        End Sub

        Public Sub RepaintViewer(ByVal viewIndex As Integer)
            Invalidate()
        End Sub

        Public Sub RedrawViewer(ByVal viewIndex As Integer)
            Invalidate()
        End Sub

        Public Sub StartAddingVertexes()
            m_vertexes.Clear()
        End Sub

        Public Sub AddVertex(ByVal x As Double, ByVal y As Double)
            m_vertexes.Add(String.Format(CultureInfo.InvariantCulture, "{0} {1}", x, y))
        End Sub

        Private Sub AddFeature(ByVal name As String, ByVal viewIndex As Integer, ByVal feature As String)
            For Each target As VectorLayer In Layers(name, viewIndex, False)
                target.Features.Add(feature)
            Next
        End Sub

        Public Sub AddPointsFromVertexes(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean, ByVal selectable As Boolean)
            AddFeature(name, viewIndex, "Points " & String.Join(", ", m_vertexes))
        End Sub

        Public Sub AddPolylineFromVertexes(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean, ByVal selectable As Boolean)
            AddFeature(name, viewIndex, "Polyline " & String.Join(", ", m_vertexes))
        End Sub

        Public Sub AddExteriorRingFromVertexes(ByVal viewIndex As Integer)
            m_rings.Add("exterior(" & String.Join(", ", m_vertexes) & ")")
        End Sub

        Public Sub AddInteriorRingFromVertexes(ByVal viewIndex As Integer)
            m_rings.Add("interior(" & String.Join(", ", m_vertexes) & ")")
        End Sub

        Public Sub EndPolygon(ByVal name As String, ByVal viewIndex As Integer, ByVal refresh As Boolean, ByVal selectable As Boolean)
            AddFeature(name, viewIndex, "Polygon " & String.Join(" ", m_rings))
            m_rings.Clear()
        End Sub
#End Region

#Region "Layer style"
        Private Sub AddStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal ParamArray entry As Object())
            For Each target As VectorLayer In Layers(name, viewIndex, activeViews)
                target.Style.Add(String.Join(" ", entry))
            Next
        End Sub

        Private Sub ClearStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal kind As String)
            For Each target As VectorLayer In Layers(name, viewIndex, activeViews)
                target.Style.RemoveAll(Function(s) s.StartsWith(kind & " "))
            Next
        End Sub

        Public Sub ClearSymbolsInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean)
            ClearStyle(name, viewIndex, activeViews, "Symbol")
        End Sub

        Public Sub ClearPensInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean)
            ClearStyle(name, viewIndex, activeViews, "Pen")
        End Sub

        Public Sub ClearBrushesInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean)
            ClearStyle(name, viewIndex, activeViews, "Brush")
        End Sub

        Public Sub AddSimpleSymbolInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, _
            ByVal shape As String, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, _
            ByVal width As Integer, ByVal height As Integer, ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal angle As Integer, ByVal penWidth As Integer)
            AddStyle(name, viewIndex, activeViews, "Symbol", shape, red, green, blue, alpha, width, height, xOffset, yOffset, angle, penWidth)
        End Sub

        Public Sub AddCharacterSymbolInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, _
            ByVal letter As String, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, _
            ByVal fontName As String, ByVal fontStyle As String, ByVal size As Integer, ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal angle As Integer, ByVal penWidth As Integer)
            AddStyle(name, viewIndex, activeViews, "Symbol", "Character", letter, red, green, blue, alpha, fontName, fontStyle, size, xOffset, yOffset, angle, penWidth)
        End Sub

        Public Sub AddBitmapSymbolInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, _
            ByVal fileName As String, ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal angle As Integer, ByVal opacity As Integer, ByVal penWidth As Integer)
            AddStyle(name, viewIndex, activeViews, "Symbol", "Bitmap", fileName, xOffset, yOffset, angle, opacity, penWidth)
        End Sub

        Public Sub AddPenInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, _
            ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, _
            ByVal startCap As String, ByVal offset As Integer, ByVal dashStyle As String, ByVal endCap As String, ByVal dashCap As String, ByVal lineJoin As String, ByVal width As Integer)
            AddStyle(name, viewIndex, activeViews, "Pen", red, green, blue, alpha, startCap, offset, dashStyle, endCap, dashCap, lineJoin, width)
        End Sub

        Public Sub AddSolidBrushInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, _
            ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
            AddStyle(name, viewIndex, activeViews, "Brush", "Solid", red, green, blue, alpha)
        End Sub

        Public Sub AddHatchBrushInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal hatchStyle As String, _
            ByVal backRed As Integer, ByVal backGreen As Integer, ByVal backBlue As Integer, ByVal backAlpha As Integer, _
            ByVal foreRed As Integer, ByVal foreGreen As Integer, ByVal foreBlue As Integer, ByVal foreAlpha As Integer)
            AddStyle(name, viewIndex, activeViews, "Brush", "Hatch", hatchStyle, backRed, backGreen, backBlue, backAlpha, foreRed, foreGreen, foreBlue, foreAlpha)
        End Sub

        Public Sub AddTextureBrushInLayerStyle(ByVal name As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal fileName As String)
            AddStyle(name, viewIndex, activeViews, "Brush", "Texture", fileName)
        End Sub
#End Region

#Region "The user's acts"
        Public Sub AllowOverlays(ByVal accept As Boolean)
            RaiseEvent OverlaysPermissionChanged(accept)
        End Sub

        Public Sub ReloadOverlays()
            RaiseEvent ReloadOverlaysClicked()
        End Sub

        Public Sub ChooseLayout(ByVal layout As String)
            m_layout = layout
            RaiseEvent LayoutChanged(layout)
            Invalidate()
        End Sub

        Public Sub ChangeMode(ByVal mode As String, ByVal viewIndex As Integer)
            RaiseEvent ModeChanged(mode, viewIndex)
        End Sub

        Public Sub SelectPoint(ByVal x As Double, ByVal y As Double)
            RaiseEvent SelectedPointChanged(x, y)
        End Sub

        ''' <summary>Picks the table and field that measurements are saved into.</summary>
        Public Sub PickSaveTarget(ByVal table As String, ByVal field As String)
            m_table = table
            m_field = field
        End Sub

        ''' <summary>Measures area, bearing, distance, elevation, height, locationx or locationy.</summary>
        Public Sub Measure(ByVal kind As String, ByVal value As Double)
            Select Case kind.ToLowerInvariant()
                Case "area"
                    RaiseEvent AreaMeasured(value, m_table, m_field)
                Case "bearing"
                    RaiseEvent BearingMeasured(value, m_table, m_field)
                Case "distance"
                    RaiseEvent DistanceMeasured(value, m_table, m_field)
                Case "elevation"
                    RaiseEvent ElevationMeasured(value, m_table, m_field)
                Case "height"
                    RaiseEvent HeightMeasured(value, m_table, m_field)
                Case "locationx"
                    RaiseEvent LocationXMeasured(value, m_table, m_field)
                Case "locationy"
                    RaiseEvent LocationYMeasured(value, m_table, m_field)
                Case Else
                    Throw New ArgumentException("No measurement " & kind)
            End Select
        End Sub
#End Region

        ''' <summary>The viewer's state as text.</summary>
        Public Function Describe() As String
            Dim text As New Text.StringBuilder
            text.AppendLine(m_product)
            text.AppendLine(String.Format(CultureInfo.InvariantCulture, "Centre {0} {1}, layout {2}", m_x, m_y, m_layout))
            For i As Integer = 1 To 5
                If IsViewActive(i) Then
                    text.AppendLine(String.Format(CultureInfo.InvariantCulture, "View {0} {1}{2}: total {3} {4}, {5} {6}, {7} {8}, {9} {10}; visible {11} {12}, {13} {14}, {15} {16}, {17} {18}", _
                        i, GetViewType(i), If(IsViewMain(i), " main", ""), _
                        GetTotalULx(i), GetTotalULy(i), GetTotalURx(i), GetTotalURy(i), GetTotalLRx(i), GetTotalLRy(i), GetTotalLLx(i), GetTotalLLy(i), _
                        GetVisibleULx(i), GetVisibleULy(i), GetVisibleURx(i), GetVisibleURy(i), GetVisibleLRx(i), GetVisibleLRy(i), GetVisibleLLx(i), GetVisibleLLy(i)))
                End If
                For Each vectorLayer As VectorLayer In m_layers(i)
                    text.AppendLine(String.Format("  View {0} layer {1} {2}: {3} features", i, vectorLayer.Name, vectorLayer.Drawn, vectorLayer.Features.Count))
                    For Each line As String In vectorLayer.Style.Concat(vectorLayer.Features)
                        text.AppendLine("    " & line)
                    Next
                Next
            Next
            text.AppendLine("Table info: " & String.Join(", ", TableInfo))
            text.AppendLine(String.Format("Save target {0} {1}, Save {2}, CenterMapAtView {3}, CenterViewAtMap {4}, ShowVisibleExtents {5}, ShowTotalExtents {6}", _
                m_table, m_field, SaveButtonChecked, CenterMapAtView, CenterViewAtMap, ShowVisibleExtents, ShowTotalExtents))
            Return text.ToString()
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.DrawString(Describe(), Font, Brushes.Black, ClientRectangle)
        End Sub

    End Class

End Namespace
