Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtExtents3d

    ''' <summary>
    ''' Pnt inside Ext, edges included, in X, Y and Z. The flag is not used.
    ''' </summary>
    Public Function Encloses(ByVal Ext As Extents3d, ByVal Pnt As Point3d, ByVal Flag As Boolean) As Boolean
        Return GenDouble.Between(Pnt.X, Ext.MinPoint.X, Ext.MaxPoint.X) AndAlso
            GenDouble.Between(Pnt.Y, Ext.MinPoint.Y, Ext.MaxPoint.Y) AndAlso
            GenDouble.Between(Pnt.Z, Ext.MinPoint.Z, Ext.MaxPoint.Z)
    End Function

End Module

Public Module SupExtPoint3d

    Public Function Extents(ByVal Points As List(Of Point3d)) As Extents3d
        Dim NewExt As New Extents3d
        For Each AddPnt As Point3d In Points
            NewExt.AddPoint(AddPnt)
        Next
        Return NewExt
    End Function

    ''' <summary>
    ''' With IsClosed and the last point farther than Tolerance from the first, the list with the
    ''' first point added at its end; else the list as given.
    ''' </summary>
    Public Function Closed(ByVal Points As List(Of Point3d), ByVal IsClosed As Boolean, ByVal Tolerance As Double) As List(Of Point3d)
        If IsClosed Then
            Dim FstPnt As Point3d = Points(0), LstPnt As Point3d = Points(Points.Count - 1)
            Dim PntDis As Double = Math.Sqrt((LstPnt.X - FstPnt.X) ^ 2 + (LstPnt.Y - FstPnt.Y) ^ 2 + (LstPnt.Z - FstPnt.Z) ^ 2)
            If PntDis > Tolerance Then Points.Add(FstPnt)
        End If
        Return Points
    End Function

End Module

Public Module SupExtMath

    ''' <summary>
    ''' Pnt inside Polygon in plan, by the even-odd rule; False at once when Pnt lies outside Ext in
    ''' plan. The flag is not used.
    ''' </summary>
    Public Function PntInPoly(ByVal Pnt As Point3d, ByVal Ext As Extents3d, ByVal Polygon As List(Of Point3d), ByVal Flag As Boolean) As Boolean
        If Not GenDouble.Between(Pnt.X, Ext.MinPoint.X, Ext.MaxPoint.X) OrElse Not GenDouble.Between(Pnt.Y, Ext.MinPoint.Y, Ext.MaxPoint.Y) Then Return False
        Dim IsIn As Boolean = False
        Dim PrvInd As Integer = Polygon.Count - 1
        For CurInd As Integer = 0 To Polygon.Count - 1
            Dim CurPnt As Point3d = Polygon(CurInd), PrvPnt As Point3d = Polygon(PrvInd)
            If (CurPnt.Y > Pnt.Y) <> (PrvPnt.Y > Pnt.Y) AndAlso
                Pnt.X < (PrvPnt.X - CurPnt.X) * (Pnt.Y - CurPnt.Y) / (PrvPnt.Y - CurPnt.Y) + CurPnt.X Then IsIn = Not IsIn
            PrvInd = CurInd
        Next
        Return IsIn
    End Function

End Module
