Friend Class cFirmaeDoc
    Implements IDisposable
    Public Function FirmareDoc(ByVal Progreso As cProgreso) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
