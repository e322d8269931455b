''' <summary>
''' Barcode images of a voucher from its stored barcode data (ValGenProc.ObtenerFirma in 007):
''' RUC|tipo|serie|numero|IGV|total|fecha|tipo doc|numero doc|hash|firma.
''' </summary>
Public Class BarCode

    ''' <summary>
    ''' The QR text is the stored data without the signature value: the first ten fields, each
    ''' followed by "|". Data of ten fields or fewer is returned as it is.
    ''' </summary>
    Public Shared Function FnExtraerCodigoQR(ByVal Cadena As String) As String
        Dim Campos As String() = Cadena.Split("|"c)
        If Campos.Length <= 10 Then Return Cadena
        Return String.Join("|", Campos, 0, 10) & "|"
    End Function

    ''' <summary>
    ''' PNG image of Cadena as a QR code (EsQR True) or as PDF417 (EsQR False). The image is at least
    ''' 200 pixels a side times Tamano ("1" gives 200); each module takes the largest whole number of
    ''' pixels that fits.
    ''' </summary>
    Public Shared Function FnCodigoBarra_QR(ByVal Cadena As String, ByVal EsQR As Boolean, ByVal Tamano As String) As Byte()
        Dim oEscritor As New ZXing.BarcodeWriter
        oEscritor.Format = If(EsQR, ZXing.BarcodeFormat.QR_CODE, ZXing.BarcodeFormat.PDF_417)
        oEscritor.Options.Width = 200 * CInt(Tamano)
        oEscritor.Options.Height = 200 * CInt(Tamano)
        Using oImagen As System.Drawing.Bitmap = oEscritor.Write(Cadena), oFlujo As New System.IO.MemoryStream
            oImagen.Save(oFlujo, System.Drawing.Imaging.ImageFormat.Png)
            Return oFlujo.ToArray()
        End Using
    End Function

End Class
