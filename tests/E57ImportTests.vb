Imports System.IO
Imports Xunit

Public Class E57ImportTests

    ''' <summary>
    ''' An E57 file of 1024-byte pages: header, one compressed-vector section with one data packet
    ''' (X, Y, Z doubles, then R, G, B bytes), then the XML. Checksums are left zero.
    ''' </summary>
    Private Shared Function E57File(ByVal PntCnt As Integer) As String
        ' The file is built as one logical byte stream without page checksums, then cut into
        ' 1020-byte pages that each gain four zero checksum bytes when copied out to disk.
        Dim LogStr As New MemoryStream, Wrt As New BinaryWriter(LogStr)
        ' Reserves the 48-byte file header, which is filled in last, once the physical file length
        ' and the XML offset are known.
        Wrt.Write(New Byte(47) {})
        Dim BufLen As Integer() = {PntCnt * 8, PntCnt * 8, PntCnt * 8, PntCnt, PntCnt, PntCnt}
        ' Packet header (6 bytes) plus one UShort length per buffer (12 bytes) plus the buffers,
        ' rounded up to a multiple of 4; for 60 points, 6 + 12 + 1620 = 1638 becomes 1640.
        Dim PktLen As Integer = ((6 + 12 + BufLen.Sum + 3) \ 4) * 4
        ' The 32-byte section header sits at logical offset 48, so the packet starts at 80, still
        ' inside the first page, where logical and physical offsets agree.
        Wrt.Write(CByte(1)) : Wrt.Write(New Byte(6) {}) : Wrt.Write(CLng(32 + PktLen)) : Wrt.Write(80L) : Wrt.Write(0L)
        Wrt.Write(CByte(1)) : Wrt.Write(CByte(0)) : Wrt.Write(CUShort(PktLen - 1)) : Wrt.Write(CUShort(6))
        Array.ForEach(BufLen, Sub(Len) Wrt.Write(CUShort(Len)))
        For Axis As Integer = 1 To 3
            For Ind As Integer = 0 To PntCnt - 1
                ' Axis 1, 2, 3 gives X = Ind + 0.25, Y = 2·Ind + 0.25, Z = 3·Ind + 0.25, so point
                ' 59 is (59.25, 118.25, 177.25).
                Wrt.Write(Ind * Axis + 0.25)
            Next
        Next
        For Axis As Integer = 1 To 3
            For Ind As Integer = 0 To PntCnt - 1
                ' Colours reuse the same Ind·Axis products wrapped to a byte, so point 59 gets 59,
                ' 118 and 177.
                Wrt.Write(CByte((Ind * Axis) Mod 256))
            Next
        Next
        ' Pads out to the rounded packet length so the XML starts right after the packet, at 1720
        ' for 60 points.
        LogStr.SetLength(80 + PktLen) : LogStr.Position = LogStr.Length
        Dim XmlPos As Long = LogStr.Length
        Dim Xml As Byte() = Text.Encoding.UTF8.GetBytes(
            "<e57Root type=""Structure"" xmlns=""http://www.astm.org/COMMIT/E57/2010-e57-v1.0""><data3D type=""Vector""><vectorChild type=""Structure"">" &
            "<points type=""CompressedVector"" fileOffset=""48"" recordCount=""" & PntCnt & """><prototype type=""Structure"">" &
            "<cartesianX type=""Float""/><cartesianY type=""Float"" precision=""double""/><cartesianZ type=""Float""/>" &
            "<colorRed type=""Integer"" minimum=""0"" maximum=""255""/><colorGreen type=""Integer"" minimum=""0"" maximum=""255""/>" &
            "<colorBlue type=""Integer"" minimum=""0"" maximum=""255""/></prototype></points></vectorChild></data3D></e57Root>")
        Wrt.Write(Xml)
        ' Rounds the logical length up to whole 1020-byte pages.
        LogStr.SetLength(((LogStr.Length + 1019) \ 1020) * 1020)
        Dim PhyLen As Long = (LogStr.Length \ 1020) * 1024
        LogStr.Position = 0 : Wrt.Write("ASTM-E57".ToCharArray) : Wrt.Write(1) : Wrt.Write(0)
        ' The XML offset is made physical: logical 1720 lies 700 bytes into page 1, giving 1024 +
        ' 700 = 1724.
        Wrt.Write(PhyLen) : Wrt.Write((XmlPos \ 1020) * 1024 + XmlPos Mod 1020) : Wrt.Write(CLng(Xml.Length)) : Wrt.Write(1024L)
        Dim FilNam As String = CloudFileTests.TempFile(".e57")
        Using PhyStr As FileStream = File.Create(FilNam)
            ' Each 1020-byte slice of the padded stream becomes one 1024-byte page on disk.
            For PagPos As Integer = 0 To LogStr.Length - 1 Step 1020
                PhyStr.Write(LogStr.GetBuffer, PagPos, 1020) : PhyStr.Write(New Byte(3) {}, 0, 4)
            Next
        End Using
        Return FilNam
    End Function

    <Fact>
    Public Sub ImportsE57ThroughTheHelper()
        Using Cloud As New CloudFile
            Cloud.Import(E57File(60))
            Assert.Equal(60UI, Cloud.Count)
            Dim Pnt As CloudSupport.CloudPoint = Cloud.Record(59)
            Assert.Equal({59.25, 118.25, 177.25}, {Pnt.X, Pnt.Y, Pnt.Z})
            Assert.Equal(New Byte() {59, 118, 177}, {Pnt.R, Pnt.G, Pnt.B})
            Assert.True(Cloud.HasColor)
        End Using
    End Sub

End Class
