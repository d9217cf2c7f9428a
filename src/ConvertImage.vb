' Turns a System.Drawing.Image into an IPictureDisp through AxHost's protected conversion helper,
' which this subclass exposes as a shared function.
Imports System.Windows.Forms
Imports System.Drawing
Public Class ConvertImage
    Inherits AxHost
    Public Sub New()
        MyBase.New("59EE46BA-677D-4d20-BF10-8D8067CB8B32")
    End Sub

    Public Shared Function Convert(ByVal [Image] As System.Drawing.Image) As stdole.IPictureDisp
        Return DirectCast(AxHost.GetIPictureFromPicture([Image]), stdole.IPictureDisp)
    End Function

End Class
