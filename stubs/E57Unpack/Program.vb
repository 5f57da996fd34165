' A stand-in for the outside E57 unpacking helper: E57Unpack FILE --dst FOLDER writes the points of
' FILE to one .csv in FOLDER, as x,y,z lines, or x,y,z,r,g,b where the scan has colour. It reads
' only a part of the E57 format: the first data3D scan; cartesianX, cartesianY and cartesianZ as
' Float (double or single); colorRed, colorGreen and colorBlue as Integer fields of 8 bits (minimum
' 0, maximum 255). The page checksums are skipped, not checked.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Module Program

    Function Main(ByVal Args As String()) As Integer
        Dim SrcFil As String = Args(0), DstDir As String = Args(Array.IndexOf(Args, "--dst") + 1)
        Dim RawBin() As Byte = File.ReadAllBytes(SrcFil)
        Dim PagSiz As Long = BitConverter.ToInt64(RawBin, 40)
        ' Offsets in the file are physical; the content is the stream of pages without their
        ' 4-byte checksums.
        Dim LogStr As New MemoryStream
        For PagPos As Integer = 0 To RawBin.Length - 1 Step PagSiz
            LogStr.Write(RawBin, PagPos, Math.Min(PagSiz - 4, RawBin.Length - PagPos))
        Next
        Dim ToLogical = Function(PhyPos As Long) (PhyPos \ PagSiz) * (PagSiz - 4) + PhyPos Mod PagSiz
        Dim LogRed As New BinaryReader(LogStr)

        LogStr.Position = ToLogical(BitConverter.ToInt64(RawBin, 24))
        Dim XmlDoc As XDocument = XDocument.Parse(Text.Encoding.UTF8.GetString(LogRed.ReadBytes(BitConverter.ToInt64(RawBin, 32))))
        Dim E57Ns As XNamespace = "http://www.astm.org/COMMIT/E57/2010-e57-v1.0"
        Dim PntEle As XElement = XmlDoc.Root.Element(E57Ns + "data3D").Element(E57Ns + "vectorChild").Element(E57Ns + "points")
        Dim RecCnt As Long = CLng(PntEle.Attribute("recordCount"))
        Dim FldLst As List(Of XElement) = PntEle.Element(E57Ns + "prototype").Elements.ToList
        Dim ValLst As List(Of List(Of Double)) = FldLst.Select(Function(FldEle) New List(Of Double)).ToList

        ' The binary section header holds the data's physical offset 16 bytes in.
        LogStr.Position = ToLogical(CLng(PntEle.Attribute("fileOffset"))) + 16
        LogStr.Position = ToLogical(LogRed.ReadInt64)
        Do While ValLst(0).Count < RecCnt
            Dim PktPos As Long = LogStr.Position
            Dim PktTyp As Byte = LogRed.ReadByte : LogRed.ReadByte()
            Dim PktLen As Integer = LogRed.ReadUInt16 + 1
            ' Index and empty packets are stepped over by their length.
            If PktTyp = 1 Then
                Dim BufLen As New List(Of Integer)
                For StrInd As Integer = 1 To LogRed.ReadUInt16
                    BufLen.Add(LogRed.ReadUInt16)
                Next
                For FldInd As Integer = 0 To FldLst.Count - 1
                    ValLst(FldInd).AddRange(Decode(FldLst(FldInd), LogRed.ReadBytes(BufLen(FldInd))))
                Next
            End If
            LogStr.Position = PktPos + PktLen
        Loop

        Dim ColNam As New List(Of String)({"cartesianX", "cartesianY", "cartesianZ"})
        If FldLst.Any(Function(FldEle) FldEle.Name.LocalName = "colorRed") Then ColNam.AddRange({"colorRed", "colorGreen", "colorBlue"})
        Dim ColInd As List(Of Integer) = ColNam.Select(Function(Nam) FldLst.FindIndex(Function(FldEle) FldEle.Name.LocalName = Nam)).ToList
        Using CsvFil As New StreamWriter(Path.Combine(DstDir, Path.GetFileNameWithoutExtension(SrcFil) & ".csv"))
            For RecInd As Integer = 0 To RecCnt - 1
                CsvFil.WriteLine(String.Join(",", ColInd.Select(Function(Ind) ValLst(Ind)(RecInd).ToString("R", CultureInfo.InvariantCulture))))
            Next
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' A Float is 8 bytes, or 4 with precision single; an Integer is its value less the minimum in
    ''' one byte.
    ''' </summary>
    Private Function Decode(ByVal FldEle As XElement, ByVal BufBin() As Byte) As IEnumerable(Of Double)
        If CStr(FldEle.Attribute("type")) = "Integer" Then
            Dim MinVal As Long = If(CType(FldEle.Attribute("minimum"), Long?), 0)
            Return BufBin.Select(Function(Val) CDbl(Val + MinVal))
        ElseIf CStr(FldEle.Attribute("precision")) = "single" Then
            Return Enumerable.Range(0, BufBin.Length \ 4).Select(Function(Ind) CDbl(BitConverter.ToSingle(BufBin, Ind * 4)))
        End If
        Return Enumerable.Range(0, BufBin.Length \ 8).Select(Function(Ind) BitConverter.ToDouble(BufBin, Ind * 8))
    End Function

End Module
