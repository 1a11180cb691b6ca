Option Compare Text
Imports Office = Microsoft.Office.Core

Public Class IconHelper
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Example: for picture name N the result is the program path joined with images, commandbar
    ''' and N; LoadPicture appends ".bmp" or "_mask.bmp".
    ''' </summary>
    Private Shared Function GetFullIconPathWithoutExtension(ByVal buttonIndex As Integer) As String
        Return IO.Path.Combine(Connect.GetProgrammPath(), "images", "commandbar", _
              Configuration.BUTTON_PICTURE_NAMES(buttonIndex))
    End Function

    Public Shared Sub LoadPicture(ByRef button As Office.CommandBarButton, ByVal buttonIndex As Integer)
        If button Is Nothing Then Return
        Dim fullIconPath As String = GetFullIconPathWithoutExtension(buttonIndex)
        Dim image As String = fullIconPath + ".bmp"
        Dim image_mask As String = fullIconPath & "_mask" & ".bmp"

        ' FromFile throws for a missing or unreadable file; these loads lie outside the Try, so
        ' that reaches the caller.
        Dim img As Drawing.Image = Drawing.Bitmap.FromFile(image)
        Dim imgMask As Drawing.Image = Drawing.Bitmap.FromFile(image_mask)

        ' A failure setting Picture or Mask is swallowed; a Picture already set stays.
        Try
            button.Picture = MyAxHost.IPictureDisp(img)
            button.Mask = MyAxHost.IPictureDisp(imgMask)
        Catch ex As Exception
        End Try
        ' The pictures hold copies, so the files are released at once.
        img.Dispose()
        imgMask.Dispose()
    End Sub

    'Um die statische Methode IPictureDisp zu bekommen, 
    'muss man eine von AxHost abgeleitet Klasse im Namespace erzeugen
    Private Class MyAxHost
        Inherits System.Windows.Forms.AxHost
        Public Sub New()
          MyBase.New("59EE46BA-677D-4d20-BF10-8D8067CB8B33")
        End Sub

      ''' <summary>
      ''' GetIPictureDispFromPicture is a protected shared member of AxHost, reachable only from a
      ''' derived class; this exposes it.
      ''' </summary>
      Public Shared Shadows Function IPictureDisp(ByVal Image As Drawing.Image) As stdole.IPictureDisp
          Return CType(AxHost.GetIPictureDispFromPicture(Image), stdole.IPictureDisp)
      End Function
    End Class
End Class
