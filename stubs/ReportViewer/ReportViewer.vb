Namespace Microsoft.Reporting.WinForms
Public Class ReportViewer
    Public ReadOnly Property LocalReport As New LocalReport
    Public Property Visible As Boolean
    Public Sub Reset()
    End Sub
    Public Sub Refresh()
    End Sub
End Class
Public Class LocalReport
    Public Property ReportEmbeddedResource As String
    Public Sub Refresh()
    End Sub
    Public Sub SetParameters(ByVal Parametros As IEnumerable(Of ReportParameter))
    End Sub
    Public Function Render(ByVal Formato As String, ByVal InfoDispositivo As String, ByRef TipoMime As String, ByRef Codificacion As String, ByRef Extension As String, ByRef Streams As String(), ByRef Avisos As Warning()) As Byte()
        Throw New NotImplementedException()
    End Function
End Class
Public Class ReportParameter
    Public Sub New(ByVal Nombre As String, ByVal Valor As String)
    End Sub
End Class
Public Class Warning
End Class
End Namespace
