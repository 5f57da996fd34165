Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

''' <summary>
''' Builds clouds in memory or from small temporary files and checks counts, flags, filters and
''' value changes on each.
''' </summary>
Public Class CloudFileTests

    Private Shared Function Rec(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, Optional ByVal C As Byte = 0) As CloudSupport.CloudPoint
        Return New CloudSupport.CloudPoint With {.S = 1, .X = X, .Y = Y, .Z = Z, .C = C}
    End Function

    ''' <summary>
    ''' A GUID name keeps each file apart; with Text Nothing no file is written, so the name can
    ''' serve as an Export target.
    ''' </summary>
    Friend Shared Function TempFile(ByVal Ext As String, Optional ByVal Text As String = Nothing) As String
        Dim FilNam As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & Ext)
        If Text IsNot Nothing Then File.WriteAllText(FilNam, Text)
        Return FilNam
    End Function

    <Fact>
    Public Sub BuildsACloudInMemory()
        Using Cloud As New CloudFile
            Cloud.Limits = New Extents3d(New Point3d(0, 0, 0), New Point3d(100, 100, 100))
            Cloud.Add(Rec(10, 20, 30))
            Cloud.AddList(New List(Of CloudSupport.CloudPoint) From {Rec(5, 50, 40), Rec(500, 500, 500)})
            ' Records(3), the Point3d added after Color was set, is expected to carry G 20.
            Cloud.Color = Drawing.Color.FromArgb(10, 20, 30)
            Cloud.AddList(New List(Of Point3d) From {New Point3d(60, 70, 80)})
            Cloud.AddPoint(1, 2, 3)
            Cloud.AddPoint(New Point3d(90, 90, 90))
            Assert.Equal(6UI, Cloud.Count)
            Assert.Equal(500.0, Cloud.Record(2).X)
            Assert.Equal(20, Cloud.Records(3).G)
            Assert.Equal(6, Cloud.Points.Count)
            ' The point outside Limits and the AddPoint ones leave Extents alone.
            Assert.Equal(New Point3d(5, 20, 30), Cloud.Extents.MinPoint)
            ' Extents come from the records inside Limits: minimum X 5, Y 20, Z 30 from the first
            ' two, maximum from the point at 60, 70, 80.
            Assert.Equal(New Point3d(60, 70, 80), Cloud.Extents.MaxPoint)
        End Using
    End Sub

    <Fact>
    Public Sub KnowsWhatACloudHolds()
        Using Cloud As New CloudFile
            ' After the count, each line is X, Y, Z, a value read as the class (2, 5), then R, G,
            ' B.
            Cloud.Import(TempFile(".pts", "2" & vbLf & "1 2 3 2 255 0 0" & vbLf & "4 5 6 5 0 255 0" & vbLf))
            Assert.True(Cloud.HasColor And Cloud.HasClassifications And Cloud(2) And Cloud(5))
            Assert.False(Cloud.HasClass(3) Or Cloud.HasIntensity)
        End Using
        Using Cloud As New CloudFile
            ' Class 0 and black colour are expected to set none of the flags.
            Cloud.Import(TempFile(".pts", "1" & vbLf & "1 2 3 0 0 0 0" & vbLf))
            Assert.False(Cloud.HasColor Or Cloud.HasClassifications Or Cloud.HasIntensity)
        End Using
        Dim ClFil As String = TempFile(".cl3")
        Using Cloud As New CloudFile
            Cloud.Add(New CloudSupport.CloudPoint With {.S = 1, .X = 1, .Y = 2, .Z = 3, .R = 9, .G = 8, .B = 7})
            Assert.True(Cloud.Export(ClFil))
        End Using
        Using Cloud As New CloudFile
            Cloud.Import(ClFil)
            Assert.True(Cloud.HasColor)
            Assert.Equal(New Byte() {9, 8, 7}, {Cloud.Record(0).R, Cloud.Record(0).G, Cloud.Record(0).B})
        End Using
    End Sub

    <Fact>
    Public Sub FiltersTurnPointsOffAndCompactDropsThem()
        Using Cloud As New CloudFile
            ' Only X 50 lies outside the 40 by 40 square; Points(0) lists the X of points turned
            ' off, in record order.
            Cloud.AddList(New List(Of CloudSupport.CloudPoint) From {Rec(1, 1, 10, 1), Rec(2, 2, 11, 2), Rec(50, 50, 10, 1),
                          Rec(3, 3, 99, 1), Rec(4, 4, 12, 7), Rec(5, 5, 10.3, 1), Rec(30, 30, 5, 1), Rec(30.5, 30, 8, 1)})
            Cloud.ApplyBoundary(New List(Of Point3d) From {New Point3d(0, 0, 0), New Point3d(40, 0, 0), New Point3d(40, 40, 0), New Point3d(0, 40, 0)})
            Assert.Equal({50.0}, Cloud.Points(0).Select(Function(Pnt) Pnt.X))
            Cloud.ApplyAboveBelow(0, 50)
            Cloud.ApplyClasses(New List(Of Integer) From {7})
            Cloud.ApplyThrowOut(1, 0.05)
            ' X 3 has Z 99, above 50, X 4 is class 7, and X 5 is off too.
            Assert.Equal({50.0, 3, 4, 5}, Cloud.Points(0).Select(Function(Pnt) Pnt.X))
            ' The higher of a close pair goes: the current point with -1, the compared one with 1.
            Cloud.ApplyRelative(2, 1.5, -1)
            ' X 1 and 2 lie about 1.41 apart in plan, within 1.5, and X 2 (Z 11 against 10) goes;
            ' X 30 and 30.5 both stay here.
            Assert.Equal({2.0, 50, 3, 4, 5}, Cloud.Points(0).Select(Function(Pnt) Pnt.X))
            Cloud.ApplyRelative(2, 3.5, 1)
            ' With 3.5 and 1, X 30.5 goes too, Z 8 against 5 at X 30.
            Assert.Equal({2.0, 50, 3, 4, 5, 30.5}, Cloud.Points(0).Select(Function(Pnt) Pnt.X))
            Cloud.Compact()
            ' Only the two points still on, X 1 and 30, remain.
            Assert.Equal(2UI, Cloud.Count)
            Assert.Equal({1.0, 30}, Cloud.Points.Select(Function(Pnt) Pnt.X))
        End Using
    End Sub

    <Fact>
    Public Sub ChangesPointValues()
        Using Cloud As New CloudFile
            Cloud.AddList(New List(Of CloudSupport.CloudPoint) From {Rec(0, 0, 105, 2), Rec(1, 1, 105, 1)})
            Cloud.Add(New CloudSupport.CloudPoint With {.S = 0, .Z = 105})
            Dim Steps = {(CloudSupport.FactorMode.Divide, 2, 102.5), (CloudSupport.FactorMode.Multiply, 2, 105),
                         (CloudSupport.FactorMode.Add, 3, 108), (CloudSupport.FactorMode.Subtract, 8, 100), (CloudSupport.FactorMode.Invert, 0, -100)}
            For Each FacStp In Steps
                ' Factors act on the height above 100: Divide by 2 gives 100 + 5 / 2 = 102.5,
                ' Multiply 2 gives 105, Add 3 gives 108, Subtract 8 gives 100, Invert gives -100.
                Cloud.ApplyFactor(100, FacStp.Item1, FacStp.Item2)
                ' The third record, off with S 0, keeps Z 105 throughout.
                Assert.Equal({FacStp.Item3, FacStp.Item3, 105}, Cloud.Records.Select(Function(Pnt) Pnt.Z))
            Next
            Assert.False(Cloud.HasColor)
            Cloud.ApplyColorByClass(New Dictionary(Of Integer, Drawing.Color) From {{2, Drawing.Color.Red}})
            Assert.True(Cloud.HasColor)
            ' Only the class 2 record gets red: R 255 against 0.
            Assert.Equal({255, 0}, Cloud.Records.Take(2).Select(Function(Pnt) CInt(Pnt.R)))
            Cloud.SetElevations(7)
            Cloud.SetClassValue(4)
            ' These setters reach the off record too, unlike ApplyFactor.
            Assert.Equal({7.0, 7, 7}, Cloud.Records.Select(Function(Pnt) Pnt.Z))
            Assert.Equal({4, 4, 4}, Cloud.Records.Select(Function(Pnt) CInt(Pnt.C)))
        End Using
    End Sub

End Class
