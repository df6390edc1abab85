Friend Class cLog
    Public Enum enumNivelLog
        Normal
        ErrorControlado
        Excepcion
    End Enum
    Public Sub New(ByVal PathFichero As String)
    End Sub
    Public Sub EstablecerVersion(ByVal Version As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub Log(ByVal NivelLog As enumNivelLog, ByVal Texto As String, ByVal Origen As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub LogExcepcion(ByVal ex As Exception, ByVal Texto As String, ByVal Origen As String)
        Throw New NotImplementedException()
    End Sub
End Class
