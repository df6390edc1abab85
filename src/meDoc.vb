Imports System.IO
Imports System.Xml

''' <summary>
''' Reading of a DPR written by cFirmaeDoc.
''' </summary>
Module meDoc

    ''' <summary>
    ''' The DPR's text without its Contenido elements (the files' contents); everything else is
    ''' kept: data, signatures and time stamp. The file is read as a stream, so the contents are
    ''' never held in memory.
    ''' </summary>
    Public Function ObtenerXmlSinDocumentos(ByVal PathFicheroDPR As String) As String
        Dim texto As New Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>")
        Dim ajustesLector As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
        Dim ajustesEscritor As New XmlWriterSettings With {.OmitXmlDeclaration = True}
        Using lector As XmlReader = XmlReader.Create(PathFicheroDPR, ajustesLector), escritor As XmlWriter = XmlWriter.Create(texto, ajustesEscritor)
            lector.Read()
            Do While Not lector.EOF
                If lector.NodeType = XmlNodeType.Element AndAlso lector.LocalName = "Contenido" Then
                    lector.Skip()
                ElseIf lector.NodeType = XmlNodeType.Element Then
                    escritor.WriteStartElement(lector.Prefix, lector.LocalName, lector.NamespaceURI)
                    escritor.WriteAttributes(lector, True)
                    If lector.IsEmptyElement Then escritor.WriteEndElement()
                    lector.Read()
                ElseIf lector.NodeType = XmlNodeType.XmlDeclaration Then
                    lector.Read()
                Else
                    ' Texto, espacios y cierres: WriteNode copia el nodo y avanza el lector.
                    escritor.WriteNode(lector, True)
                End If
            Loop
        End Using
        Return texto.ToString()
    End Function

End Module
