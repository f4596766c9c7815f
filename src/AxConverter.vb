''' <summary>
''' Turns the OLE pictures and fonts of ArcObjects symbols into System.Drawing ones, through the
''' converters that AxHost keeps for its derived classes.
''' </summary>
Friend NotInheritable Class AxConverter
    Inherits AxHost

    Private Sub New()
        MyBase.New(String.Empty)
    End Sub

    Public Shared Shadows Function GetPictureFromIPicture(ByVal picture As Object) As Image
        Return AxHost.GetPictureFromIPicture(picture)
    End Function

    Public Shared Shadows Function GetFontFromIFont(ByVal font As Object) As Font
        Return AxHost.GetFontFromIFont(font)
    End Function
End Class
