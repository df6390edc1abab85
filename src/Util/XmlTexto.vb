Namespace Util
Class XmlTexto
    Public Property Contenido As String
    Public Function LeeNodo(ByRef Cadena As String, ByVal NombreNodo As String, ByRef ContenidoNodo As String, Optional ByVal BorrarNodo As Boolean = False, Optional ByRef NodoCompleto As String = "") As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function LeeAtributo(ByVal Cadena As String, ByVal NombreAtributo As String, ByRef Valor As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub EscribeInicioXml()
        Throw New NotImplementedException()
    End Sub
    Public Sub EscribeTexto(ByVal Texto As String, ByVal Escapar As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub EscribeInicioNodo(ByVal NombreNodo As String, ByVal NuevaLinea As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub EscribeNodo(ByVal NombreNodo As String, ByVal Valor As String, ByVal Escapar As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub EscribeFinNodo(ByVal NombreNodo As String)
        Throw New NotImplementedException()
    End Sub
    Public Function GuardarEnFichero(ByVal PathFichero As String, ByVal NombreCodificacion As String) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
