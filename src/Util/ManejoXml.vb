Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Util
Class ManejoXml

    ''' <summary>
    ''' Loads the file read in the given encoding (a byte order mark wins), without resolving
    ''' external entities and dropping the whitespace between elements, so the eDoc can be searched
    ''' as text. Load errors reach the caller.
    ''' </summary>
    Public Function NormalizarXMLeDoc(ByVal PathFichero As String, ByVal NombreCodificacion As String) As XmlDocument
        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.PreserveWhitespace = False
        Using lector As New StreamReader(PathFichero, Encoding.GetEncoding(NombreCodificacion), True)
            xmlDoc.LoadXml(lector.ReadToEnd())
        End Using
        Return xmlDoc
    End Function

End Class
End Namespace
