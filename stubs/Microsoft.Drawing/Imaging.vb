' A stand-in for the phone's imaging library (Microsoft.Drawing), for running here: the factory
' loads image files (PNG) through System.Drawing, and an image draws itself into a Graphics.
' (The phone's IImage.Draw takes a device context; under Mono a Graphics made from a bitmap's
' GetHdc draws, but without the caller's clip, so this one takes the Graphics itself.)
Namespace Microsoft.Drawing

    Public Interface IImage
        ''' <summary>
        ''' The image's own size in pixels.
        ''' </summary>
        ReadOnly Property Size() As Size
        ''' <summary>
        ''' Draws the whole image stretched into dstRect, within g's clip.
        ''' </summary>
        Sub Draw(ByVal g As Graphics, ByVal dstRect As Rectangle)
    End Interface

    Public Interface IImagingFactory
        ''' <summary>
        ''' Answers 0 and the image, or an error code and image Nothing when the file is missing.
        ''' </summary>
        Function CreateImageFromFile(ByVal filename As String, ByRef image As IImage) As Integer
    End Interface

    Public Class ImagingFactory : Implements IImagingFactory
        ''' <summary>
        ''' HRESULT of a missing file (ERROR_FILE_NOT_FOUND).
        ''' </summary>
        Const E_FILENOTFOUND As Integer = &H80070002

        Public Shared Function GetImaging() As IImagingFactory
            Return New ImagingFactory
        End Function

        Public Function CreateImageFromFile(ByVal filename As String, ByRef image As IImage) As Integer Implements IImagingFactory.CreateImageFromFile
            image = Nothing
            If Not IO.File.Exists(filename) Then Return E_FILENOTFOUND
            ' Read through a stream: the file name may hold backslashes, which only Mono's file API maps.
            image = New BitmapImage(New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(filename))))
            Return 0
        End Function
    End Class

    Friend Class BitmapImage : Implements IImage
        Dim bmp As Bitmap

        Public Sub New(ByVal b As Bitmap)
            bmp = b
        End Sub

        Public ReadOnly Property Size() As Size Implements IImage.Size
            Get
                Return bmp.Size
            End Get
        End Property

        Public Sub Draw(ByVal g As Graphics, ByVal dstRect As Rectangle) Implements IImage.Draw
            g.DrawImage(bmp, dstRect)
        End Sub
    End Class

End Namespace
