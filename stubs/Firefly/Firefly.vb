' Stand-in for the Firefly library that src/ imports (it cannot be had here): the error popup,
' bit fields and string formatting that Main calls.

Public NotInheritable Class ExceptionHandler
    ''' <summary>Shows the exception to the user in a message box (needs a screen).</summary>
    Public Shared Sub PopupException(ByVal ex As Exception)
        Windows.Forms.MessageBox.Show(ex.ToString, ex.GetType.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
    End Sub
End Class

Public NotInheritable Class BitOperations
    ''' <summary>Bits High down to Low of Value, shifted down to bit 0.</summary>
    Public Shared Function Bits(ByVal Value As Int32, ByVal High As Integer, ByVal Low As Integer) As Int32
        Return CInt((CLng(Value) >> Low) And ((1L << (High - Low + 1)) - 1))
    End Function
    ''' <summary>
    ''' (Value, High, Low) triples: the bits of each placed side by side, the first triple the most
    ''' significant.
    ''' </summary>
    Public Shared Function ComposeBits(ByVal ParamArray Triples As Int32()) As Int32
        Dim Result As Long = 0
        For i As Integer = 0 To Triples.Length - 1 Step 3
            Dim Width As Integer = Triples(i + 1) - Triples(i + 2) + 1
            Result = (Result << Width) Or Bits(Triples(i), Triples(i + 1), Triples(i + 2))
        Next
        ' Keeps the low 32 bits with their sign, so a set top bit does not overflow.
        Return CInt(Result << 32 >> 32)
    End Function
End Class

Public Module StringExtensions
    <Extension()> Public Function Formats(ByVal This As String, ByVal ParamArray Args As Object()) As String
        Return String.Format(This, Args)
    End Function
End Module
