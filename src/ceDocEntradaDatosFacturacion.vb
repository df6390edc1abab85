Friend Class ceDocEntradaDatosFacturacion
    Public Sub New()
    End Sub
    Public Sub CargarDatos(ByVal CadenaDatos_Facturacion As String)
        Throw New NotImplementedException()
    End Sub
End Class
