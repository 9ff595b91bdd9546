' Renders a list of characters with an installed font onto fixed-grid page images and builds a
' matching glyph-position table. Run chooses the character list and converts the numeric
' arguments, then GenerateFont draws each character at double size into one reused scratch bitmap.
' It shrinks each 2x2 block to a single pixel and pastes the result into the page's grid cell. It
' also records each cell's rectangle as an FXYEntry. Pages are saved as PNG files as they finish,
' and the table is written only after every page is done.
Imports Firefly, Firefly.TextEncoding, Firefly.Imaging, Firefly.Texting

Public Module Main
    Public Sub Main(ByVal argv As String())
        Run(argv)
    End Sub
    <STAThread()> _
    Public Sub Run(ByVal argv As String())
        Dim Char32s As Char32()
        Select Case argv.Length
            ' With 14 arguments the default character file is used, and if it is missing it is
            ' created from the embedded resources, deduplicated and sorted by code point, so it
            ' can be edited for later runs; a 15th argument names a file that is used as-is,
            ' without deduplication or sorting.
            Case 14
                If IO.File.Exists("DefaultCharFile.txt") Then
                    Char32s = String16.ToUTF32(Txt.ReadFile("DefaultCharFile.txt"))
                Else
                    Char32s = String16.ToUTF32(My.Resources.Symbols & My.Resources.Chars).Distinct.OrderBy(Function(c) c.Value).ToArray
                    Txt.WriteFile("DefaultCharFile.txt", TextEncoding.UTF16, Char32s.ToUTF16B, True)
                End If
            Case 15
                Char32s = String16.ToUTF32(Txt.ReadFile(argv(14)))
            Case Else
                Console.WriteLine("SampleGroup.ArmA2Loc.FontManipulator")
                Console.WriteLine("Usage:")
                Console.WriteLine("FontManipulator <GameFontName> <FontName> <FontStyle> <FontSize> <DrawOffsetX> <DrawOffsetY> <PicWidth> <PicHeight> <PicBlockWidth> <PicBlockHeight> <BlockWidthDelta> <BlockHeightDelta> <BlockOffsetX> <BlockOffsetY> [<CharFile>]")
                Console.WriteLine("FontStyle: Bold 1 Italic 2 Underline 4 Strikeout 8")
                Exit Sub
        End Select
        Try
            GenerateFont(argv(0), argv(1), CInt(argv(2)), _
                CInt(argv(3)), CInt(argv(4)), CInt(argv(5)), _
                CInt(argv(6)), CInt(argv(7)), CInt(argv(8)), CInt(argv(9)), _
                CInt(argv(10)), CInt(argv(11)), CInt(argv(12)), CInt(argv(13)), Char32s)
        Catch ex As Exception
            ExceptionHandler.PopupException(ex)
        End Try
    End Sub
    Public Sub GenerateFont(ByVal GameFontName As String, ByVal FontName As String, _
                            ByVal FontStyle As Drawing.FontStyle, ByVal FontSize As Integer, _
                            ByVal DrawOffsetX As Integer, ByVal DrawOffsetY As Integer, _
                            ByVal PicWidth As Integer, ByVal PicHeight As Integer, _
                            ByVal PicBlockWidth As Integer, ByVal PicBlockHeight As Integer, _
                            ByVal BlockWidthDelta As Integer, ByVal BlockHeightDelta As Integer, _
                            ByVal BlockOffsetX As Integer, ByVal BlockOffsetY As Integer, _
                            ByVal Char32s As Char32())
        ' A zero block size would divide by zero in the grid arithmetic below, and a non-positive
        ' page or font size cannot produce any image.
        If FontSize <= 0 Then Throw New ArgumentOutOfRangeException
        If PicBlockWidth <= 0 Then Throw New ArgumentOutOfRangeException
        If PicBlockHeight <= 0 Then Throw New ArgumentOutOfRangeException
        If PicWidth <= 0 Then Throw New ArgumentOutOfRangeException
        If PicHeight <= 0 Then Throw New ArgumentOutOfRangeException

        ' Row-major grid capacity, for example a 512x512 page with 32x32 blocks holds 16*16 = 256
        ' characters; a block larger than the page gives zero and is rejected.
        Dim CharPerPage As Integer = (PicWidth \ PicBlockWidth) * (PicHeight \ PicBlockHeight)
        If CharPerPage <= 0 Then Throw New InvalidOperationException
        ' Ceiling division, so 300 characters at 256 per page give (300+255)\256 = 2 pages.
        Dim PageCount As Integer = (Char32s.Count + CharPerPage - 1) \ CharPerPage
        Dim FxyFile As New FXY
        ' Brightness is the mean of the three 8-bit colour channels, ignoring the top byte.
        Dim Average As Func(Of Integer, Integer) = Function(argb) (BitOperations.Bits(argb, 23, 16) + BitOperations.Bits(argb, 15, 8) + BitOperations.Bits(argb, 7, 0)) \ 3

        ' The font and scratch bitmap are both at twice the target scale so the 2x2 reduction
        ' below smooths glyph edges; these objects are shared by every character and page.
        Using fc As New Drawing.Font(FontName, FontSize * 2, FontStyle, Drawing.GraphicsUnit.Pixel)
            Using fb As New Drawing.Bitmap(PicBlockWidth * 2, PicBlockHeight * 2, Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using fg As Drawing.Graphics = Drawing.Graphics.FromImage(fb)
                    For PageID As Integer = 0 To PageCount - 1
                        Dim PageNumber As Integer = PageID + 1
                        ' Only the last page is partly filled, so 300 characters leave 300 - 256 =
                        ' 44 on page 2.
                        Dim CharPerPageThis As Integer = Math.Min(CharPerPage, Char32s.Count - CharPerPage * PageID)
                        Using pm As New Drawing.Bitmap(PicWidth, PicHeight, Drawing.Imaging.PixelFormat.Format32bppArgb)
                            Using pg As Drawing.Graphics = Drawing.Graphics.FromImage(pm)
                                ' FromArgb(&HFFFFFF) has a zero alpha byte, so the page starts as
                                ' fully transparent white.
                                pg.Clear(Drawing.Color.FromArgb(&HFFFFFF))
                            End Using
                            ' Pixels are copied into an Imaging.Bmp for per-cell writes and copied
                            ' back into pm after all cells are placed, before saving.
                            Dim PicData As Integer(,) = pm.GetRectangle(0, 0, PicWidth, PicHeight)
                            Using PageBmp As New Imaging.Bmp(PicWidth, PicHeight, 32)
                                PageBmp.SetRectangle(0, 0, PicData)
                                For CharID As Integer = 0 To CharPerPageThis - 1
                                    Dim CurrentChar As Char32 = Char32s(CharPerPage * PageID + CharID)

                                    '绘制单元图像
                                    Dim CharX As Integer = (CharID Mod (PicWidth \ PicBlockWidth)) * PicBlockWidth
                                    ' CharID 17 on a 16-column grid of 32-pixel blocks lands in
                                    ' column 1, row 1, at (32, 32).
                                    Dim CharY As Integer = (CharID \ (PicWidth \ PicBlockWidth)) * PicBlockHeight
                                    ' Centers a FontSize square in the block, for example (32 -
                                    ' 24) \ 2 = 4; a font larger than the block gives a negative
                                    ' padding.
                                    Dim CharPaddingX As Integer = (PicBlockWidth - FontSize) \ 2
                                    Dim CharPaddingY As Integer = (PicBlockHeight - FontSize) \ 2
                                    ' Width is measured at double scale, halved and rounded, then
                                    ' clamped so it never exceeds the block.
                                    Dim CharWidth As Integer = CInt(Math.Round(Glyphing.Glyphing.MeasureStringWidth(fg, CurrentChar.ToString, fc)) / 2)
                                    CharWidth = Math.Min(CharWidth, PicBlockWidth)

                                    ' Drawing white on black makes brightness equal to glyph
                                    ' coverage. The padding is doubled to the block bitmap's scale.
                                    fg.Clear(Drawing.Color.Black)
                                    ' DrawOffsetX and DrawOffsetY are added at double scale, so
                                    ' each unit moves the final glyph by half a pixel.
                                    fg.DrawString(CurrentChar.ToString, fc, Drawing.Brushes.White, CharPaddingX * 2 + DrawOffsetX, CharPaddingY * 2 + DrawOffsetY)
                                    Dim BlockData As Integer(,) = fb.GetRectangle(0, 0, PicBlockWidth * 2, PicBlockHeight * 2)
                                    Dim ConvertedBlockData As Integer(,) = New Integer(PicBlockWidth - 1, PicBlockHeight - 1) {}
                                    For iy As Integer = 0 To PicBlockHeight - 1
                                        For ix As Integer = 0 To PicBlockWidth - 1
                                            ' Each output pixel averages four source pixels, so
                                            ' brightness values 255, 255, 0, 0 give 127.
                                            Dim bgr1 As Integer = Average(BlockData(ix * 2, iy * 2))
                                            Dim bgr2 As Integer = Average(BlockData(ix * 2 + 1, iy * 2))
                                            Dim bgr3 As Integer = Average(BlockData(ix * 2, iy * 2 + 1))
                                            Dim bgr4 As Integer = Average(BlockData(ix * 2 + 1, iy * 2 + 1))
                                            Dim bgr As Integer = (bgr1 + bgr2 + bgr3 + bgr4) \ 4
                                            ' The 8-bit average is packed together with the 24-bit
                                            ' constant &HFFFFFF into one pixel value for the page.
                                            ConvertedBlockData(ix, iy) = BitOperations.ComposeBits(bgr, 7, 0, &HFFFFFF, 23, 0)
                                        Next ix
                                    Next iy
                                    PageBmp.SetRectangle(CharX, CharY, ConvertedBlockData)

                                    '生成XY记录
                                    Dim Entry As New FXYEntry
                                    With Entry
                                        ' Character codes are stored offset by 32, so "A" (65) is
                                        ' recorded as 33.
                                        .CharCode = CurrentChar.Value - 32
                                        ' Page numbers start at 1 and match the number in the PNG
                                        ' file name.
                                        .PaaFileNumber = PageNumber
                                        ' The origin is the cell position plus centering padding
                                        ' plus BlockOffset, minus half of the size delta so a
                                        ' widened box stays centered, floored at 0; for example 32
                                        ' + 4 + 0 - 2 \ 2 = 35.
                                        .X = Math.Max(CharX + CharPaddingX + BlockOffsetX - BlockWidthDelta \ 2, 0)
                                        .Y = Math.Max(CharY + CharPaddingY + BlockOffsetY - BlockHeightDelta \ 2, 0)
                                        ' Width grows by BlockWidthDelta from the measured width,
                                        ' and height is based on FontSize rather than the measured
                                        ' glyph, both floored at 0.
                                        .Width = Math.Max(CharWidth + BlockWidthDelta, 0)
                                        .Height = Math.Max(FontSize + BlockHeightDelta, 0)
                                        .KerningWidth = .Width
                                    End With
                                    FxyFile.Entries.Add(Entry)

                                Next CharID
                                PicData = PageBmp.GetRectangle(0, 0, PicWidth, PicHeight)
                            End Using
                            pm.SetRectangle(0, 0, PicData)
                            ' Each page is saved as GameFontName-NN.png with a two-digit page
                            ' number, such as "-01".
                            pm.Save("{0}-{1}.png".Formats(GameFontName, PageNumber.ToString("#00")), System.Drawing.Imaging.ImageFormat.Png)
                        End Using
                    Next PageID
                End Using
            End Using
        End Using
        ' The table is written only after every page has been rendered, and FileMode.Create
        ' replaces any existing file.
        Using stream As New StreamEx("{0}.fxy".Formats(GameFontName), IO.FileMode.Create, IO.FileAccess.ReadWrite)
            FxyFile.Write(stream)
        End Using
    End Sub
End Module
