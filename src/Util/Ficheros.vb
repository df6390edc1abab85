Imports System.IO
Imports System.Threading

Namespace Util
Class Ficheros

    ''' <summary>
    ''' True once no file stands at the path, also when there was none. A read-only file is
    ''' deleted too (the receipt PDF is left read-only). Errors give False.
    ''' </summary>
    Public Shared Function FicheroBorra(ByVal PathFichero As String) As Boolean
        Try
            If Formato.ValorNulo(PathFichero) OrElse Not File.Exists(PathFichero) Then Return True
            File.SetAttributes(PathFichero, FileAttributes.Normal)
            File.Delete(PathFichero)
            Return Not File.Exists(PathFichero)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub FicheroSoloLectura(ByVal PathFichero As String, ByVal SoloLectura As Boolean)
        Dim atributos As FileAttributes = File.GetAttributes(PathFichero)
        If SoloLectura Then
            File.SetAttributes(PathFichero, atributos Or FileAttributes.ReadOnly)
        Else
            File.SetAttributes(PathFichero, atributos And Not FileAttributes.ReadOnly)
        End If
    End Sub

    ''' <summary>
    ''' Tries to open the file for reading until it works or MilisegundosEspera have passed.
    ''' </summary>
    Public Shared Function FicheroHayAccesoLectura(ByVal PathFichero As String, ByVal MilisegundosEspera As Integer) As Boolean
        Dim limite As DateTime = Now.AddMilliseconds(MilisegundosEspera)
        Do
            Try
                Using fs As New FileStream(PathFichero, FileMode.Open, FileAccess.Read, FileShare.Read)
                End Using
                Return True
            Catch ex As Exception
                If Now >= limite Then Return False
                Thread.Sleep(100)
            End Try
        Loop
    End Function

End Class
End Namespace
