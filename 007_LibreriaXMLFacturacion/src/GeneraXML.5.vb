' Builds a UBL 2 Invoice XML file and then signs it in place. GeneraArchivoXml creates the folder,
' opens one XmlTextWriter, writes the Invoice root with its namespace declarations, and passes
' that writer to a fixed sequence of section writers; the order of those calls sets the element
' order in the output. Each section writer first stores its name in the shared _strGrupo field,
' then rethrows any failure as "|Proc;<name> Motivo;<message>". After the file is closed, it is
' signed either natively with a named certificate or through SignatureBean with a JKS store. The
' function returns a Boolean result and passes writing errors back through strMsgError.
Imports System.Xml
Imports Libreria.XML.Facturacion.ENComprobante
Imports System.Text
Imports Libreria.XML.Facturacion.ModGeneral
Imports LibreriaEFact = Libreria.XML.Facturacion.ModGeneral
Imports System.IO
Imports Libreria.XML.Facturacion.Firma
Imports System.Threading
Imports System.Globalization
Imports org.evdaria.comprobanteelectronico.model.xml.ctr

Partial Public Class GeneraXML
#Region "Graba XML"
    ''' <summary>
    ''' Writes cac:OrderReference only when NroOrdenCompra holds non-blank text, so a null, empty or
    ''' all-space purchase order number adds no element at all.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_OrderReference"
        ' The null test comes before Trim because calling Trim on Nothing would throw; this check
        ' also runs outside the Try, so no exception can come from it.
        Dim VerificadoNumero As Boolean = False
        If Not comprobante.NroOrdenCompra Is Nothing Then
            If comprobante.NroOrdenCompra.Trim <> "" Then
                VerificadoNumero = True
            End If
        End If

        Try
            With writer
                If VerificadoNumero Then
                    .WriteStartElement("cac:OrderReference")
                    If p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) Then
                        p_WriteElementStringNulo(writer, comprobante.NroOrdenCompra, "cbc:ID", "OrdenCompra", "C")
                    End If
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            ' Only the message of the original exception is kept, prefixed with the section name;
            ' the original exception is not attached as an inner exception, so its stack trace
            ' does not survive.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' For each detail line that has at least one foreign-trade entry, writes one cac:Detail from
    ''' the first entry only; any further entries in that list are not read. Lines with a Nothing or
    ''' empty list are skipped.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle))
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"

        Try
            ' The ProcesaFactura instance is used here only for f_transformar_decimales, which
            ' formats the package count and the weights.
            Dim oProcesaFactura As New ProcesaFactura
            For i As Integer = 0 To comprobanteDetalles.Count - 1
                If comprobanteDetalles(i).ComprobanteComercioExteriorDetalle Is Nothing OrElse
                    comprobanteDetalles(i).ComprobanteComercioExteriorDetalle.Count = 0 Then
                    Continue For
                End If
                With comprobanteDetalles(i).ComprobanteComercioExteriorDetalle(0)
                    writer.WriteStartElement("cac:Detail")

                    p_WriteElementString(writer, i + 1, "cbc:ID", "numero automatico", "C")
                    p_WriteElementString(writer, oProcesaFactura.f_transformar_decimales(.Paquetes), "cbc:Packages", "Paquetes", "C")


                    ' In VB string comparison Nothing equals "", so a missing unit and an empty
                    ' unit both leave out NetWT, and with it the PesoNeto value.
                    If .PesoNetoUnidad <> "" Then
                        writer.WriteStartElement("cac:NetWT")
                        p_WriteElementString(writer, .PesoNetoUnidad, "cbc:UnitCode", "PesoNetoUnidad", "M")
                        p_WriteElementString(writer, oProcesaFactura.f_transformar_decimales(.PesoNeto), "cbc:Value", "PesoNeto", "M")
                        writer.WriteEndElement()
                    End If

                    If .PesoBrutoUnidad <> "" Then
                        writer.WriteStartElement("cac:GrossWT")
                        p_WriteElementString(writer, .PesoBrutoUnidad, "cbc:UnitCode", "PesoBrutoUnidad", "M")
                        p_WriteElementString(writer, oProcesaFactura.f_transformar_decimales(.PesoBruto), "cbc:Value", "PesoBruto", "M")
                        writer.WriteEndElement()
                    End If


                    ' Closes cac:Detail; every Start above is matched inside the same iteration,
                    ' so the writer's nesting is balanced before the next line.
                    writer.WriteEndElement()
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Makes two passes over the same DataTable rows: first one cac:PaymentMeans per qualifying
    ''' row, then one cac:PaymentTerms per qualifying row, each numbered by its own counter. Every
    ''' column named here must exist in the table; a missing column throws, and that error is
    ''' rewrapped by the Catch.
    ''' </summary>
    Private Sub p_Genera_TerminosFormaPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TerminosFormaPago"
        Try
            Dim id As Integer = 1
            With writer
                If Not comprobante.dtTerminosFormaPago Is Nothing Then
                    For a As Integer = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        ' A row is skipped only when all five payment-means values are blank and
                        ' the due date is not a valid date. Any single value is enough to emit the
                        ' element; for example, a row with only NombreBanco still writes
                        ' PaymentMeans, with CodigoFormaPago passed as an empty string.
                        If comprobante.dtTerminosFormaPago.Rows(a)("CodigoFormaPago").ToString = "" _
                            AndAlso Not IsDate(comprobante.dtTerminosFormaPago.Rows(a)("FechaVencimiento")) _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(a)("CodigoBanco").ToString = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(a)("NumerodeCheque").ToString = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(a)("NombreBanco").ToString = "" Then
                            Continue For
                        End If

                        .WriteStartElement("cac:PaymentMeans")
                        ' id counts only the rows that are emitted, so the numbering stays 1, 2, 3
                        ' even when some rows are skipped, unlike the detail IDs above.
                        p_WriteElementString(writer, id, "cbc:ID", "ID", "C")
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("CodigoFormaPago").ToString, "cbc:PaymentMeansCode", "CodigoFormaPago", "C")
                        If IsDate(comprobante.dtTerminosFormaPago.Rows(a)("FechaVencimiento")) Then
                            ' IsDate and CDate parse with the thread culture, which
                            ' GeneraArchivoXml sets to en-US. The output is always formatted as
                            ' yyyy-MM-dd, whatever the input format was.
                            p_WriteElementString(writer, CDate(comprobante.dtTerminosFormaPago.Rows(a)("FechaVencimiento")).ToString("yyyy-MM-dd"), "cbc:PaymentDueDate", "FechaVencimiento", "C")
                        End If
                        ' A null DataRow cell comes back as DBNull, not Nothing, and
                        ' DBNull.ToString gives "", so in that case an empty string is passed to
                        ' the writer.
                        If Not comprobante.dtTerminosFormaPago.Rows(a)("NotaInstruccion") Is Nothing Then
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("NotaInstruccion").ToString, "cbc:InstructionNote", "NotaInstruccion", "C")
                        End If

                        ' The payer account is written when there is a cheque number or a bank
                        ' name. PaymentNote is passed even when the cheque number is empty, while
                        ' the branch element is added only when a bank name exists.
                        If comprobante.dtTerminosFormaPago.Rows(a)("NumerodeCheque").ToString <> "" OrElse comprobante.dtTerminosFormaPago.Rows(a)("NombreBanco").ToString <> "" Then
                            .WriteStartElement("cac:PayerFinancialAccount")
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("NumerodeCheque").ToString, "cbc:PaymentNote", "NumerodeCheque", "C")
                            If comprobante.dtTerminosFormaPago.Rows(a)("NombreBanco").ToString <> "" Then
                                .WriteStartElement("cac:FinancialInstitutionBranch")
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("NombreBanco").ToString, "cbc:Name", "NombreBanco", "C")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If

                        ' Nests three levels, payee account, branch and institution, around the
                        ' bank code; the three WriteEndElement calls close them in reverse order.
                        If comprobante.dtTerminosFormaPago.Rows(a)("CodigoBanco").ToString <> "" Then
                            .WriteStartElement("cac:PayeeFinancialAccount")
                            .WriteStartElement("cac:FinancialInstitutionBranch")
                            .WriteStartElement("cac:FinancialInstitution")
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("CodigoBanco").ToString, "cbc:ID", "CodigoBanco", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        .WriteEndElement()
                        ' The counter advances only after a full PaymentMeans has been written, so
                        ' a skipped row does not use up a number.
                        id = id + 1
                    Next
                End If

                ' The counter is reset so that PaymentTerms numbering starts again at 1,
                ' independent of how many PaymentMeans were written.
                id = 1
                If Not comprobante.dtTerminosFormaPago Is Nothing Then
                    For a As Integer = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        ' This pass uses a different filter from the first one: only Nota and
                        ' DiasVencimiento count. A row can therefore appear as PaymentMeans, as
                        ' PaymentTerms, as both, or as neither.
                        If comprobante.dtTerminosFormaPago.Rows(a)("Nota").ToString = "" AndAlso
                           comprobante.dtTerminosFormaPago.Rows(a)("DiasVencimiento").ToString = "" Then
                            Continue For
                        End If

                        .WriteStartElement("cac:PaymentTerms")
                        p_WriteElementString(writer, id, "cbc:ID", "ID", "C")
                        ' PaymentMeansID comes from the IdMens column, not from the id counter of
                        ' the first pass, so the link between the two elements depends on the data
                        ' in that column.
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("IdMens").ToString, "cbc:PaymentMeansID", "CodigoFormaPago", "C")
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("Nota").ToString, "cbc:Note", "Nota", "C")
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(a)("DiasVencimiento").ToString, "cbc:ReferenceEventCode", "DiasVencimiento", "C")

                        ' Amount is written only when both Monto and Moneda pass
                        ' p_ValidaNuloVacio_Cadena. The currency becomes the currencyID attribute
                        ' and the amount becomes the element text.
                        If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(a)("Monto").ToString) Then
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(a)("Monto").ToString) And p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(a)("Moneda").ToString) Then
                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, comprobante.dtTerminosFormaPago.Rows(a)("Moneda").ToString, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, comprobante.dtTerminosFormaPago.Rows(a)("Monto").ToString, "Monto", "C")
                                .WriteEndElement()
                            End If
                        End If
                        .WriteEndElement()
                        id = id + 1
                    Next
                End If
            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one cac:PaymentExchangeRate per TipoCambio entry; a Nothing list or an empty list
    ''' writes nothing.
    ''' </summary>
    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoCambio"
        Try
            If comprobante.TipoCambio Is Nothing Then
            Else
                For i As Integer = 0 To comprobante.TipoCambio.Count - 1
                    With writer
                        .WriteStartElement("cac:PaymentExchangeRate")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")

                        ' A rate of zero or less leaves out CalculationRate, but both currency
                        ' codes are still written. A positive rate is rounded to three decimals,
                        ' for example 3.7456 becomes "3.746", and the en-US culture gives a dot as
                        ' the separator.
                        If comprobante.TipoCambio(i).TipoCambio > 0 Then
                            p_WriteElementString(writer, comprobante.TipoCambio(i).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                        End If
                        .WriteEndElement()
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a single cac:Delivery wrapper that holds the address and party of each consignee,
    ''' followed by one cac:Despatch for each sender.
    ''' </summary>
    Private Sub p_Genera_ConsignatarioRemitente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ConsignatarioRemitente"
        ' Returns before the Try when both lists are Nothing. `And` evaluates both sides, which is
        ' harmless here because neither side can throw.
        If comprobante.Consignatario Is Nothing And comprobante.Remitente Is Nothing Then Exit Sub

        ' Set to True when either list has at least one item, so two lists that exist but are
        ' empty do not produce an empty cac:Delivery.
        Dim VerificaRegistros As Boolean = False
        If Not comprobante.Consignatario Is Nothing Then If comprobante.Consignatario.Count > 0 Then VerificaRegistros = True

        If Not comprobante.Remitente Is Nothing Then If comprobante.Remitente.Count > 0 Then VerificaRegistros = True

        Try
            If VerificaRegistros Then
                With writer
                    .WriteStartElement("cac:Delivery")

                    If Not comprobante.Consignatario Is Nothing Then
                        For i As Integer = 0 To comprobante.Consignatario.Count - 1
                            ' The address block is opened if any one of the seven fields passes
                            ' p_ValidaNuloVacio. Inside it, ID, StreetName, CityName,
                            ' CountrySubentity and District are always passed, while the
                            ' subdivision (as CDATA) and the country are added only when present.
                            If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Ubigeo) Or
                                    p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Direccion) Or
                                    p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Urbanizacion) Or
                                    p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Provincia) Or
                                    p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Departamento) Or
                                    p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Distrito) Or
                                    p_ValidaNuloVacio(comprobante.Consignatario.Item(i).CodigoPais) Then
                                .WriteStartElement("cac:DeliveryAddress")
                                p_WriteElementString(writer, comprobante.Consignatario.Item(i).Ubigeo, "cbc:ID", "Ubigeo", "C")
                                p_WriteElementString(writer, comprobante.Consignatario.Item(i).Direccion, "cbc:StreetName", "MonedaOrigen", "C")
                                If p_ValidaNuloVacio_Cadena(comprobante.Consignatario.Item(i).Urbanizacion) Then
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    p_WriteCData(writer, comprobante.Consignatario.Item(i).Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement()
                                End If
                                p_WriteElementString(writer, comprobante.Consignatario.Item(i).Provincia, "cbc:CityName", "Provincia", "C")
                                p_WriteElementString(writer, comprobante.Consignatario.Item(i).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, comprobante.Consignatario.Item(i).Distrito, "cbc:District", "Distrito", "C")
                                If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, comprobante.Consignatario.Item(i).CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                            ' DeliveryParty opens only when there is a company name or a phone
                            ' number. Because the contact test is nested inside it, Codigo or
                            ' Nombre alone never produces a Contact.
                            If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).RazonSocial) Or
                           p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Telefono) Then
                                .WriteStartElement("cac:DeliveryParty")
                                If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).RazonSocial) Then
                                    .WriteStartElement("cac:PartyLegalEntity")
                                    .WriteStartElement("cbc:RegistrationName")
                                    p_WriteCData(writer, comprobante.Consignatario.Item(i).RazonSocial, "RazonSocial", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Codigo) OrElse
                                 p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Nombre) OrElse
                                 p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Telefono) Then
                                    .WriteStartElement("cac:Contact")
                                    If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Codigo) Then p_WriteElementString(writer, comprobante.Consignatario.Item(i).Codigo, "cbc:ID", "Codigo", "C")
                                    If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Nombre) Then p_WriteElementString(writer, comprobante.Consignatario.Item(i).Nombre, "cbc:Name", "Nombre", "C")
                                    If p_ValidaNuloVacio(comprobante.Consignatario.Item(i).Telefono) Then p_WriteElementString(writer, comprobante.Consignatario.Item(i).Telefono, "cbc:Telephone", "Telefono", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                        Next
                    End If

                    If Not comprobante.Remitente Is Nothing Then
                        For i As Integer = 0 To comprobante.Remitente.Count - 1
                            ' A cac:Despatch element is opened for every sender, even one whose
                            ' fields are all blank, so an empty list item still yields an empty
                            ' Despatch.
                            .WriteStartElement("cac:Despatch")
                            If p_ValidaNuloVacio(comprobante.Remitente.Item(i).Ubigeo) Or
                                    p_ValidaNuloVacio(comprobante.Remitente.Item(i).Direccion) Or
                                    p_ValidaNuloVacio(comprobante.Remitente.Item(i).Urbanizacion) Or
                                    p_ValidaNuloVacio(comprobante.Remitente.Item(i).Provincia) Or
                                    p_ValidaNuloVacio(comprobante.Remitente.Item(i).Departamento) Or
                                    p_ValidaNuloVacio(comprobante.Remitente.Item(i).Distrito) Or
                                    p_ValidaNuloVacio(comprobante.Remitente.Item(i).CodigoPais) Then
                                .WriteStartElement("cac:DespatchAddress")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Ubigeo, "cbc:ID", "Ubigeo", "C")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Direccion, "cbc:StreetName", "Direccion", "C")
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).Urbanizacion) Then
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    p_WriteCData(writer, comprobante.Remitente.Item(i).Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement()
                                End If
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Provincia, "cbc:CityName", "Provincia", "C")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Distrito, "cbc:District", "Distrito", "C")
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, comprobante.Remitente.Item(i).CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio(comprobante.Remitente.Item(i).RazonSocial) Or
                                 p_ValidaNuloVacio(comprobante.Remitente.Item(i).Telefono) Then
                                .WriteStartElement("cac:DespatchParty")
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).RazonSocial) Then
                                    .WriteStartElement("cac:PartyLegalEntity")
                                    .WriteStartElement("cbc:RegistrationName")
                                    p_WriteCData(writer, comprobante.Remitente.Item(i).RazonSocial, "RazonSocial", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                ' DespatchParty is closed before Contact is written, so for
                                ' senders the Contact is a sibling under Despatch. For consignees,
                                ' Contact sits inside DeliveryParty.
                                .WriteEndElement()
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).Telefono) Then
                                    .WriteStartElement("cac:Contact")
                                    p_WriteElementString(writer, comprobante.Remitente.Item(i).Telefono, "cbc:Telephone", "Telefono", "C")
                                    .WriteEndElement()
                                End If
                            End If
                            .WriteEndElement()
                        Next
                    End If
                    ' Closes the single cac:Delivery after both loops have run.
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "Crea Archivo XML"
    ''' <summary>
    ''' Returns True only when both writing and signing finish without error. strMsgError is set
    ''' only when writing fails; a signing failure is logged and returns False with strMsgError left
    ''' unchanged.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String,
                                     ByVal oGeneral As General,
                                     ByVal strRutaLog As String,
                                     ByVal strCertificado As String,
                                     ByRef strMsgError As String) As Boolean
        ' Sets the thread culture so that numbers use a dot and dates parse as en-US in every
        ' section writer. The change stays on the calling thread after this function returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Dim tw As XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"
        Try
            If Not Directory.Exists(strRutaArchivo) Then
                MkDir(strRutaArchivo)
            End If
            ' The output path is the folder joined to the file name with a backslash.
            ' Encoding.UTF8 makes the writer emit UTF-8 with a byte order mark.
            tw = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, Encoding.UTF8)
            tw.Formatting = Formatting.Indented
            tw.WriteStartDocument()
            ' The namespaces are written as plain xmlns attributes on an unprefixed root, so
            ' Invoice is in the default namespace and the cac/cbc prefixes used by the section
            ' writers resolve from here.
            tw.WriteStartElement("Invoice")
            tw.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
            tw.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            tw.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            tw.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            tw.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            tw.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            tw.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            tw.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            tw.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            tw.WriteAttributeString("xmlns:schemaLocation", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2 ..\xsd\maindoc\UBLPE-Invoice-1.0.xsd")

            ' The section writers run in this order, and it becomes the order of elements under
            ' Invoice; moving a call changes the document's element sequence. Each call writes
            ' into the same open writer.
            p_Genera_UBLExtensions(tw, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc.ToString.Trim)
            p_Genera_DatosComprobante(tw, oGeneral.oENComprobante)
            p_Genera_ExpiryDate(tw, oGeneral.oENComprobante)
            p_Genera_OrderReference(tw, oGeneral.oENComprobante)
            p_Genera_DatosGuiaRemision(tw, oGeneral.oENComprobante.ComprobanteGuia)
            p_Genera_DatosDocumentoAdicionalReferencia(tw, oGeneral.oENComprobante.ComprobanteOtrosDocumentos)
            p_Genera_DatosReferenciaFirma(tw, oGeneral.oENEmpresa)
            p_Genera_DatosEmisor(tw, oGeneral.oENEmpresa, oGeneral.oENComprobante)
            p_Genera_DatosCliente(tw, oGeneral.oENComprobante)
            p_Genera_DatosNotificacion(tw, oGeneral.oENComprobante)
            p_Genera_DatosVendedor(tw, oGeneral.oENComprobante)
            p_Genera_ConsignatarioRemitente(tw, oGeneral.oENComprobante)
            p_Genera_TerminosFormaPago(tw, oGeneral.oENComprobante)
            p_Genera_Prepago(tw, oGeneral.oENComprobante, oGeneral.oENEmpresa)
            p_Genera_ImpuestoGlobales(tw, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante)
            p_Genera_Totales(tw, oGeneral.oENComprobante)
            p_Genera_Detalles(tw, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)
            ' Closes Invoice and ends the document; the section writers must each leave their own
            ' elements closed, or this would close the wrong element.
            tw.WriteEndElement()
            tw.WriteEndDocument()
            ' The file has to be complete and released before signing, because both signers read
            ' the same path and write back to it.
            tw.Flush()
            tw.Close()


            Dim signatureBean As New SignatureBean
            Try
                Dim nombreCertificado As String = ""
                ' UtilizaFirmaNativa decides which signing path to use for this company's Ruc and
                ' returns the certificate name through its ByRef argument.
                If ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, nombreCertificado) Then
                    Dim rutaArchivo As String = strRutaArchivo & "\" & strNombreArchivo

                    Try
                        FirmaXML.Firmar(rutaArchivo, nombreCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        signatureBean.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ModGeneral.ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    signatureBean.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ModGeneral.ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If


                ' Reached after either signing path. If the JKS fallback itself throws, control
                ' goes to the inner Catch instead and the result is False.
                GeneraArchivoXml = True
                Exit Function
            Catch ex As Exception
                log.Error(ex.Message, ex)
                GeneraArchivoXml = False
                Exit Function
            End Try
        Catch ex As Exception
            ' Records the section that was last entered, through _strGrupo, together with the
            ' message. This is the only path that fills strMsgError.
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' Closing the writer releases the file handle when writing fails partway; the
            ' incomplete file is left on disk.
            If tw IsNot Nothing Then
                tw.Close()
            End If
            GeneraArchivoXml = False
            Exit Function
        End Try
    End Function
#End Region
End Class
