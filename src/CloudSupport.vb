''' <summary>
''' The point record that CloudFile keeps, and the values its functions take.
''' </summary>
Public Module CloudSupport

    ''' <summary>
    ''' S is the status (1 active, 0 turned off), C the class, I the intensity.
    ''' </summary>
    Public Structure CloudPoint
        Public S As Byte
        Public C As Byte
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public I As Integer
        Public R As Byte
        Public G As Byte
        Public B As Byte
    End Structure

    Public Enum FactorMode
        Add
        Subtract
        Multiply
        Divide
        Invert
    End Enum

    ''' <summary>
    ''' A LAS classification byte keeps the class in its low five bits; the rest are flags.
    ''' </summary>
    Public Function ClassValue(ByVal ClsByt As Byte) As Byte
        Return ClsByt And 31
    End Function

End Module
