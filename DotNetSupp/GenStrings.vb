Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Text helpers. The conversions read the invariant culture, and text that is no number gives 0.
''' </summary>
Public Module GenStrings

    ''' <summary>
    ''' Trimmed, with each run of spaces or tabs cut to one space.
    ''' </summary>
    Public Function StripDouble(ByVal Text As String) As String
        Return Regex.Replace(Text.Trim, "[ \t]+", " ")
    End Function

    Public Function ToDouble(ByVal Text As String) As Double
        Dim Value As Double
        Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Value)
        Return Value
    End Function

    Public Function ToInteger(ByVal Text As String) As Integer
        Dim Value As Integer
        Integer.TryParse(Text, NumberStyles.Integer, CultureInfo.InvariantCulture, Value)
        Return Value
    End Function

    Public Function ToByte(ByVal Text As String) As Byte
        Dim Value As Byte
        Byte.TryParse(Text, NumberStyles.Integer, CultureInfo.InvariantCulture, Value)
        Return Value
    End Function

    Public Function InQuotes(ByVal Text As String, ByVal Quote As String) As String
        Return String.Concat(Quote, Text, Quote)
    End Function

End Module
