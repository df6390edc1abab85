' Converts between strings or file contents and Base64 text. The string methods encode and decode
' with an encoding chosen by name, and the file methods read the whole input into memory before
' converting. Most failures come back as an empty string or False. CadenaBase64ACadena rethrows
' its errors, and the stream-opening steps of the two file-to-file methods let their exceptions
' through.
Imports System.IO
Imports System.Text

Namespace Util
Class Base64

    ''' <summary>
    ''' Gets the bytes of the string in the named encoding and Base64-encodes them, so "Hola" in
    ''' utf-8 gives SG9sYQ==. Any exception, such as an unknown encoding name or a Nothing input,
    ''' yields an empty string.
    ''' </summary>
    Public Function CadenaACadenaBase64(ByVal CadenaOrigen As String, ByVal NombreCodificacion As String) As String
        Dim resultado As String
        Try
            resultado = Convert.ToBase64String(Encoding.GetEncoding(NombreCodificacion).GetBytes(CadenaOrigen))
        Catch ex As Exception
            resultado = String.Empty
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Reverses CadenaACadenaBase64. Unlike the encoder, invalid Base64 or an unknown encoding name
    ''' reaches the caller as an exception.
    ''' </summary>
    Public Function CadenaBase64ACadena(ByVal CadenaBase64 As String, ByVal NombreCodificacion As String) As String
        Dim resultado As String
        Try
            Dim buffer() As Byte = Convert.FromBase64String(CadenaBase64)
            resultado = Encoding.GetEncoding(NombreCodificacion).GetString(buffer)
        Catch ex As Exception
            Throw ex
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' An empty path per Formato.ValorNulo, or any error while opening or reading the file, yields
    ''' an empty string. The whole file is read into one buffer sized to its length.
    ''' </summary>
    Public Function FicheroBinarioACadenaBase64(ByVal PathFicheroOrigen As String) As String

        Dim resultado As String

        If Formato.ValorNulo(PathFicheroOrigen) Then
            resultado = String.Empty
        Else
            Dim fstr As FileStream = Nothing
            Try
                fstr = New FileStream(PathFicheroOrigen, FileMode.Open, FileAccess.Read)
                Dim bstr As New BufferedStream(fstr)
                Dim tbuff(CInt(bstr.Length - 1)) As Byte
                bstr.Read(tbuff, 0, CInt(bstr.Length))
                fstr.Close()
                bstr.Flush()
                bstr.Close()
                resultado = Convert.ToBase64String(tbuff)
            Catch ex As Exception
                resultado = String.Empty
            Finally
                If fstr IsNot Nothing Then fstr.Close()
            End Try
        End If

        Return resultado

    End Function


    ''' <summary>
    ''' Decodes Base64 text from a file into binary, skipping whitespace. An error opening the input
    ''' propagates. If the output cannot be opened, the input is closed and the exception is
    ''' rethrown. A decoding error returns False after some output may already have been written.
    ''' </summary>
    Public Function FicheroBase64AFicheroBinario(ByVal inFileName As String, ByVal outFileName As String) As Boolean

        Dim resultado As Boolean = False

        Dim transform As New System.Security.Cryptography.FromBase64Transform(System.Security.Cryptography.FromBase64TransformMode.IgnoreWhiteSpaces)
        Dim bytesOutbuf(transform.OutputBlockSize - 1) As Byte

        Dim inStream As New FileStream(inFileName, FileMode.Open, FileAccess.Read)
        Dim outStream As FileStream
        Try
            outStream = New FileStream(outFileName, FileMode.Create, FileAccess.Write)
        Catch
            inStream.Close()
            Throw
        End Try

        Dim bytesInBuf(CInt(inStream.Length - 1)) As Byte

        Try
            inStream.Read(bytesInBuf, 0, bytesInBuf.Length)
            Dim numBytes As Integer = 0

            ' Feeds four characters at a time while more than four remain, so the final 1 to 4
            ' always go to TransformFinalBlock. For example, 8 characters give one block at offset
            ' 0 and then a final block of 4.
            While bytesInBuf.Length - numBytes > 4
                Dim bytesEscritos As Integer = transform.TransformBlock(bytesInBuf, numBytes, 4, bytesOutbuf, 0)
                numBytes = numBytes + 4
                outStream.Write(bytesOutbuf, 0, bytesEscritos)
            End While

            bytesOutbuf = transform.TransformFinalBlock(bytesInBuf, numBytes, bytesInBuf.Length - numBytes)
            outStream.Write(bytesOutbuf, 0, bytesOutbuf.Length)

            resultado = True
        Catch ex As Exception
            resultado = False

        Finally
            transform.Clear()
            inStream.Close()
            outStream.Close()
        End Try

        Return resultado

    End Function


    ''' <summary>
    ''' Returns False without creating the output when the source file does not exist. Errors
    ''' opening either file propagate, and the input is closed if the output cannot be created.
    ''' </summary>
    Public Function FicheroBinarioAFicheroBase64(ByVal pathFicheroBinario As String, ByVal pathFicheroDestino As String) As Boolean

        Dim resultado As Boolean = False
        Dim infile As FileStream
        Dim outfile As FileStream

        If Not File.Exists(pathFicheroBinario) Then GoTo LFinal

        infile = New FileStream(pathFicheroBinario, FileMode.Open, FileAccess.Read)
        Try
            outfile = New FileStream(pathFicheroDestino, FileMode.Create, FileAccess.Write)
        Catch
            infile.Close()
            Throw
        End Try

        ' Instancia del algoritmo de conversión
        Dim transform As New System.Security.Cryptography.ToBase64Transform()
        ' Buffers para almacena los datos mientras se realiza cada bloque de transformación
        Dim bloquebytesOutbuf(transform.OutputBlockSize - 1) As Byte
        Dim bloquebytesinbuf(CInt(infile.Length - 1)) As Byte
        ' Leer el lote de datos de entrada y ejecutar el bucle
        ' mientras todavía hay bloques por procesar

        Try
            infile.Read(bloquebytesinbuf, 0, bloquebytesinbuf.Length)
            ' The conversion runs only when the transform reports that it cannot handle several
            ' blocks in one call.
            If Not transform.CanTransformMultipleBlocks Then
                Dim numbytes As Integer = 0
                ' Each pass advances by InputBlockSize bytes and writes OutputBlockSize
                ' characters. With 7 bytes, passes run at offsets 0 and 3, and the last single
                ' byte goes to the final block, giving 12 characters in all.
                While bloquebytesinbuf.Length - numbytes > transform.InputBlockSize
                    transform.TransformBlock(bloquebytesinbuf, numbytes, bloquebytesinbuf.Length - numbytes, bloquebytesOutbuf, 0)
                    numbytes = numbytes + transform.InputBlockSize
                    outfile.Write(bloquebytesOutbuf, 0, transform.OutputBlockSize)
                End While
                ' Ahora hay que finalizar el proceso
                bloquebytesOutbuf = transform.TransformFinalBlock(bloquebytesinbuf, numbytes, bloquebytesinbuf.Length - numbytes)
                ' Escribir los datos en el flujo de salida y vaciarlo
                outfile.Write(bloquebytesOutbuf, 0, bloquebytesOutbuf.Length)
            End If
            resultado = True
        Catch ex As Exception
            resultado = False
        Finally
            ' Eliminar la transformación del datos
            If Not transform.CanReuseTransform Then transform.Clear()
            ' Cerrar los flujo de archivo
            infile.Close()
            outfile.Close()
        End Try

LFinal:

        Return resultado

    End Function


    ''' <summary>
    ''' Returns False for an empty string or an empty path, and also for invalid Base64 or a write
    ''' error. Otherwise it decodes the whole string in memory and writes the result to the
    ''' destination, replacing any existing file.
    ''' </summary>
    Public Function CadenaBase64AFicheroBinario(ByVal CadenaBase64 As String, ByVal PathFicheroDestino As String) As Boolean

        Dim resultado As Boolean

        If Formato.ValorNulo(CadenaBase64) Then
            resultado = False
        ElseIf Formato.ValorNulo(PathFicheroDestino) Then
            resultado = False
        Else
            Try
                Dim bytes() As Byte = Convert.FromBase64String(CadenaBase64)
                Dim outfile As New System.IO.FileStream(PathFicheroDestino, FileMode.Create, FileAccess.Write)
                outfile.Write(bytes, 0, bytes.Length)
                outfile.Close()
                resultado = True
            Catch ex As Exception
                resultado = False
            End Try
        End If

        Return resultado

    End Function

End Class

End Namespace
