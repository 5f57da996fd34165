Imports System.IO

''' <summary>
''' Writes values to a binary stream. A Count writes the value that many times, big-endian when
''' the Count is negative: WriteInt32(Wrt, 9994, -1) writes 00 00 27 0A once.
''' </summary>
Public Module GenBinary

    ''' <summary>
    ''' One byte a character. Len above 0 pads with Chr(0) or cuts to exactly Len bytes; Len 0
    ''' writes the text as it is. The flag is not used.
    ''' </summary>
    Public Sub WriteString(ByVal Wrt As BinaryWriter, ByVal Text As String, ByVal Len As Integer, ByVal Flag As Boolean)
        If Len > 0 Then Text = Text.PadRight(Len, Chr(0)).Substring(0, Len)
        Wrt.Write(Array.ConvertAll(Text.ToCharArray, Function(Chr) CByte(AscW(Chr) And 255)))
    End Sub

    Private Sub WriteBytes(ByVal Wrt As BinaryWriter, ByVal Bytes() As Byte, ByVal Count As Integer)
        If Count < 0 AndAlso BitConverter.IsLittleEndian Then Array.Reverse(Bytes)
        For Ind As Integer = 1 To Math.Abs(Count)
            Wrt.Write(Bytes)
        Next
    End Sub

    Public Sub WriteByte(ByVal Wrt As BinaryWriter, ByVal Value As Byte, ByVal Count As Integer)
        WriteBytes(Wrt, {Value}, Count)
    End Sub

    Public Sub WriteInt16(ByVal Wrt As BinaryWriter, ByVal Value As Short, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

    Public Sub WriteShort(ByVal Wrt As BinaryWriter, ByVal Value As Short, ByVal Count As Integer)
        WriteInt16(Wrt, Value, Count)
    End Sub

    Public Sub WriteUInt16(ByVal Wrt As BinaryWriter, ByVal Value As UShort, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

    Public Sub WriteUShort(ByVal Wrt As BinaryWriter, ByVal Value As UShort, ByVal Count As Integer)
        WriteUInt16(Wrt, Value, Count)
    End Sub

    Public Sub WriteInt32(ByVal Wrt As BinaryWriter, ByVal Value As Integer, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

    Public Sub WriteUInt32(ByVal Wrt As BinaryWriter, ByVal Value As UInteger, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

    Public Sub WriteUInt64(ByVal Wrt As BinaryWriter, ByVal Value As ULong, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

    Public Sub WriteSingle(ByVal Wrt As BinaryWriter, ByVal Value As Single, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

    Public Sub WriteDouble(ByVal Wrt As BinaryWriter, ByVal Value As Double, ByVal Count As Integer)
        WriteBytes(Wrt, BitConverter.GetBytes(Value), Count)
    End Sub

End Module
