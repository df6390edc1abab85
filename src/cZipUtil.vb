Friend Class cZipUtil
    Implements IDisposable
    Public Enum eCodigoRetorno
        Correcto
        CanceladoPorElUsuario
        Excepcion
    End Enum
    Public Function CreaZip(ByVal Ficheros() As String, ByVal PathFicheroZip As String, ByVal Progreso As cProgreso, ByRef Mensaje As String) As eCodigoRetorno
        Throw New NotImplementedException()
    End Function
    Public Function DescomprimirUnFichero(ByVal PathFicheroZip As String, ByVal PathFicheroDestino As String, ByVal Progreso As cProgreso, ByRef Mensaje As String) As eCodigoRetorno
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
