' A plain stand-in for the CAD host: only the Autodesk.AutoCAD types that TorneTix and DotNetSupp
' call. It is not the host's API: the command line is the console, and the system variables are a
' table held for the running program.

Namespace Geometry

    Public Structure Point3d
        Private ReadOnly _X As Double, _Y As Double, _Z As Double

        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            _X = X : _Y = Y : _Z = Z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _X
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _Y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _Z
            End Get
        End Property
    End Structure

End Namespace

Namespace DatabaseServices

    ''' <summary>
    ''' A default Extents3d is empty: its first AddPoint sets both corners.
    ''' </summary>
    Public Structure Extents3d
        Private _MinPnt As Geometry.Point3d, _MaxPnt As Geometry.Point3d, _HasPnt As Boolean

        Public Sub New(ByVal MinPnt As Geometry.Point3d, ByVal MaxPnt As Geometry.Point3d)
            _MinPnt = MinPnt : _MaxPnt = MaxPnt : _HasPnt = True
        End Sub

        Public ReadOnly Property MinPoint As Geometry.Point3d
            Get
                Return _MinPnt
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Geometry.Point3d
            Get
                Return _MaxPnt
            End Get
        End Property

        Public Sub AddPoint(ByVal AddPnt As Geometry.Point3d)
            If Not _HasPnt Then
                _MinPnt = AddPnt : _MaxPnt = AddPnt : _HasPnt = True
            Else
                _MinPnt = New Geometry.Point3d(Math.Min(_MinPnt.X, AddPnt.X), Math.Min(_MinPnt.Y, AddPnt.Y), Math.Min(_MinPnt.Z, AddPnt.Z))
                _MaxPnt = New Geometry.Point3d(Math.Max(_MaxPnt.X, AddPnt.X), Math.Max(_MaxPnt.Y, AddPnt.Y), Math.Max(_MaxPnt.Z, AddPnt.Z))
            End If
        End Sub

        Public Sub AddExtents(ByVal AddExt As Extents3d)
            If AddExt._HasPnt Then
                AddPoint(AddExt._MinPnt) : AddPoint(AddExt._MaxPnt)
            End If
        End Sub
    End Structure

End Namespace

Namespace EditorInput

    Public Class Editor
        Public Sub WriteMessage(ByVal Message As String)
            Console.Write(Message)
        End Sub
    End Class

End Namespace

Namespace ApplicationServices

    Public Class Document
        Public ReadOnly Property Editor As New EditorInput.Editor
    End Class

    Public Class DocumentCollection
        ''' <summary>
        ''' MdiActiveDocument here is always a document, unlike AutoCAD, where it is null when no
        ''' drawing is open.
        ''' </summary>
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Public NotInheritable Class Application
        Private Shared ReadOnly _SysVar As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"PROJECTNAME", ""}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function GetSystemVariable(ByVal VarNam As String) As Object
            Return _SysVar(VarNam)
        End Function

        ''' <summary>
        ''' Any name is stored here, even one the table lacks, unlike AutoCAD, which throws for a
        ''' system variable it does not know.
        ''' </summary>
        Public Shared Sub SetSystemVariable(ByVal VarNam As String, ByVal VarVal As Object)
            _SysVar(VarNam) = VarVal
        End Sub
    End Class

End Namespace
