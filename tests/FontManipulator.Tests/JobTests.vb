''' <summary>
''' The jobs, run as a user runs them: Main.Run with the typed arguments in a fresh working folder.
''' One class, so these tests run one at a time.
''' </summary>
Public Class JobTests
    Implements IDisposable
    Private ReadOnly OldFolder As String = Environment.CurrentDirectory
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = OldFolder
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Shared Function Args(ByVal ParamArray Extra As String()) As String()
        Return {"Demo", "DejaVu Sans", "0", "24", "0", "0", "256", "256", "32", "32", "0", "0", "0", "0"}.Concat(Extra).ToArray
    End Function
    Private Shared Function ReadTable() As List(Of FXYEntry)
        Using s As New StreamEx("Demo.fxy", IO.FileMode.Open, IO.FileAccess.Read)
            Return New FXY(s).Entries
        End Using
    End Function

    <Fact>
    Public Sub WrongArgumentCountPrintsUsage()
        Dim Out As New IO.StringWriter
        Dim OldOut As IO.TextWriter = Console.Out
        Console.SetOut(Out)
        Try
            Main.Run(Args().Take(13).ToArray)
        Finally
            Console.SetOut(OldOut)
        End Try
        Assert.Contains("Usage:", Out.ToString)
        Assert.Empty(IO.Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub DefaultCharactersAreSavedThenRead()
        Main.Run(Args())
        ' Symbols and Chars together are the printable ASCII characters, sorted.
        Dim Expected As String = New String(Enumerable.Range(32, 95).Select(Function(i) ChrW(i)).ToArray)
        Assert.Equal({CByte(&HFF), CByte(&HFE)}, IO.File.ReadAllBytes("DefaultCharFile.txt").Take(2))
        Assert.Equal(Expected, IO.File.ReadAllText("DefaultCharFile.txt"))
        ' 95 characters at 64 a page.
        Assert.True(IO.File.Exists("Demo-02.png"))
        Assert.False(IO.File.Exists("Demo-03.png"))
        Assert.Equal(95, ReadTable.Count)

        IO.File.WriteAllText("DefaultCharFile.txt", "zA", Text.Encoding.Unicode)
        Main.Run(Args())
        Assert.Equal({&H5A, &H21}, ReadTable.Select(Function(e) CInt(e.CharCode)))
    End Sub

    <Fact>
    Public Sub CharacterFileGivesTableByTheLayoutRules()
        IO.File.WriteAllText("chars.txt", "AB" & ChrW(&H4E2D) & "CD")
        ' 64x64 pages of 32x32 blocks hold 4 characters; size 24 gives a padding of 4.
        ' Width delta 4, height delta 2, block offsets 1 and 3.
        Main.Run({"Demo", "DejaVu Sans", "0", "24", "0", "0", "64", "64", "32", "32", "4", "2", "1", "3", "chars.txt"})
        Dim Table As List(Of FXYEntry) = ReadTable()
        Assert.Equal({&H21, &H22, &H4E0D, &H23, &H24}, Table.Select(Function(e) CInt(e.CharCode)))
        Assert.Equal({1, 1, 1, 1, 2}, Table.Select(Function(e) CInt(e.PaaFileNumber)))
        Assert.Equal({3, 35, 3, 35, 3}, Table.Select(Function(e) CInt(e.X)))
        Assert.Equal({6, 6, 38, 38, 6}, Table.Select(Function(e) CInt(e.Y)))
        For Each e As FXYEntry In Table
            Assert.Equal(26, CInt(e.Height))
            Assert.InRange(CInt(e.Width), 5, 36)
            Assert.Equal(e.Width, e.KerningWidth)
        Next
    End Sub

    <Fact>
    Public Sub PagesHoldGlyphsOverTransparency()
        IO.File.WriteAllText("chars.txt", "@@@@@")
        ' 70x70 pages hold 4 blocks; the strip right of x 64 is in no block.
        Main.Run({"Demo", "DejaVu Sans", "0", "24", "0", "0", "70", "70", "32", "32", "0", "0", "0", "0", "chars.txt"})
        Dim Alpha = Function(b As Drawing.Bitmap, x0 As Integer, y0 As Integer, w As Integer, h As Integer) _
            From x In Enumerable.Range(x0, w), y In Enumerable.Range(y0, h) Select CInt(b.GetPixel(x, y).A)
        Using Page1 As New Drawing.Bitmap("Demo-01.png"), Page2 As New Drawing.Bitmap("Demo-02.png")
            Assert.Contains(Alpha(Page1, 0, 0, 32, 32), Function(a) a > 0)
            Assert.Contains(Alpha(Page1, 0, 0, 32, 32), Function(a) a = 0)
            Assert.All(Alpha(Page1, 64, 0, 6, 70), Sub(a) Assert.Equal(0, a))
            ' The last page holds only the fifth character.
            Assert.Contains(Alpha(Page2, 0, 0, 32, 32), Function(a) a > 0)
            Assert.All(Alpha(Page2, 32, 0, 38, 70), Sub(a) Assert.Equal(0, a))
        End Using

        ' A 64 block and size 16 give a padding of 24: the glyph starts right of and below the
        ' recorded X and Y, not at half the padding.
        Main.Run({"Demo", "DejaVu Sans", "0", "16", "0", "0", "64", "64", "64", "64", "0", "0", "0", "0", "chars.txt"})
        Dim Entry As FXYEntry = ReadTable()(0)
        Using Page1 As New Drawing.Bitmap("Demo-01.png")
            Assert.Contains(Alpha(Page1, 0, 0, 64, 64), Function(a) a > 0)
            Assert.All(Alpha(Page1, 0, 0, Entry.X, 64), Sub(a) Assert.Equal(0, a))
            Assert.All(Alpha(Page1, 0, 0, 64, Entry.Y), Sub(a) Assert.Equal(0, a))
        End Using
    End Sub

    <Fact>
    Public Sub BadValuesThrowBeforeAnyTableIsWritten()
        Dim Chars As TextEncoding.Char32() = TextEncoding.String16.ToUTF32("A")
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Main.GenerateFont("Demo", "DejaVu Sans", 0, 0, 0, 0, 256, 256, 32, 32, 0, 0, 0, 0, Chars))
        Assert.Throws(Of InvalidOperationException)(Sub() Main.GenerateFont("Demo", "DejaVu Sans", 0, 24, 0, 0, 256, 256, 512, 32, 0, 0, 0, 0, Chars))
        Assert.False(IO.File.Exists("Demo.fxy"))
    End Sub
End Class
