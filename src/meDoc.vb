Module meDoc
    Public Function ObtenerXmlSinDocumentos(ByVal PathFicheroDPR As String) As String
        Throw New NotImplementedException()
    End Function
End Module
