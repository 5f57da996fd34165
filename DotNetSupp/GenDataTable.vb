''' <summary>
''' Only a structure of two String and two Integer public fields.
''' </summary>
Public Module GenDataTable

    Public Structure DataField
        Public FldNam As String
        Public FldTyp As String
        Public FldLen As Integer
        Public FldDec As Integer
    End Structure

End Module
