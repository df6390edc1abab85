''' <summary>
''' Example caller of RalvaRia.FirmaEnvio. Signs and sends an eDoc, or resends a saved zip, and
''' prints the response code and the summary XML. With --url and --url-reenvio it uses the
''' Desarrollo calls, which override the settings' service URLs.
''' </summary>
Module Programa

    ''' <summary>
    ''' This text goes to standard error, and Main returns 64, whenever the positional arguments
    ''' match neither the firma form nor the reenvio form.
    ''' </summary>
    Private Const kUso As String =
        "Uso: mono Ejemplo.exe firma   eDoc.xml [--doble] [opciones]" & vbLf &
        "     mono Ejemplo.exe reenvio DPR.zip CodAccesoNif [--nombre N] [--apellidos A] [--correo C] [opciones]" & vbLf &
        "Opciones: --aplicacion CODIGO (EJEMPLO)  --version V (1.0)  --solicitud TIPO (ENVIO)" & vbLf &
        "          --url URL_BASE --url-reenvio URL_CONFIGURACION_ERRORES [--registro CODIGO]  (llamadas Desarrollo)"

    <STAThread>
    Function Main(ByVal args As String()) As Integer
        ' Each option is stored under its flag, so a repeated flag keeps only its last value.
        Dim opciones As New Dictionary(Of String, String)
        Dim posicionales As New List(Of String)
        Dim i As Integer = 0
        Do While i < args.Length
            If args(i) = "--doble" Then
                opciones(args(i)) = "S"
            ElseIf args(i).StartsWith("--") AndAlso i + 1 < args.Length Then
                ' The next token is always taken as the value, even when it starts with "--". For
                ' example, "--url --doble" sets url to "--doble" and leaves --doble unset.
                opciones(args(i)) = args(i + 1)
                i += 1
            Else
                posicionales.Add(args(i))
            End If
            i += 1
        Loop
        ' The default applies only when the flag is absent, so an explicit empty value such as
        ' --version "" is passed on as empty.
        Dim Opcion = Function(nombre As String, porDefecto As String) If(opciones.ContainsKey(nombre), opciones(nombre), porDefecto)

        Dim aplicacion As String = Opcion("--aplicacion", "EJEMPLO")
        Dim url As String = Opcion("--url", "")
        Dim urlReenvio As String = Opcion("--url-reenvio", "")
        ' Either URL alone switches to the Desarrollo calls, and the URL that was not given is
        ' passed as an empty string.
        Dim desarrollo As Boolean = url <> "" OrElse urlReenvio <> ""
        Dim codigo As RalvaRia.FirmaEnvio.eCodigoRespuesta
        Dim resumen As String = ""
        Dim llamada As New RalvaRia.FirmaEnvio

        If posicionales.Count = 2 AndAlso posicionales(0) = "firma" Then
            ' A relative path is resolved against the current directory.
            Dim eDoc As String = IO.Path.GetFullPath(posicionales(1))
            If desarrollo Then
                ' Only the presence of --doble counts; the "S" stored for it is never read.
                llamada.FirmaEnvioDesarrollo(aplicacion, Opcion("--version", "1.0"), Opcion("--solicitud", "ENVIO"), eDoc, opciones.ContainsKey("--doble"), codigo, resumen,
                                             Opcion("--registro", ""), url, "", urlReenvio, "")
            Else
                llamada.FirmaEnvio(aplicacion, Opcion("--version", "1.0"), Opcion("--solicitud", "ENVIO"), eDoc, opciones.ContainsKey("--doble"), codigo, resumen)
            End If
        ElseIf posicionales.Count = 3 AndAlso posicionales(0) = "reenvio" Then
            Dim zip As String = IO.Path.GetFullPath(posicionales(1))
            If desarrollo Then
                llamada.ReenvioDesarrollo(aplicacion, zip, posicionales(2), Opcion("--nombre", ""), Opcion("--apellidos", ""), Opcion("--correo", ""), codigo, resumen,
                                          Opcion("--registro", ""), url, "", urlReenvio, "")
            Else
                llamada.Reenvio(aplicacion, zip, posicionales(2), Opcion("--nombre", ""), Opcion("--apellidos", ""), Opcion("--correo", ""), codigo, resumen)
            End If
        Else
            Console.Error.WriteLine(kUso)
            Return 64
        End If

        ' The code is printed both as its number and as its enum name.
        Console.WriteLine("CodigoRespuesta: " & CInt(codigo) & " (" & codigo.ToString() & ")")
        Console.WriteLine(resumen)
        ' The exit code is 0 only for Correcta, 1 for every other response code, and 64 for bad
        ' usage.
        Return If(codigo = RalvaRia.FirmaEnvio.eCodigoRespuesta.Correcta, 0, 1)
    End Function

End Module
