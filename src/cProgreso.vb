Imports System.ComponentModel
Friend Class cProgreso
    Public Event DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
    Public Sub New(ByVal EsCancelable As Boolean, ByVal MostrarTiempos As Boolean)
    End Sub
    Public Sub Iniciar(ByVal TextoProgresoGeneral As String, Optional ByVal TextoProceso As String = "", Optional ByVal ActivarDebug As Boolean = False, Optional ByVal EsperarFinalizacion As Boolean = True)
        Throw New NotImplementedException()
    End Sub
    Public Sub IniciarProcesoConValorMaximo(ByVal ValorMaximo As Integer, ByVal EsCancelable As Boolean, ByVal SegundosParaCancelable As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub IniciarProcesoSinValorMaximo(Optional ByVal EsCancelable As Boolean = False, Optional ByVal SegundosParaCancelable As Integer = 0)
        Throw New NotImplementedException()
    End Sub
    Public Function ActualizarProgreso(ByVal Texto As String, Optional ByVal Incremento As Integer = 0) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub ActualizarProgresoGeneral(ByVal Texto As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub FinalizarProceso()
        Throw New NotImplementedException()
    End Sub
    Public Sub FinalizarProgreso()
        Throw New NotImplementedException()
    End Sub
End Class
