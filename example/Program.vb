Imports System.IO
Imports TorneTix

''' <summary>
''' Example IN OUT: imports IN, prints its count and extents, then exports OUT. An OUT ending in
''' .shp gets the points as a PointZ shapefile set with one numeric field instead.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer
        If Args.Length <> 2 Then
            Console.WriteLine("Usage: Example IN OUT")
            Return 1
        End If
        Using Cloud As New CloudFile
            Cloud.Import(Args(0))
            Dim Ext = Cloud.Extents
            Console.WriteLine("Count: {0}", Cloud.Count)
            Console.WriteLine("Extents: {0}, {1}, {2} to {3}, {4}, {5}", Ext.MinPoint.X, Ext.MinPoint.Y, Ext.MinPoint.Z,
                              Ext.MaxPoint.X, Ext.MaxPoint.Y, Ext.MaxPoint.Z)
            If Path.GetExtension(Args(1)).ToUpper = ".SHP" Then
                Using Shape As New ShapeFile
                    Shape.Create(Args(1), ShapeSupport.ShapeType.PointZ)
                    Shape.AddField("ID", "N", 10)
                    For Each Pnt In Cloud.Points
                        Shape.WritePoint(Pnt)
                        Shape.WriteData(New Dictionary(Of String, String) From {{"ID", Shape.Count.ToString}})
                    Next
                    Console.WriteLine("Records: {0}", Shape.Count)
                End Using
            Else
                Console.WriteLine("Exported: {0}", Cloud.Export(Args(1)))
            End If
        End Using
        Return 0
    End Function

End Module
