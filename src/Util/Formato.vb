Namespace Util
Class Formato
    Public Shared Function ValorNulo(ByVal Valor As String) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
