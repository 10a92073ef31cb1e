' Stand-in for the platform imaging API (the imaging factory and its IImage). Only the members
' that TPictureBox calls are here: images are loaded from the file with System.Drawing and drawn
' through a Graphics into the rectangle that the caller asks for.

Public Structure ImageInfo
    Public Width As Integer
    Public Height As Integer
End Structure

Public Interface IImage
    Function GetImageInfo(ByRef info As ImageInfo) As Integer
    Function Draw(ByVal g As Graphics, ByVal dstRect As Rectangle) As Integer
End Interface

Public Interface IImagingFactory
    Function CreateImageFromFile(ByVal filename As String, ByRef image As IImage) As Integer
End Interface

Public Class ImagingFactory
    Implements IImagingFactory

    Public Shared Function GetImaging() As IImagingFactory
        Return New ImagingFactory()
    End Function

    ''' <summary>
    ''' Returns 0 and the image, or a non-zero result and Nothing when the file cannot be read.
    ''' </summary>
    Public Function CreateImageFromFile(ByVal filename As String, ByRef image As IImage) As Integer Implements IImagingFactory.CreateImageFromFile
        Try
            image = New FileImage(New Bitmap(filename))
            Return 0
        Catch
            image = Nothing
            Return 1
        End Try
    End Function

    Private Class FileImage
        Implements IImage
        Private ReadOnly bmp As Bitmap

        Public Sub New(ByVal bmp As Bitmap)
            Me.bmp = bmp
        End Sub

        Public Function GetImageInfo(ByRef info As ImageInfo) As Integer Implements IImage.GetImageInfo
            info.Width = bmp.Width
            info.Height = bmp.Height
            Return 0
        End Function

        Public Function Draw(ByVal g As Graphics, ByVal dstRect As Rectangle) As Integer Implements IImage.Draw
            g.DrawImage(bmp, dstRect)
            Return 0
        End Function
    End Class
End Class
