''' <summary>
''' The eDoc's Datos_Facturacion. Nothing reads its fields, so only the node's text is kept.
''' </summary>
Friend Class ceDocEntradaDatosFacturacion
    Public Sub New()
        CadenaDatos_Facturacion = String.Empty
    End Sub

    Public Property CadenaDatos_Facturacion As String

    Public Sub CargarDatos(ByVal CadenaDatos_Facturacion As String)
        Me.CadenaDatos_Facturacion = CadenaDatos_Facturacion
    End Sub
End Class
