' Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.Data namespace. AutoCAD renders a block's
' preview; a renderer is not rebuilt, so the preview here is a blank placeholder picture.
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.Windows.Data
    Public NotInheritable Class CMLContentSearchPreviews
        Public Shared Function GetBlockTRThumbnail(btr As BlockTableRecord) As BitmapSource
            Const size As Integer = 64
            Dim pixels(size * size * 4 - 1) As Byte
            For i As Integer = 0 To pixels.Length - 1
                pixels(i) = 255
            Next
            Return BitmapSource.Create(size, size, 96, 96, PixelFormats.Bgr32, Nothing, pixels, size * 4)
        End Function
    End Class
End Namespace
