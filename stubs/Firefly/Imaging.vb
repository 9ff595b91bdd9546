' Stand-in for the Firefly library that src/ imports (it cannot be had here): pixel rectangles
' as Integer(x, y) ARGB data, and the glyph width that GenerateFont measures.

Namespace Imaging
    ''' <summary>An image held in memory, 32 bits per pixel.</summary>
    Public Class Bmp
        Implements IDisposable
        Private ReadOnly Image As Bitmap
        Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal BitsPerPixel As Integer)
            If BitsPerPixel <> 32 Then Throw New NotSupportedException
            Image = New Bitmap(Width, Height)
        End Sub
        Public Function GetRectangle(ByVal x As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer(,)
            Return Image.GetRectangle(x, y, Width, Height)
        End Function
        Public Sub SetRectangle(ByVal x As Integer, ByVal y As Integer, ByVal Data As Integer(,))
            Image.SetRectangle(x, y, Data)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Image.Dispose()
        End Sub
    End Class

    Public Module BitmapExtensions
        <Extension()> Public Function GetRectangle(ByVal b As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer(,)
            Dim Data As Integer(,) = New Integer(Width - 1, Height - 1) {}
            For iy As Integer = 0 To Height - 1
                For ix As Integer = 0 To Width - 1
                    Data(ix, iy) = b.GetPixel(x + ix, y + iy).ToArgb
                Next
            Next
            Return Data
        End Function
        <Extension()> Public Sub SetRectangle(ByVal b As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal Data As Integer(,))
            For iy As Integer = 0 To Data.GetLength(1) - 1
                For ix As Integer = 0 To Data.GetLength(0) - 1
                    b.SetPixel(x + ix, y + iy, Color.FromArgb(Data(ix, iy)))
                Next
            Next
        End Sub
    End Module
End Namespace

Namespace Glyphing
    Public NotInheritable Class Glyphing
        ''' <summary>The width the text takes when drawn with Font on g; a space gives its advance.</summary>
        Public Shared Function MeasureStringWidth(ByVal g As Graphics, ByVal Text As String, ByVal Font As Font) As Single
            Using Format As New StringFormat(StringFormat.GenericTypographic)
                Format.FormatFlags = Format.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                Return g.MeasureString(Text, Font, PointF.Empty, Format).Width
            End Using
        End Function
    End Class
End Namespace
