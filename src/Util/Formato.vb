Namespace Util
Class Formato

    ''' <summary>
    ''' True for Nothing or an empty string; a string of spaces is a value.
    ''' </summary>
    Public Shared Function ValorNulo(ByVal Valor As String) As Boolean
        Return String.IsNullOrEmpty(Valor)
    End Function

End Class
End Namespace
