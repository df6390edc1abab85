Imports System.IO

''' <summary>
''' Appends dated lines to a text file (Desarrollo.LOG, see MGeneral.ActivarLog).
''' </summary>
Friend Class cLog

    Public Enum enumNivelLog
        Normal
        ErrorControlado
        Excepcion
    End Enum

    Private ReadOnly _pathfichero As String
    Private _version As String = String.Empty
    Private Shared ReadOnly _bloqueo As New Object

    Public Sub New(ByVal PathFichero As String)
        _pathfichero = PathFichero
    End Sub

    Public Sub EstablecerVersion(ByVal Version As String)
        _version = Version
        Log(enumNivelLog.Normal, "Versión " & Version, "")
    End Sub

    ''' <summary>
    ''' One line: date and time, level, origin (when given) and text. Calls may come from the
    ''' progress window's worker thread, so writes are serialised.
    ''' </summary>
    Public Sub Log(ByVal NivelLog As enumNivelLog, ByVal Texto As String, ByVal Origen As String)
        Dim linea As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", Now, NivelLog, If(Util.Formato.ValorNulo(Origen), "", Origen & ": "), Texto)
        SyncLock _bloqueo
            File.AppendAllText(_pathfichero, linea & Environment.NewLine, System.Text.Encoding.UTF8)
        End SyncLock
    End Sub

    Public Sub LogExcepcion(ByVal ex As Exception, ByVal Texto As String, ByVal Origen As String)
        Log(enumNivelLog.Excepcion, Texto & If(Util.Formato.ValorNulo(Texto), "", " ") & ex.ToString(), Origen)
    End Sub

End Class
