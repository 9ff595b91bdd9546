' Stand-in for the Firefly library that src/ imports (it cannot be had here): a file stream
' with the little-endian reads and writes that FXY and GenerateFont call.

Public Class StreamEx
    Inherits IO.FileStream
    Public Sub New(ByVal Path As String, ByVal Mode As IO.FileMode, ByVal Access As IO.FileAccess)
        MyBase.New(Path, Mode, Access)
    End Sub
    Private Function ReadBytes(ByVal Count As Integer) As Byte()
        Dim Bytes As Byte() = New Byte(Count - 1) {}
        If Read(Bytes, 0, Count) <> Count Then Throw New IO.EndOfStreamException
        Return Bytes
    End Function
    ''' <summary>Count bytes of ASCII, the NUL padding trimmed.</summary>
    Public Function ReadSimpleString(ByVal Count As Integer) As String
        Return System.Text.Encoding.ASCII.GetString(ReadBytes(Count)).TrimEnd(ChrW(0))
    End Function
    ''' <summary>Count bytes of ASCII, padded with NUL.</summary>
    Public Sub WriteSimpleString(ByVal s As String, ByVal Count As Integer)
        Dim Bytes As Byte() = New Byte(Count - 1) {}
        System.Text.Encoding.ASCII.GetBytes(s, 0, Math.Min(s.Length, Count), Bytes, 0)
        Write(Bytes, 0, Count)
    End Sub
    Public Function ReadInt32() As Int32
        Return BitConverter.ToInt32(ReadBytes(4), 0)
    End Function
    Public Sub WriteInt32(ByVal Value As Int32)
        Write(BitConverter.GetBytes(Value), 0, 4)
    End Sub
    Public Function ReadUInt16() As UInt16
        Return BitConverter.ToUInt16(ReadBytes(2), 0)
    End Function
    Public Sub WriteUInt16(ByVal Value As UInt16)
        Write(BitConverter.GetBytes(Value), 0, 2)
    End Sub
End Class

''' <summary>Hands on a stream moved to position 0, for reading from its start.</summary>
Public Class ZeroPositionStreamPasser
    Private BaseStream As StreamEx
    Public Sub New(ByVal s As StreamEx)
        s.Position = 0
        BaseStream = s
    End Sub
    Public Function GetStream() As StreamEx
        Return BaseStream
    End Function
    Public Shared Widening Operator CType(ByVal s As StreamEx) As ZeroPositionStreamPasser
        Return New ZeroPositionStreamPasser(s)
    End Operator
End Class

''' <summary>Hands on a stream cut to length 0, for writing anew.</summary>
Public Class ZeroLengthStreamPasser
    Private BaseStream As StreamEx
    Public Sub New(ByVal s As StreamEx)
        s.SetLength(0)
        BaseStream = s
    End Sub
    Public Function GetStream() As StreamEx
        Return BaseStream
    End Function
    Public Shared Widening Operator CType(ByVal s As StreamEx) As ZeroLengthStreamPasser
        Return New ZeroLengthStreamPasser(s)
    End Operator
End Class
