Namespace Util
Class Ficheros
    Public Shared Function FicheroBorra(ByVal PathFichero As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shared Sub FicheroSoloLectura(ByVal PathFichero As String, ByVal SoloLectura As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Shared Function FicheroHayAccesoLectura(ByVal PathFichero As String, ByVal MilisegundosEspera As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
