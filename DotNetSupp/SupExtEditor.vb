Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Messages and a progress count on the drawing's command line.
''' </summary>
Public Module SupExtEditor
    Private _PrgLbl As String
    Private _PrgCnt As Integer
    Private _PrgTot As Integer

    Public Function ActEdt() As Editor
        Return Application.DocumentManager.MdiActiveDocument.Editor
    End Function

    ''' <summary>
    ''' A message not yet Done stays on its line, so the Done one written next takes its place.
    ''' </summary>
    Public Sub EchoString(ByVal Edt As Editor, ByVal Text As String, ByVal Done As Boolean)
        Edt.WriteMessage(Text & IIf(Done, vbLf, vbCr))
    End Sub

    Public Sub ProgressInit(ByVal Edt As Editor, ByVal Label As String, ByVal Steps As Integer)
        _PrgLbl = Label : _PrgCnt = 0 : _PrgTot = Steps
        Edt.WriteMessage(Label & vbCr)
    End Sub

    Public Sub ProgressBump(ByVal Edt As Editor)
        _PrgCnt += 1
        Edt.WriteMessage(String.Format("{0} {1}/{2}{3}", _PrgLbl, _PrgCnt, _PrgTot, vbCr))
    End Sub

    Public Sub ProgressStop(ByVal Edt As Editor)
        Edt.WriteMessage(vbLf)
    End Sub

End Module
