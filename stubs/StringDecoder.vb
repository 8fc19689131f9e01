''' <summary>
''' Stand-in for the table in which the shipped build hides every string of the program. It
''' decodes nothing: each number reads as an empty string.
''' </summary>
Friend Module StringDecoder
    Public Function GetString(number As Integer) As String
        Return ""
    End Function
End Module
