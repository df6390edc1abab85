Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Code 128 barcode of the entry receipt, written with ZXing.Net.
''' </summary>
Friend Class cBarCode

    ''' <summary>
    ''' Returns the Code 128 image of Texto as a PNG in base64, the form that the report's
    ''' parBarcodeBinaryContent parameter takes (the .rdlc decodes it with Convert.FromBase64String).
    ''' Only the bars: the text is printed apart by the report.
    ''' </summary>
    Public Function DameImagenCode128(ByVal Texto As String) As String

        Dim escritor As New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.CODE_128,
            .Options = New ZXing.Common.EncodingOptions With {.Height = 60, .Margin = 10, .PureBarcode = True}}

        Using imagen As Bitmap = escritor.Write(Texto), flujo As New MemoryStream
            imagen.Save(flujo, ImageFormat.Png)
            Return Convert.ToBase64String(flujo.ToArray())
        End Using

    End Function

End Class
