Public Class JobTests
    <Fact>
    Public Sub ComClientGetsTheErrorNamingTheSettingsFolder()
        ' With the program's strings hidden, the ini's values read as blank, so the job stops
        ' before the server catalog and reports the folder in which it looked.
        Dim loCom As Object = CreateObject("PrevImport.clsImportacionAccessCOM")
        Dim lsArchivoHTML As String = Nothing
        Dim lsError As String = Nothing
        Dim lbResultado As Boolean = loCom.mfbRealizarActualizacion(lsArchivoHTML, lsError)
        Assert.False(lbResultado)
        Assert.True(String.IsNullOrEmpty(lsArchivoHTML))
        Assert.Contains(AppDomain.CurrentDomain.BaseDirectory, lsError)
    End Sub
End Class
