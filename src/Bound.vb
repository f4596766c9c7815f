''' <summary>
''' The four corners of a viewer footprint in map coordinates. A new Bound is not initialized
''' until SetValues stores its corners.
''' </summary>
Friend Class Bound
    Public ULx As Double
    Public ULy As Double
    Public URx As Double
    Public URy As Double
    Public LRx As Double
    Public LRy As Double
    Public LLx As Double
    Public LLy As Double
    Public Initialized As Boolean = False

    Public Sub SetValues(ByVal ulx As Double, ByVal uly As Double, ByVal urx As Double, ByVal ury As Double, _
                         ByVal lrx As Double, ByVal lry As Double, ByVal llx As Double, ByVal lly As Double)
        Me.ULx = ulx
        Me.ULy = uly
        Me.URx = urx
        Me.URy = ury
        Me.LRx = lrx
        Me.LRy = lry
        Me.LLx = llx
        Me.LLy = lly
        Initialized = True
    End Sub
End Class
