''' <summary>
''' Does a COM client's part: creates the class by its ProgId and calls the job late-bound.
''' </summary>
Module Program
    Sub Main()
        Dim loCom As Object = CreateObject("PrevImport.clsImportacionAccessCOM")
        Dim lsArchivoHTML As String = ""
        Dim lsError As String = ""
        Dim lbResultado As Boolean = loCom.mfbRealizarActualizacion(lsArchivoHTML, lsError)
        Console.WriteLine("Result: " & lbResultado & "; file: " & lsArchivoHTML & "; error: " & lsError)
    End Sub
End Module
