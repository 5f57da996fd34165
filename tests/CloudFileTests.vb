Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

Public Class CloudFileTests

    Private Shared Function Rec(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, Optional ByVal C As Byte = 0) As CloudSupport.CloudPoint
        Return New CloudSupport.CloudPoint With {.S = 1, .X = X, .Y = Y, .Z = Z, .C = C}
    End Function

    <Fact>
    Public Sub BuildsACloudInMemory()
        Using Cloud As New CloudFile
            Cloud.Limits = New Extents3d(New Point3d(0, 0, 0), New Point3d(100, 100, 100))
            Cloud.Add(Rec(10, 20, 30))
            Cloud.AddList(New List(Of CloudSupport.CloudPoint) From {Rec(5, 50, 40), Rec(500, 500, 500)})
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
            Assert.Equal(New Point3d(60, 70, 80), Cloud.Extents.MaxPoint)
        End Using
    End Sub

End Class
