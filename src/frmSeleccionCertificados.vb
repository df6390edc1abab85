Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Lists the user's certificates that have a private key (CurrentUser, My) and lets the user pick
''' the one that signs the filing and, with ParametrosEntrada.DobleCertificado, the one that signs
''' the documents. The answer goes to MGeneral.RetornoFormulario.Retorno: True only after Aceptar
''' with the choice stored in Tramite.CertificadoMensaje and Tramite.CertificadoFirmaDocumentos.
''' </summary>
Friend Class frmSeleccionCertificados

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub frmSeleccionCertificados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MGeneral.RetornoFormulario.Retorno = False

        Dim doble As Boolean = MGeneral.Tramite.ParametrosEntrada.DobleCertificado
        lblCertificadoDocumentos.Visible = doble
        lvCertificadoDocumentos.Visible = doble
        If Not doble Then
            ' Sin doble certificado la ventana acaba bajo la primera lista
            btnAceptar.Top = lvCertificadoMensaje.Bottom + 15
            btnCancelar.Top = btnAceptar.Top
            ClientSize = New Size(ClientSize.Width, btnAceptar.Bottom + 12)
        End If

        Dim almacen As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Try
            almacen.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
            For Each certificado As X509Certificate2 In almacen.Certificates
                If certificado.HasPrivateKey Then
                    lvCertificadoMensaje.Items.Add(ElementoCertificado(certificado))
                    lvCertificadoDocumentos.Items.Add(ElementoCertificado(certificado))
                End If
            Next
        Catch ex As Exception
            ' Un almacén inexistente deja las listas vacías
            MGeneral.LogExcepcion(ex)
        Finally
            almacen.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A row with the holder's CN, the issuer's CN and the expiry date; Tag holds the certificate.
    ''' </summary>
    Private Function ElementoCertificado(ByVal Certificado As X509Certificate2) As ListViewItem
        Dim elemento As New ListViewItem(Certificado.GetNameInfo(X509NameType.SimpleName, False))
        elemento.SubItems.Add(Certificado.GetNameInfo(X509NameType.SimpleName, True))
        elemento.SubItems.Add(Certificado.NotAfter.ToString("dd/MM/yyyy"))
        elemento.Tag = Certificado
        Return elemento
    End Function

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        Dim doble As Boolean = MGeneral.Tramite.ParametrosEntrada.DobleCertificado

        If lvCertificadoMensaje.SelectedItems.Count = 0 Then
            MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.DebeSeleccionarCertificado, MessageBoxIcon.Warning, MessageBoxButtons.OK)
            Return
        End If
        If doble AndAlso lvCertificadoDocumentos.SelectedItems.Count = 0 Then
            MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.DebeSeleccionarCertificadoDocumentos, MessageBoxIcon.Warning, MessageBoxButtons.OK)
            Return
        End If

        Dim certificadoMensaje As X509Certificate2 = CType(lvCertificadoMensaje.SelectedItems(0).Tag, X509Certificate2)
        Dim certificadoDocumentos As X509Certificate2 = certificadoMensaje
        If doble Then certificadoDocumentos = CType(lvCertificadoDocumentos.SelectedItems(0).Tag, X509Certificate2)

        MGeneral.Tramite.CertificadoMensaje.Nombre = certificadoMensaje.GetNameInfo(X509NameType.SimpleName, False)
        MGeneral.Tramite.CertificadoMensaje.Certificate2 = certificadoMensaje
        MGeneral.Tramite.CertificadoFirmaDocumentos.Nombre = certificadoDocumentos.GetNameInfo(X509NameType.SimpleName, False)
        MGeneral.Tramite.CertificadoFirmaDocumentos.Certificate2 = certificadoDocumentos

        MGeneral.RetornoFormulario.Retorno = True
        Close()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        MGeneral.RetornoFormulario.Retorno = False
        Close()
    End Sub

End Class
