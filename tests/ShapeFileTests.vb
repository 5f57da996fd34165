Imports System.IO
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

Public Class ShapeFileTests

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
        Assert.Equal({9994, 94}, {BigInt(Shp, 0), BigInt(Shp, 24)})
        Assert.Equal(11, BitConverter.ToInt32(Shp, 32))
        Assert.Equal({2, 18}, {BigInt(Shp, 144), BigInt(Shp, 148)})
        Assert.Equal(20.0, BitConverter.ToDouble(Shp, 180))
        Assert.Equal(116, Shx.Length)
        Assert.Equal({58, 50, 72, 18}, {BigInt(Shx, 24), BigInt(Shx, 100), BigInt(Shx, 108), BigInt(Shx, 112)})
        Assert.Equal(2, BitConverter.ToInt32(Dbf, 4))
        Assert.Equal("NAME", Text.Encoding.ASCII.GetString(Dbf, 32, 4))
        Assert.Equal(AscW("C"), Dbf(43))
        Assert.Equal(" P2      ", Text.Encoding.ASCII.GetString(Dbf, 65 + 9, 9))
        Assert.Equal(26, Dbf(Dbf.Length - 1))
    End Sub

End Class
