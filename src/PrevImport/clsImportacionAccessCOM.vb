Namespace PrevImport
''' <summary>
''' COM clients bind to these GUIDs. Changing them breaks existing registrations.
''' </summary>
<ComClass(clsImportacionAccessCOM.ClassId, clsImportacionAccessCOM.InterfaceId, clsImportacionAccessCOM.EventsId)> _
Public Class clsImportacionAccessCOM

#Region "COM GUIDs"
    Public Const ClassId As String = "3bc2aaef-09dc-4ab6-94c2-9be3c810ecf6"
    Public Const InterfaceId As String = "c9eb1634-8256-4e91-9c2d-58d5ca8d4c24"
    Public Const EventsId As String = "c96246ae-1e41-4cd1-b5f1-cd5e734133f2"
#End Region

    ''' <summary>
    ''' COM activation requires a public parameterless constructor.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

    ''' <summary>
    ''' Funcion principal de actualizacion que obtiene el archivo
    ''' de "lanzamiento" de la actualizacion
    ''' </summary>
    ''' <param name="lsArchivoHTML">Devuelve el archivo html que se generara 
    ''' con los resultados de la importacion</param>
    ''' <param name="lsError">mensaje de error en caso de que falle al 
    ''' realizar la actualizacion</param>
    ''' <returns>Verdadero si todo ha ido correctamente y falso si
    ''' hubiese algun error</returns>
    ''' <remarks>Historia de cambios por posible errores
    ''' 13/12/2012  Creado</remarks>
    Public Function mfbRealizarActualizacion(ByRef lsArchivoHTML As String, ByRef lsError As String) As Boolean
        ' A fresh instance is created for each call, so no error state or file name carries over
        ' from a previous call.
        Dim lc As New clsImportacionAccess
        mfbRealizarActualizacion = lc.mfbRealizarActualizacion(lsArchivoHTML, lsError)
        lc = Nothing
    End Function

End Class
End Namespace
