' Reads and writes a binary glyph-position table made of a 4-character identifier, a 32-bit
' version, then one packed record of seven UInt16 fields per glyph. The reading constructor fills
' Entries from a stream, and Write emits the same header and field order, so any layout change
' must be made in both places. The parameterless constructor starts an empty Entries list for
' building a table in memory.
Imports Firefly, Firefly.TextEncoding

Public Class FXYEntry
    Public CharCode, PaaFileNumber As UInt16
    Public X, Y, Width, Height As UInt16
    Public KerningWidth As UInt16
End Class

Public Class FXY
    Public Entries As List(Of FXYEntry)
    Public Shared ReadOnly Identifier As String = "BIFo"
    Private Shared ReadOnly Version As Integer = &H101
    Public Sub New()
        Entries = New List(Of FXYEntry)
    End Sub
    Public Sub New(ByVal sp As ZeroPositionStreamPasser)
        Entries = New List(Of FXYEntry)
        Dim s As StreamEx = sp.GetStream
        ' A wrong identifier raises InvalidDataException, while a matching identifier with any
        ' other version raises NotSupportedException.
        If s.ReadSimpleString(4) <> Identifier Then Throw New IO.InvalidDataException
        If s.ReadInt32 <> Version Then Throw New NotSupportedException
        ' Record count comes from the bytes left after the header divided by 14, the size of seven
        ' UInt16 fields; leftover bytes are ignored, so 30 remaining bytes give 2 records.
        Dim cnt As Long = (s.Length - s.Position) \ 14
        For i As Long = 0 To cnt - 1
            Dim Entry As New FXYEntry
            With Entry
                .CharCode = s.ReadUInt16
                .PaaFileNumber = s.ReadUInt16
                .X = s.ReadUInt16
                .Y = s.ReadUInt16
                .Width = s.ReadUInt16
                .Height = s.ReadUInt16
                .KerningWidth = s.ReadUInt16
            End With
            Entries.Add(Entry)
        Next i
    End Sub
    Public Sub Write(ByVal sp As ZeroLengthStreamPasser)
        Dim s As StreamEx = sp.GetStream
        s.WriteSimpleString(Identifier, 4)
        s.WriteInt32(Version)
        ' Fields are written in exactly the order the reading constructor expects, with no count
        ' stored, since the reader derives it from stream length.
        For Each Entry As FXYEntry In Entries
            With Entry
                s.WriteUInt16(.CharCode)
                s.WriteUInt16(.PaaFileNumber)
                s.WriteUInt16(.X)
                s.WriteUInt16(.Y)
                s.WriteUInt16(.Width)
                s.WriteUInt16(.Height)
                s.WriteUInt16(.KerningWidth)
            End With
        Next
    End Sub
End Class
