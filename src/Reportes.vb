''' <summary>
''' Holds the report key that ReportePreviewService passes to Idioma.ObtenerValor to look up the
''' report's label texts.
''' </summary>
Friend Class Reportes

    Public Const rptAcuseEntrada As String = "rptAcuseEntrada"


End Class
