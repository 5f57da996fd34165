Public Module GenConvert

    ''' <summary>
    ''' The Integer with its bytes reversed: big-endian to little-endian and back.
    ''' </summary>
    Public Function EndianInteger(ByVal Value As Integer) As Integer
        Dim Bytes() As Byte = BitConverter.GetBytes(Value)
        Array.Reverse(Bytes)
        Return BitConverter.ToInt32(Bytes, 0)
    End Function

End Module
