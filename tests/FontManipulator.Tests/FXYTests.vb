''' <summary>
''' Round-trips FXY tables through temporary files: written entries must read back field for field
''' with a trailing fragment dropped, and a changed tag or version must be refused with distinct
''' exception types.
''' </summary>
Public Class FXYTests
    Private Shared Function Load(ByVal Bytes As Byte()) As FXY
        Dim Path As String = IO.Path.GetTempFileName
        IO.File.WriteAllBytes(Path, Bytes)
        Try
            Using s As New StreamEx(Path, IO.FileMode.Open, IO.FileAccess.Read)
                ' The stream is closed before Finally deletes the file, and the file is deleted
                ' even when FXY refuses the bytes.
                Return New FXY(s)
            End Using
        Finally
            IO.File.Delete(Path)
        End Try
    End Function

    <Fact>
    Public Sub WrittenTableReadsBackAndPartialRecordIsIgnored()
        Dim Table As New FXY
        Table.Entries.Add(New FXYEntry With {.CharCode = 33, .PaaFileNumber = 2, .X = 3, .Y = 4, .Width = 5, .Height = 6, .KerningWidth = 7})
        Table.Entries.Add(New FXYEntry With {.CharCode = &HFFFF, .PaaFileNumber = 1})
        Dim Path As String = IO.Path.GetTempFileName
        Using s As New StreamEx(Path, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            Table.Write(s)
        End Using
        Dim Bytes As Byte() = IO.File.ReadAllBytes(Path)
        IO.File.Delete(Path)
        ' An 8-byte header plus 14 bytes per entry gives 36 bytes for the two entries.
        Assert.Equal(8 + 2 * 14, Bytes.Length)
        Assert.Equal({&H42, &H49, &H46, &H6F, 1, 1, 0, 0, 33, 0, 2, 0}, Bytes.Take(12).Select(Function(b) CInt(b)))

        ' Two extra bytes, short of a 14-byte record, must not add a third entry.
        Dim Read As FXY = Load(Bytes.Concat({CByte(9), CByte(9)}).ToArray)
        Assert.Equal(2, Read.Entries.Count)
        Dim e As FXYEntry = Read.Entries(0)
        Assert.Equal({33, 2, 3, 4, 5, 6, 7}, {CInt(e.CharCode), e.PaaFileNumber, e.X, e.Y, e.Width, e.Height, e.KerningWidth})
        Assert.Equal(&HFFFF, CInt(Read.Entries(1).CharCode))
    End Sub

    <Fact>
    Public Sub WrongTagOrVersionIsRefused()
        ' The first case differs from a good header only in one tag byte; the second only in the
        ' version byte.
        Assert.Throws(Of IO.InvalidDataException)(Function() Load({&H42, &H49, &H46, &H4F, 1, 1, 0, 0}))
        Assert.Throws(Of NotSupportedException)(Function() Load({&H42, &H49, &H46, &H6F, 2, 1, 0, 0}))
    End Sub
End Class
