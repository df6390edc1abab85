Friend Class cBarCode
    Public Function DameImagenCode128(ByVal Texto As String) As String
        Throw New NotImplementedException()
    End Function
End Class
