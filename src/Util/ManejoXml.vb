Imports System.Xml
Namespace Util
Class ManejoXml
    Public Function NormalizarXMLeDoc(ByVal PathFichero As String, ByVal NombreCodificacion As String) As XmlDocument
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
