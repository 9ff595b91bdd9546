' Stand-in for the Firefly library that src/ imports (it cannot be had here): characters as
' Unicode code points.

Namespace TextEncoding
    ''' <summary>One Unicode code point.</summary>
    Public Structure Char32
        Public ReadOnly Value As Int32
        Public Sub New(ByVal Value As Int32)
            Me.Value = Value
        End Sub
        ''' <summary>The code point as UTF-16, a surrogate pair above U+FFFF.</summary>
        Public Overrides Function ToString() As String
            Return Char.ConvertFromUtf32(Value)
        End Function
    End Structure

    Public NotInheritable Class String16
        ''' <summary>The code points of s, a surrogate pair joined into one.</summary>
        Public Shared Function ToUTF32(ByVal s As String) As Char32()
            Dim Chars As New List(Of Char32)
            Dim i As Integer = 0
            While i < s.Length
                Chars.Add(New Char32(Char.ConvertToUtf32(s, i)))
                i += If(Char.IsHighSurrogate(s(i)), 2, 1)
            End While
            Return Chars.ToArray
        End Function
    End Class

    Public Module TextEncoding
        Public ReadOnly UTF16 As System.Text.Encoding = System.Text.Encoding.Unicode
        <Extension()> Public Function ToUTF16B(ByVal Chars As Char32()) As String
            Return String.Concat(Chars.Select(Function(c) c.ToString))
        End Function
    End Module
End Namespace

Namespace Texting
    Public NotInheritable Class Txt
        ''' <summary>The text of a file, its encoding from the byte order mark, else UTF-8.</summary>
        Public Shared Function ReadFile(ByVal Path As String) As String
            Return IO.File.ReadAllText(Path)
        End Function
        Public Shared Sub WriteFile(ByVal Path As String, ByVal Encoding As System.Text.Encoding, ByVal Text As String, ByVal WithByteOrderMark As Boolean)
            Dim Mark As Byte() = If(WithByteOrderMark, Encoding.GetPreamble, New Byte() {})
            IO.File.WriteAllBytes(Path, Mark.Concat(Encoding.GetBytes(Text)).ToArray)
        End Sub
    End Class
End Namespace
