Imports System.IO
Imports System.Text

Namespace Util
''' <summary>
''' Reads XML as text, element by element, and writes XML text. Reading works on the first element
''' of a name; writing appends to Contenido.
''' </summary>
Class XmlTexto

    Private _contenido As New StringBuilder

    Public Property Contenido As String
        Get
            Return _contenido.ToString()
        End Get
        Set(ByVal value As String)
            _contenido = New StringBuilder(value)
        End Set
    End Property

    ''' <summary>
    ''' Finds the first element NombreNodo (a start tag "&lt;NombreNodo" followed by a space, "&gt;"
    ''' or "/", so Documento never matches Documentos). ContenidoNodo gets its inner text: markup as
    ''' it stands when the element holds other elements, entities decoded when it holds only text.
    ''' NodoCompleto gets the whole element with its start tag. With BorrarNodo the element is
    ''' removed from Cadena, so a loop walks every repeated element. Not found: False, and both
    ''' outputs are empty.
    ''' </summary>
    Public Function LeeNodo(ByRef Cadena As String, ByVal NombreNodo As String, ByRef ContenidoNodo As String, Optional ByVal BorrarNodo As Boolean = False, Optional ByRef NodoCompleto As String = "") As Boolean
        ' Se trabaja sobre una copia: Cadena y ContenidoNodo pueden ser la misma variable.
        Dim texto As String = Cadena
        ContenidoNodo = String.Empty
        NodoCompleto = String.Empty
        If Formato.ValorNulo(texto) Then Return False

        Dim inicio As Integer = BuscaEtiquetaInicio(texto, NombreNodo, 0)
        If inicio < 0 Then Return False
        Dim finInicio As Integer = FinEtiqueta(texto, inicio)
        If finInicio < 0 Then Return False

        Dim fin As Integer
        Dim contenido As String = String.Empty
        If texto(finInicio - 1) = "/"c Then
            fin = finInicio + 1
        Else
            ' Se cuentan los elementos anidados del mismo nombre hasta su cierre.
            Dim nivel As Integer = 1
            Dim posicion As Integer = finInicio + 1
            Dim cierre As String = "</" & NombreNodo
            Do
                Dim siguienteCierre As Integer = texto.IndexOf(cierre, posicion, StringComparison.Ordinal)
                If siguienteCierre < 0 Then Return False
                Dim siguienteInicio As Integer = BuscaEtiquetaInicio(texto, NombreNodo, posicion)
                If siguienteInicio >= 0 AndAlso siguienteInicio < siguienteCierre Then
                    Dim finAnidado As Integer = FinEtiqueta(texto, siguienteInicio)
                    If finAnidado < 0 Then Return False
                    If texto(finAnidado - 1) <> "/"c Then nivel += 1
                    posicion = finAnidado + 1
                Else
                    Dim finCierre As Integer = texto.IndexOf(">"c, siguienteCierre)
                    If finCierre < 0 Then Return False
                    If texto.Substring(siguienteCierre + cierre.Length, finCierre - siguienteCierre - cierre.Length).Trim().Length = 0 Then
                        nivel -= 1
                        If nivel = 0 Then
                            contenido = texto.Substring(finInicio + 1, siguienteCierre - finInicio - 1)
                            fin = finCierre + 1
                            Exit Do
                        End If
                    End If
                    posicion = finCierre + 1
                End If
            Loop
            If contenido.IndexOf("<"c) < 0 Then contenido = DesescaparTexto(contenido)
        End If

        NodoCompleto = texto.Substring(inicio, fin - inicio)
        ContenidoNodo = contenido
        If BorrarNodo Then Cadena = texto.Remove(inicio, fin - inicio)
        Return True
    End Function

    ''' <summary>
    ''' Reads the first NombreAtributo="..." (or '...') of the text, entities decoded. Not found:
    ''' False and Valor empty.
    ''' </summary>
    Public Function LeeAtributo(ByVal Cadena As String, ByVal NombreAtributo As String, ByRef Valor As String) As Boolean
        Valor = String.Empty
        If Formato.ValorNulo(Cadena) Then Return False
        Dim coincidencia As RegularExpressions.Match = RegularExpressions.Regex.Match(Cadena, "\s" & RegularExpressions.Regex.Escape(NombreAtributo) & "\s*=\s*(?:""([^""]*)""|'([^']*)')")
        If Not coincidencia.Success Then Return False
        Valor = DesescaparTexto(coincidencia.Groups(1).Value & coincidencia.Groups(2).Value)
        Return True
    End Function

    Public Sub EscribeInicioXml()
        _contenido.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
    End Sub

    Public Sub EscribeTexto(ByVal Texto As String, ByVal Escapar As Boolean)
        _contenido.Append(If(Escapar, EscaparTexto(Texto), Texto))
    End Sub

    ''' <summary>
    ''' Writes the start tag; with CerrarEtiqueta False it stays open ("&lt;Nombre") for
    ''' attributes written with EscribeTexto.
    ''' </summary>
    Public Sub EscribeInicioNodo(ByVal NombreNodo As String, ByVal CerrarEtiqueta As Boolean)
        _contenido.Append("<").Append(NombreNodo)
        If CerrarEtiqueta Then _contenido.Append(">")
    End Sub

    ''' <summary>
    ''' Writes a whole element. Escapar True escapes every special character; False is for values
    ''' that may already be escaped (such as cComunicaciones.DescripcionError): entity references
    ''' stay as they are and only a bare &amp;, &lt; or &gt; is escaped, so the XML stays valid.
    ''' </summary>
    Public Sub EscribeNodo(ByVal NombreNodo As String, ByVal Valor As String, ByVal Escapar As Boolean)
        If Valor Is Nothing Then Valor = String.Empty
        If Not Escapar Then
            Valor = RegularExpressions.Regex.Replace(Valor, "&(?!(amp|lt|gt|quot|apos|#[0-9]+|#x[0-9a-fA-F]+);)", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End If
        EscribeInicioNodo(NombreNodo, True)
        EscribeTexto(Valor, Escapar)
        EscribeFinNodo(NombreNodo)
    End Sub

    Public Sub EscribeFinNodo(ByVal NombreNodo As String)
        _contenido.Append("</").Append(NombreNodo).Append(">")
    End Sub

    ''' <summary>
    ''' Saves Contenido in the named encoding (UTF-8 without byte order mark). False on any error.
    ''' </summary>
    Public Function GuardarEnFichero(ByVal PathFichero As String, ByVal NombreCodificacion As String) As Boolean
        Try
            Dim codificacion As Encoding = Encoding.GetEncoding(NombreCodificacion)
            If TypeOf codificacion Is UTF8Encoding Then codificacion = New UTF8Encoding(False)
            File.WriteAllText(PathFichero, Contenido, codificacion)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function EscaparTexto(ByVal Texto As String) As String
        If Texto Is Nothing Then Return String.Empty
        Return Texto.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    Private Shared Function DesescaparTexto(ByVal Texto As String) As String
        If Texto.IndexOf("&"c) < 0 Then Return Texto
        Return Net.WebUtility.HtmlDecode(Texto)
    End Function

    Private Shared Function BuscaEtiquetaInicio(ByVal Cadena As String, ByVal NombreNodo As String, ByVal Desde As Integer) As Integer
        Dim etiqueta As String = "<" & NombreNodo
        Dim posicion As Integer = Cadena.IndexOf(etiqueta, Desde, StringComparison.Ordinal)
        Do While posicion >= 0
            Dim siguiente As Integer = posicion + etiqueta.Length
            If siguiente < Cadena.Length AndAlso (Char.IsWhiteSpace(Cadena(siguiente)) OrElse Cadena(siguiente) = ">"c OrElse Cadena(siguiente) = "/"c) Then Return posicion
            posicion = Cadena.IndexOf(etiqueta, siguiente, StringComparison.Ordinal)
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' Position of the "&gt;" that closes the tag starting at Inicio, skipping quoted values.
    ''' </summary>
    Private Shared Function FinEtiqueta(ByVal Cadena As String, ByVal Inicio As Integer) As Integer
        Dim comilla As Char = Nothing
        For i As Integer = Inicio To Cadena.Length - 1
            Dim caracter As Char = Cadena(i)
            If comilla <> Nothing Then
                If caracter = comilla Then comilla = Nothing
            ElseIf caracter = """"c OrElse caracter = "'"c Then
                comilla = caracter
            ElseIf caracter = ">"c Then
                Return i
            End If
        Next
        Return -1
    End Function

End Class
End Namespace
