Imports System.IO
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

Public Class ShapeFileTests

    ''' <summary>
    ''' Reads a big-endian Int32, the byte order shapefiles use for the file code, the file length
    ''' and the record headers.
    ''' </summary>
    Private Shared Function BigInt(ByVal Bytes() As Byte, ByVal Pos As Integer) As Integer
        Return (CInt(Bytes(Pos)) << 24) Or (CInt(Bytes(Pos + 1)) << 16) Or (CInt(Bytes(Pos + 2)) << 8) Or Bytes(Pos + 3)
    End Function

    <Fact>
    Public Sub WritesAPointZSet()
        Dim ShpFil As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".shp")
        Using Shape As New ShapeFile
            Shape.Create(ShpFil, ShapeSupport.ShapeType.PointZ)
            Shape.AddField("NAME", "C", 8)
            For Ind As Integer = 1 To 2
                Shape.Measure = Ind * 10
                Shape.WritePoint(New Point3d(Ind, Ind * 2, Ind * 3))
                Shape.WriteData(New Dictionary(Of String, String) From {{"name", "P" & Ind}})
            Next
        End Using
        Dim Shp() As Byte = File.ReadAllBytes(ShpFil)
        Dim Shx() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShpFil, ".shx"))
        Dim Dbf() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShpFil, ".dbf"))
        ' Two PointZ records of 8 + 36 bytes after the 100-byte header.
        Assert.Equal(188, Shp.Length)
        ' File code 9994, then the file length in 16-bit words: 188 bytes is 94 words.
        Assert.Equal({9994, 94}, {BigInt(Shp, 0), BigInt(Shp, 24)})
        ' The shape type is little-endian; 11 is PointZ.
        Assert.Equal(11, BitConverter.ToInt32(Shp, 32))
        ' The second record header sits at 100 + 44 = 144: record number 2 and a content length of
        ' 18 words, 36 bytes for type, X, Y, Z and M.
        Assert.Equal({2, 18}, {BigInt(Shp, 144), BigInt(Shp, 148)})
        ' Record 2 content starts at 152; the type and three doubles put M at 180, holding the
        ' Measure set before that point, 2 × 10.
        Assert.Equal(20.0, BitConverter.ToDouble(Shp, 180))
        ' The index is a 100-byte header plus one 8-byte entry per record.
        Assert.Equal(116, Shx.Length)
        ' Index length 116 / 2 = 58 words, then each entry as word offset and length: record 1 at
        ' 50 (byte 100), record 2 at 72 (byte 144) with length 18.
        Assert.Equal({58, 50, 72, 18}, {BigInt(Shx, 24), BigInt(Shx, 100), BigInt(Shx, 108), BigInt(Shx, 112)})
        ' dBase record count, little-endian.
        Assert.Equal(2, BitConverter.ToInt32(Dbf, 4))
        Assert.Equal("NAME", Text.Encoding.ASCII.GetString(Dbf, 32, 4))
        ' The field type byte lies at 32 + 11.
        Assert.Equal(AscW("C"), Dbf(43))
        ' Records start after the 32-byte header, one 32-byte field descriptor and the terminator
        ' byte, at 65; each is a deletion flag plus 8 characters, so record 2 starts at 74, and
        ' the lowercase key "name" still filled NAME.
        Assert.Equal(" P2      ", Text.Encoding.ASCII.GetString(Dbf, 65 + 9, 9))
        ' Closing end-of-file marker 0x1A.
        Assert.Equal(26, Dbf(Dbf.Length - 1))
    End Sub

    ''' <summary>
    ''' Creates a set with a C8 NAME and an F10.2 AREA field, lets the caller write the records, and
    ''' relies on disposal to finish the files before returning the .shp path.
    ''' </summary>
    Private Shared Function WriteSet(ByVal ShpTyp As ShapeSupport.ShapeType, ByVal WriteRecords As Action(Of ShapeFile)) As String
        Dim ShpFil As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".shp")
        Using Shape As New ShapeFile
            Shape.Create(ShpFil, ShpTyp)
            Shape.AddField("NAME", "C", 8)
            Shape.AddField("AREA", "F", 10, 2)
            WriteRecords(Shape)
        End Using
        Return ShpFil
    End Function

    Private Shared Function Ring(ByVal X As Double, ByVal Z As Double) As List(Of Point3d)
        ' An open unit square in the X–Y plane at height Z with corner (X, 0); the first point is
        ' not repeated.
        Return New List(Of Point3d) From {New Point3d(X, 0, Z), New Point3d(X + 1, 0, Z), New Point3d(X + 1, 1, Z), New Point3d(X, 1, Z)}
    End Function

    <Fact>
    Public Sub ReadsASetBack()
        Dim PntFil As String = WriteSet(ShapeSupport.ShapeType.PointZ, Sub(Shape)
                                                                          For Ind As Integer = 1 To 2
                                                                              Shape.Measure = Ind * 10
                                                                              Shape.WritePoint(New Point3d(Ind, Ind * 2, Ind * 3))
                                                                              Shape.WriteData(New Dictionary(Of String, String) From {{"NAME", "P" & Ind}, {"AREA", "1.5"}})
                                                                          Next
                                                                      End Sub)
        Using Shape As New ShapeFile
            Shape.Open(PntFil)
            ' FileSize is counted in bytes, unlike the header's word count.
            Assert.Equal({2, 188}, {CInt(Shape.Count), Shape.FileSize})
            Assert.Equal(ShapeSupport.ShapeType.PointZ, Shape.FileType)
            ' The extents are the box around (1, 2, 3) and (2, 4, 6).
            Assert.Equal(New Point3d(2, 4, 6), Shape.Extents.MaxPoint)
            Assert.Equal(New Point3d(1, 2, 3), Shape.Extents.MinPoint)
            Assert.Equal({"NAME", "AREA"}, Shape.FieldList.Select(Function(Fld) Fld.FldNam))
            ' FldLen gives only the width; AREA's two decimals are not part of it.
            Assert.Equal({"C8", "F10"}, Shape.FieldList.Select(Function(Fld) Fld.FldTyp & Fld.FldLen))
            ' Indexes are zero-based, and reading a point also loads its measure into Measure.
            Assert.Equal(New Point3d(2, 4, 6), Shape.ReadPoint(1))
            Assert.Equal(20.0, Shape.Measure)
            Assert.Equal("P2", Shape.ReadData(1)("NAME"))
        End Using
        Dim PlyFil As String = WriteSet(ShapeSupport.ShapeType.PolygonZ, Sub(Shape)
                                                                            Shape.WritePoints(New List(Of List(Of Point3d)) From {Ring(0, 5), Ring(3, 7)})
                                                                            ' Only AREA is given, so NAME of the first record
                                                                            ' stays blank.
                                                                            Shape.WriteData(New Dictionary(Of String, String) From {{"AREA", "12.5"}})
                                                                            Shape.WritePoints(New List(Of List(Of Point3d)) From {Ring(9, 1)})
                                                                            Shape.WriteData(New Dictionary(Of String, String) From {{"NAME", "One"}, {"AREA", "3"}})
                                                                        End Sub)
        ' Measures are optional in PolygonZ: the last record leaves out its 48-byte block, and its
        ' index entry says 80 words.
        Using ShpStr As FileStream = File.Open(PlyFil, FileMode.Open)
            ' The last record stores its four open-ring points, so its measure block is 16 range
            ' bytes plus 4 × 8.
            ShpStr.SetLength(ShpStr.Length - 48)
        End Using
        Using ShxStr As FileStream = File.Open(Path.ChangeExtension(PlyFil, ".shx"), FileMode.Open)
            ' The content length drops from 104 words (208 bytes) to 80 (160); both fit in the low
            ' byte of the big-endian length, so only the final byte changes.
            ShxStr.Seek(-1, SeekOrigin.End) : ShxStr.WriteByte(80)
        End Using
        Using Shape As New ShapeFile
            Shape.Open(PlyFil)
            Assert.Equal(2UI, Shape.Count)
            Assert.Equal(ShapeSupport.ShapeType.PolygonZ, Shape.FileType)
            Dim Parts As List(Of List(Of Point3d)) = Shape.ReadPoints(0)
            Assert.Equal(2, Parts.Count)
            ' Each ring comes back closed.
            Assert.Equal(Ring(3, 7).Concat({New Point3d(3, 0, 7)}), Parts(1))
            ' One measure list per part, matching the closed rings.
            Assert.Equal({5, 5}, Shape.Measures.Select(Function(Mea) Mea.Count))
            ' "12.5" reads back formatted with the field's two decimals.
            Assert.Equal("12.50", Shape.ReadData(0)("AREA"))
            ' The truncated record still reads its ring closed and still yields five measures per
            ' part, and no error is logged for it.
            Assert.Equal(5, Shape.ReadPoints(1)(0).Count)
            Assert.Equal(5, Shape.Measures(0).Count)
            Assert.Equal("One", Shape.ReadData(1)("NAME"))
            Assert.Empty(Shape.ErrorList)
        End Using
    End Sub

    <Fact>
    Public Sub ReadPointsRules()
        Dim ManyParts As New List(Of List(Of Point3d))
        ' 129 two-point parts, a part count that ReadPoints turns down.
        For Ind As Integer = 1 To 129
            ManyParts.Add(Ring(Ind, 0).Take(2).ToList)
        Next
        Dim LinFil As String = WriteSet(ShapeSupport.ShapeType.PolyLine, Sub(Shape)
                                                                            Shape.WritePoints(New List(Of List(Of Point3d)) From {Ring(0, 0).Take(1).ToList, Ring(5, 0).Take(3).ToList})
                                                                            Shape.WriteData(New Dictionary(Of String, String))
                                                                            Shape.WritePoints(ManyParts)
                                                                            Shape.WriteData(New Dictionary(Of String, String))
                                                                        End Sub)
        Using Shape As New ShapeFile
            Shape.Open(LinFil)
            ' The one-point part is dropped and the polyline stays open.
            Dim Parts As List(Of List(Of Point3d)) = Shape.ReadPoints(0)
            ' PolyLine parts are not closed on read, so the three-point part keeps three points.
            Assert.Equal({Ring(5, 0).Take(3)}, Parts)
            Assert.Empty(Shape.ReadPoints(1))
            ' The oversized record yields no parts and one message naming the zero-based record
            ' and its part count.
            Assert.Equal({"Record: (1) Number of Parts (129)"}, Shape.ErrorList)
        End Using
    End Sub

End Class
