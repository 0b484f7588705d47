' Inheriting AxHost exposes its protected GetIPictureFromPicture, which turns .NET images into the
' COM picture type Inventor icons need.
Imports System.Drawing
Imports System.Windows.Forms

Public Class ConvertImage
    Inherits AxHost
    Public Sub New()
        MyBase.New("241C8387-99D2-487D-87E7-CB9D65046E15")
    End Sub

    Public Shared Function Convert(ByVal Image As Image) As stdole.IPictureDisp
        Return CType(GetIPictureFromPicture(Image), stdole.IPictureDisp)
    End Function
End Class
