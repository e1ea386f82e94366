Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Public Class ImageThumbnail

    Public Shared Sub CreateThumbnail(ByVal sourcePath As String, ByVal destinationPath As String)
        Dim img As Image
        Dim width As Int16
        Dim height As Int16

        Dim imageToResize As Image = Image.FromFile(sourcePath)
        Try
            height = imageToResize.Height * 0.25    ' resize to 1/4 original
            width = imageToResize.Width * 0.25    ' resize to 1/4 original
            Dim imgcallback As Image.GetThumbnailImageAbort = New Image.GetThumbnailImageAbort(AddressOf NoAbort)
            img = imageToResize.GetThumbnailImage(width, height, imgcallback, IntPtr.Zero)
            Using img
                img.Save(destinationPath, System.Drawing.Imaging.ImageFormat.Gif)
            End Using
        Finally
            If Not imageToResize Is Nothing Then
                imageToResize.Dispose()
            End If
        End Try
    End Sub

    Public Shared Function NoAbort() As Boolean
        Return False
    End Function
End Class
