' A plain stand-in for the laszip.net LAZ codec, which no package registry serves. It does not
' compress and does not write the LAZ format: it keeps the header values and each point's
' coordinates, class and colour in a file of its own, and reads back only the files it wrote.
' Every call returns 0 when it worked.
Imports System.IO

Public Class LASheader
    Public number_of_point_records As UInteger
    Public extended_number_of_point_records As ULong
    Public min_x As Double, min_y As Double, min_z As Double
    Public max_x As Double, max_y As Double, max_z As Double
    Public x_offset As Double, y_offset As Double, z_offset As Double
End Class

Public Class LASpoint
    Public classification As Byte
    Public rgb As UShort() = New UShort(3) {}
End Class

Public Class LASzip
    Private Const Signature As String = "LAZSTAND"
    Public header As New LASheader
    Public point As New LASpoint
    Private ReadOnly _Coords(2) As Double
    Private _Writer As BinaryWriter
    Private _Reader As BinaryReader

    Public Function clean() As Integer
        header = New LASheader : point = New LASpoint
        Return 0
    End Function

    ''' <summary>
    ''' The compress flag is ignored and the file is the same either way, unlike laszip.net, which
    ''' writes LAZ or plain LAS by it.
    ''' </summary>
    Public Function open_writer(ByVal file_name As String, ByVal compress As Boolean) As Integer
        _Writer = New BinaryWriter(File.Create(file_name))
        _Writer.Write(Signature.ToCharArray)
        With header
            _Writer.Write(.number_of_point_records) : _Writer.Write(.extended_number_of_point_records)
            For Each HdrVal As Double In {.min_x, .min_y, .min_z, .max_x, .max_y, .max_z, .x_offset, .y_offset, .z_offset}
                _Writer.Write(HdrVal)
            Next
        End With
        Return 0
    End Function

    ''' <summary>
    ''' Coordinates are kept as exact doubles with no scale or offset, unlike laszip.net, which
    ''' rounds them to the header's scaled integers.
    ''' </summary>
    Public Function set_coordinates(ByVal coordinates As Double()) As Integer
        Array.Copy(coordinates, _Coords, 3)
        Return 0
    End Function

    Public Function write_point() As Integer
        For Each CrdVal As Double In _Coords
            _Writer.Write(CrdVal)
        Next
        _Writer.Write(point.classification)
        For Each RgbVal As UShort In point.rgb
            _Writer.Write(RgbVal)
        Next
        Return 0
    End Function

    Public Function close_writer() As Integer
        _Writer.Close() : _Writer = Nothing
        Return 0
    End Function

    Public Function open_reader(ByVal file_name As String, ByRef is_compressed As Boolean) As Integer
        _Reader = New BinaryReader(File.OpenRead(file_name))
        If New String(_Reader.ReadChars(Signature.Length)) <> Signature Then Return 1
        With header
            .number_of_point_records = _Reader.ReadUInt32 : .extended_number_of_point_records = _Reader.ReadUInt64
            .min_x = _Reader.ReadDouble : .min_y = _Reader.ReadDouble : .min_z = _Reader.ReadDouble
            .max_x = _Reader.ReadDouble : .max_y = _Reader.ReadDouble : .max_z = _Reader.ReadDouble
            .x_offset = _Reader.ReadDouble : .y_offset = _Reader.ReadDouble : .z_offset = _Reader.ReadDouble
        End With
        ' Always False here, as no file this stub reads is compressed.
        is_compressed = False
        Return 0
    End Function

    Public Function read_point() As Integer
        If _Reader.BaseStream.Length - _Reader.BaseStream.Position < 33 Then Return 1
        For CrdInd As Integer = 0 To 2
            _Coords(CrdInd) = _Reader.ReadDouble
        Next
        point.classification = _Reader.ReadByte
        For RgbInd As Integer = 0 To 3
            point.rgb(RgbInd) = _Reader.ReadUInt16
        Next
        Return 0
    End Function

    Public Function get_coordinates(ByVal coordinates As Double()) As Integer
        Array.Copy(_Coords, coordinates, 3)
        Return 0
    End Function

    Public Function close_reader() As Integer
        _Reader.Close() : _Reader = Nothing
        Return 0
    End Function
End Class
