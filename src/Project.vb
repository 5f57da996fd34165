Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' Values the active drawing holds for the project.
''' </summary>
Public Module Project

    ''' <summary>
    ''' The drawing keeps its project code in the PROJECTNAME system variable.
    ''' </summary>
    Public Function DwgCodeGet() As String
        Return CStr(Application.GetSystemVariable("PROJECTNAME"))
    End Function

End Module
