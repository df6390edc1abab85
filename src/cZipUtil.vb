Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Zips and unzips with the framework's System.IO.Compression, showing each file in the progress
''' window (when one is given) and stopping when the user cancels there.
''' </summary>
Friend Class cZipUtil
    Implements IDisposable

    Public Enum eCodigoRetorno
        Correcto
        CanceladoPorElUsuario
        Excepcion
    End Enum

    ''' <summary>
    ''' Writes PathFicheroZip (replacing it) with one entry per file, named after the file. A
    ''' cancel deletes the unfinished zip; an error returns Excepcion with its text in Mensaje.
    ''' </summary>
    Public Function CreaZip(ByVal Ficheros() As String, ByVal PathFicheroZip As String, ByVal Progreso As cProgreso, ByRef Mensaje As String) As eCodigoRetorno
        Dim cancelado As Boolean = False
        Try
            Mensaje = String.Empty
            If Progreso IsNot Nothing Then Progreso.IniciarProcesoConValorMaximo(Ficheros.Length, True, 0)

            Using flujo As New FileStream(PathFicheroZip, FileMode.Create, FileAccess.ReadWrite), zip As New ZipArchive(flujo, ZipArchiveMode.Create)
                For Each fichero As String In Ficheros
                    If Progreso IsNot Nothing AndAlso Not Progreso.ActualizarProgreso(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.GenerandoZip) & " " & Path.GetFileName(fichero), 1) Then
                        cancelado = True
                        Exit For
                    End If
                    zip.CreateEntryFromFile(fichero, Path.GetFileName(fichero), CompressionLevel.Optimal)
                Next
            End Using

            If cancelado Then
                File.Delete(PathFicheroZip)
                Return eCodigoRetorno.CanceladoPorElUsuario
            End If
            Return eCodigoRetorno.Correcto
        Catch ex As Exception
            Mensaje = ex.Message
            Return eCodigoRetorno.Excepcion
        End Try
    End Function

    ''' <summary>
    ''' Extracts the zip's entry (the first one: the zip holds only the DPR) to PathFicheroDestino,
    ''' replacing it.
    ''' </summary>
    Public Function DescomprimirUnFichero(ByVal PathFicheroZip As String, ByVal PathFicheroDestino As String, ByVal Progreso As cProgreso, ByRef Mensaje As String) As eCodigoRetorno
        Try
            Mensaje = String.Empty
            Using zip As ZipArchive = ZipFile.OpenRead(PathFicheroZip)
                Dim entrada As ZipArchiveEntry = zip.Entries(0)
                If Progreso IsNot Nothing Then
                    Progreso.IniciarProcesoConValorMaximo(1, True, 0)
                    If Not Progreso.ActualizarProgreso(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.DescomprimiendoZip) & " " & entrada.Name, 1) Then
                        Return eCodigoRetorno.CanceladoPorElUsuario
                    End If
                End If
                entrada.ExtractToFile(PathFicheroDestino, True)
            End Using
            Return eCodigoRetorno.Correcto
        Catch ex As Exception
            Mensaje = ex.Message
            Return eCodigoRetorno.Excepcion
        End Try
    End Function

    ''' <summary>
    ''' Nothing is held between calls: every zip is closed before its method returns.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
