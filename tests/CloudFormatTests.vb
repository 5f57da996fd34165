Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

''' <summary>
''' Checks each export format by reading it back, and checks Import on LAS and PCG files built byte
''' by byte.
''' </summary>
Public Class CloudFormatTests

    ''' <summary>
    ''' Two records with every field set, so each format has class, colour and intensity to keep.
    ''' </summary>
    Private Shared ReadOnly Points As CloudSupport.CloudPoint() = {
        New CloudSupport.CloudPoint With {.S = 1, .X = 1000.25, .Y = 2000.5, .Z = 10.75, .I = 30, .C = 2, .R = 200, .G = 100, .B = 50},
        New CloudSupport.CloudPoint With {.S = 1, .X = 1001.5, .Y = 2003.25, .Z = 12.5, .I = 40, .C = 5, .R = 10, .G = 20, .B = 30}}

    ''' <summary>
    ''' IntFac is what Import makes of intensity. An empty cloud exports too.
    ''' </summary>
    <Theory>
    <InlineData(".cl3", 100, False, True)>
    <InlineData(".csv", 0, False, False)>
    <InlineData(".las", 1, True, True)>
    <InlineData(".laz", 0, True, True)>
    <InlineData(".mpb", 1, True, True)>
    <InlineData(".pcd", 0, False, True)>
    <InlineData(".pts", 0, True, True)>
    <InlineData(".xyz", 0, False, False)>
    <InlineData(".xyzc", 0, True, False)>
    <InlineData(".xyzi", 1, False, False)>
    Public Sub ExportReadsBack(ByVal Ext As String, ByVal IntFac As Integer, ByVal HasCls As Boolean, ByVal HasCol As Boolean)
        Dim OutFil As String = CloudFileTests.TempFile(Ext)
        Using Cloud As New CloudFile
            ' An empty cloud is expected to export too, before the real export overwrites the
            ' file.
            Assert.True(Cloud.Export(OutFil))
            Cloud.AddList(Points.ToList)
            Assert.True(Cloud.Export(OutFil))
        End Using
        ' For .pcd, header lines four to eight must list four 4-byte fields, typed F F F U, and
        ' WIDTH 2 for the two points.
        If Ext = ".pcd" Then Assert.Equal({"SIZE 4 4 4 4", "TYPE F F F U", "COUNT 1 1 1 1", "WIDTH 2", "HEIGHT 1"}, File.ReadLines(OutFil).Skip(3).Take(5))
        Using Cloud As New CloudFile
            Cloud.Import(OutFil)
            Assert.Equal(CUInt(Points.Length), Cloud.Count)
            For Ind As Integer = 0 To Points.Length - 1
                Dim Want As CloudSupport.CloudPoint = Points(Ind), Got As CloudSupport.CloudPoint = Cloud.Record(Ind)
                Assert.Equal(Want.X, Got.X, 6) : Assert.Equal(Want.Y, Got.Y, 6) : Assert.Equal(Want.Z, Got.Z, 6)
                ' Intensity comes back times IntFac: 30 returns as 3000 from .cl3, 30 from .las,
                ' and 0 where the format drops it.
                Assert.Equal(Want.I * IntFac, Got.I)
                Assert.Equal(If(HasCls, Want.C, 0), Got.C)
                Assert.Equal(If(HasCol, {Want.R, Want.G, Want.B}, {0, 0, 0}), {Got.R, Got.G, Got.B})
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A LAS file with scale 0.01 and offset (1000, 2000, 0); WritePoints writes the records.
    ''' </summary>
    Private Shared Function LasFile(ByVal VerMin As Byte, ByVal PntFmt As Byte, ByVal RecLen As Short, ByVal PntCnt As Integer, ByVal WritePoints As Action(Of BinaryWriter)) As String
        Dim FilNam As String = CloudFileTests.TempFile(".las")
        ' 227 and 375 are the LAS 1.2 and 1.4 header sizes; each value below is written at its LAS
        ' offset.
        Dim HdrLen As Short = If(VerMin = 4, 375, 227)
        Using Wrt As New BinaryWriter(File.Create(FilNam))
            Wrt.Write("LASF".ToCharArray) : Wrt.Write(New Byte(19) {}) : Wrt.Write(New Byte() {1, VerMin}) : Wrt.Write(New Byte(67) {})
            Wrt.Write(HdrLen) : Wrt.Write(CInt(HdrLen)) : Wrt.Write(0) : Wrt.Write(PntFmt) : Wrt.Write(RecLen)
            ' LAS 1.4 gets 0 in the legacy 32-bit count, so its count can come only from the
            ' 64-bit field written below.
            Wrt.Write(If(VerMin = 4, 0, PntCnt)) : Wrt.Write(New Byte(19) {})
            ' Scale 0.01, offset 1000, 2000, 0, then max and min per axis in LAS order: X 1010 and
            ' 1000, Y 2010 and 2000, Z 10 and 0.
            For Each HdrVal As Double In {0.01, 0.01, 0.01, 1000, 2000, 0, 1010, 1000, 2010, 2000, 10, 0}
                Wrt.Write(HdrVal)
            Next
            ' Both statements are part of the single-line If: 20 bytes of extended fields, then
            ' the 64-bit count at byte 247.
            If VerMin = 4 Then Wrt.Write(New Byte(19) {}) : Wrt.Write(CULng(PntCnt))
            ' For 1.4 the header written ends at byte 255, so the seek starts the points at 375.
            Wrt.Seek(HdrLen, SeekOrigin.Begin)
            WritePoints(Wrt)
        End Using
        Return FilNam
    End Function

    ''' <summary>
    ''' Format 1, 28 bytes: X, Y, Z, intensity, flags, class (flag bits above the low five), scan
    ''' angle, user data, point source, GPS time.
    ''' </summary>
    Private Shared Function LasFormat1() As String
        ' Raw coordinates are 100, 200, 300 times 2 and 5; with scale and offsets they land at
        ' 1002, 2004, 6 and 1005, 2010, 15.
        Return LasFile(2, 1, 28, 2, Sub(Wrt)
                                        For Each Val As Integer In {2, 5}
                                            Wrt.Write(100 * Val) : Wrt.Write(200 * Val) : Wrt.Write(300 * Val)
                                            ' The class byte ORs in &H20, giving 34 for class 2,
                                            ' so only its low five bits give the class.
                                            Wrt.Write(CUShort(Val * 11)) : Wrt.Write(CByte(0)) : Wrt.Write(CByte(Val Or &H20))
                                            Wrt.Write(New Byte(3) {}) : Wrt.Write(0.0)
                                        Next
                                    End Sub)
    End Function

    <Fact>
    Public Sub ImportsLasFormats1And7()
        Using Cloud As New CloudFile
            Cloud.Import(LasFormat1)
            Assert.True(Cloud.IsValid)
            Assert.Equal({1002.0, 1005}, Cloud.Records.Select(Function(Pnt) Pnt.X))
            Assert.Equal({6.0, 15}, Cloud.Records.Select(Function(Pnt) Pnt.Z))
            Assert.Equal({22, 55}, Cloud.Records.Select(Function(Pnt) Pnt.I))
            Assert.Equal({2, 5}, Cloud.Records.Select(Function(Pnt) CInt(Pnt.C)))
            ' Extents are expected to equal the header minimum, not the lowest point at 1002,
            ' 2004, 6.
            Assert.Equal(New Point3d(1000, 2000, 0), Cloud.Extents.MinPoint)
        End Using
        ' Format 7, 36 bytes: X, Y, Z, intensity, return, flags, class, user data, scan angle,
        ' point source, GPS time, then 16-bit R, G, B.
        Dim Las14 As String = LasFile(4, 7, 36, 2, Sub(Wrt)
                                                      For Each Val As Integer In {1, 2}
                                                          Wrt.Write(100 * Val) : Wrt.Write(200 * Val) : Wrt.Write(300 * Val)
                                                          ' Return, flags, class Val + 1 and user data, then
                                                          ' 12 bytes of scan angle, point source and GPS time.
                                                          Wrt.Write(CUShort(Val)) : Wrt.Write(New Byte() {0, 0, CByte(Val + 1), 0}) : Wrt.Write(New Byte(11) {})
                                                          Wrt.Write(CUShort(65535)) : Wrt.Write(CUShort(32768 * Val - 1)) : Wrt.Write(CUShort(256 * Val))
                                                      Next
                                                  End Sub)
        Using Cloud As New CloudFile
            Cloud.Import(Las14)
            Assert.Equal({1001.0, 1002}, Cloud.Records.Select(Function(Pnt) Pnt.X))
            Assert.Equal({2, 3}, Cloud.Records.Select(Function(Pnt) CInt(Pnt.C)))
            ' Sixteen-bit colour keeps its high byte: 65535 gives 255, 32767 gives 127, 256 gives
            ' 1, 512 gives 2.
            Assert.Equal({255, 127, 1, 255, 255, 2}, Cloud.Records.SelectMany(Function(Pnt) {CInt(Pnt.R), Pnt.G, Pnt.B}))
            Assert.True(Cloud.HasColor)
        End Using
    End Sub

    <Fact>
    Public Sub ImportsPcg()
        Dim PcgFil As String = CloudFileTests.TempFile(".pcg")
        Using Wrt As New BinaryWriter(File.Create(PcgFil))
            Wrt.Write("PCG".ToCharArray) : Wrt.Write(New Byte(15) {})
            ' The last two triples come back as the extents' maximum 10, 10, 10 and as 500, 600,
            ' 700 added to X and Y.
            For Each HdrVal As Double In {0, 0, 0, 10, 10, 10, 500, 600, 700}
                Wrt.Write(HdrVal)
            Next
            Wrt.Seek(19063, SeekOrigin.Begin)
            For Each Val As Single In {1.5F, 2.5F}
                ' A record is single X, Y, Z, a 4-byte zero and three colour bytes, the second
                ' read as green and the last as blue.
                Wrt.Write(Val) : Wrt.Write(Val * 2) : Wrt.Write(Val * 3) : Wrt.Write(0) : Wrt.Write(New Byte() {10, 20, CByte(Val * 10)})
            Next
        End Using
        Using Cloud As New CloudFile
            Cloud.Import(PcgFil)
            Assert.Equal({501.5, 502.5}, Cloud.Records.Select(Function(Pnt) Pnt.X))
            Assert.Equal({603.0, 605}, Cloud.Records.Select(Function(Pnt) Pnt.Y))
            Assert.Equal({25, 20, 15}, {CInt(Cloud.Record(1).B), Cloud.Record(1).G, Cloud.Record(0).B})
            Assert.Equal(New Point3d(10, 10, 10), Cloud.Extents.MaxPoint)
        End Using
    End Sub

    <Fact>
    Public Sub ImportRules()
        Dim LasFil As String = LasFormat1()
        Using Cloud As New CloudFile
            ' True loads only the header: HeaderCount reads 2 while Count stays 0.
            Cloud.Import(LasFil, True)
            Assert.Equal({2UI, 0UI}, {Cloud.HeaderCount, Cloud.Count})
        End Using
        Using Cloud As New CloudFile
            ' Limits apart from the header box load nothing; ClassLimits keeps only its classes.
            Cloud.Limits = New Extents3d(New Point3d(0, 0, 0), New Point3d(100, 100, 100))
            Cloud.Import(LasFil)
            Assert.Equal(0UI, Cloud.Count)
            ' Neither point lies inside these Limits, Z 6 and 15 being above 5, yet the class 5
            ' point is expected to load.
            Cloud.Limits = New Extents3d(New Point3d(0, 0, 0), New Point3d(1005, 2005, 5))
            Cloud.ClassLimits = New List(Of Byte) From {5}
            Cloud.Import(LasFil)
            Assert.Equal({5}, Cloud.Records.Select(Function(Pnt) CInt(Pnt.C)))
        End Using
        Using Cloud As New CloudFile
            ' A .csv line of only two values is expected to throw.
            Assert.ThrowsAny(Of ArgumentException)(Sub() Cloud.Import(CloudFileTests.TempFile(".csv", "1,2" & vbLf)))
        End Using
    End Sub

    <Fact>
    Public Sub MpbExportWritesTheProjectCode()
        Dim MpbFil As String = CloudFileTests.TempFile(".mpb")
        ' The stub keeps system variables for the whole run, so the code is set only around this
        ' export.
        Application.SetSystemVariable("PROJECTNAME", "4711")
        Using Cloud As New CloudFile
            Cloud.AddList(Points.ToList)
            Cloud.Export(MpbFil)
        End Using
        Application.SetSystemVariable("PROJECTNAME", "")
        ' The code 4711 is expected as a 32-bit integer at byte 5 of the file.
        Assert.Equal(4711, BitConverter.ToInt32(File.ReadAllBytes(MpbFil), 5))
    End Sub

End Class
