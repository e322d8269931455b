' Writes optional blocks of the electronic document into a shared XmlTextWriter, plus two reusable
' fragments: an item property and a tax subtotal. Each p_Genera_* method takes the writer by
' reference and an ENComprobante, checks whether its data is present, and only then opens
' ext:UBLExtension, ext:ExtensionContent and an evdaria element. It writes the children through
' helper writers and closes exactly as many elements as it opened, so the writer ends where it
' started. Most methods first store their own name in the _strGrupo field and rethrow any failure
' as "|Proc;<name> Motivo;<message>". The order in which callers invoke these methods fixes the
' order of the extensions in the output.
Imports System.Math
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml

Imports log4net
Imports FuncionesBase_SE
Imports Facturacion_Electronica
Imports ProyPruebaFirma_v1._2

Partial Public Class GeneraNDXML_2_1

    ''' <summary>
    ''' Writes the account grid lines. Rows are filtered with p_ValidaNuloVacio, but each field is
    ''' written only if p_ValidaNuloVacio_Cadena accepts it, so which rows are kept and which fields
    ''' they emit are decided by separate checks.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Set before any writing so that an exception caught below names this method in its
        ' message.
        _strGrupo = "p_Genera_GrillaComercial"
        Dim bVacio As Boolean = True
        Try
            With writer
                ' A null or empty collection writes nothing at all, not even the extension
                ' wrapper.
                If Not comprobante.ComprobanteGrillaCuenta Is Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then
                        Dim listaReporte As New List(Of ENComprobanteGrillaCuenta)

                        ' Keeps a row when at least one of its five fields passes the check. For
                        ' example, given three rows where only the second has a Descripcion,
                        ' listaReporte holds one row and one evdaria:Linea is written.
                        listaReporte = (From eTexto In comprobante.ComprobanteGrillaCuenta
                                        Where (p_ValidaNuloVacio(eTexto.Descripcion) = True OrElse
                                        p_ValidaNuloVacio(eTexto.Valor1) = True OrElse
                                        p_ValidaNuloVacio(eTexto.Valor2) = True OrElse
                                        p_ValidaNuloVacio(eTexto.Valor3) = True OrElse
                                        p_ValidaNuloVacio(eTexto.Valor4) = True)).ToList

                        If listaReporte.Count > 0 Then
                            bVacio = False
                        End If

                        ' The wrapper is opened only when at least one row survived the filter, so
                        ' no empty AdditionalInformationGrillaCuenta is produced.
                        If bVacio = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalInformationGrillaCuenta")

                            For Each Item In listaReporte
                                .WriteStartElement("evdaria:Linea")
                                If p_ValidaNuloVacio_Cadena(Item.Descripcion) Then
                                    p_WriteElementString(writer, Item.Descripcion.ToString, "evdaria:Description", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(Item.Valor1) Then
                                    p_WriteElementString(writer, Item.Valor1.ToString, "evdaria:Value1", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(Item.Valor2) Then
                                    p_WriteElementString(writer, Item.Valor2.ToString, "evdaria:Value2", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(Item.Valor3) Then
                                    p_WriteElementString(writer, Item.Valor3.ToString, "evdaria:Value3", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(Item.Valor4) Then
                                    p_WriteElementString(writer, Item.Valor4.ToString, "evdaria:Value4", "Descripcion", "C")
                                End If

                                ' Closes the evdaria:Linea opened for this row, so each row is
                                ' balanced inside the loop.
                                .WriteEndElement()
                            Next

                            ' These three closes match AdditionalInformationGrillaCuenta,
                            ' ExtensionContent and UBLExtension in reverse order of opening.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()

                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' Only the message of the caught exception is kept; the new exception carries no inner
            ' exception, so the original type and stack trace are lost.
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Merges two sources into one AdditionalInformationCharge block: additional amounts with code
    ''' "3001", written first as AdditionalMonetaryTotal, then every header discount or charge as
    ''' AllowanceCharge. The block is written if either source has entries.
    ''' </summary>
    Private Sub p_Genera_Recargo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Recargo"

        Try
            With writer
                Dim bGenera As Boolean = False


                Dim lstRecargo As New List(Of ENDescuentoCargoCabecera)
                If Not comprobante.DescuentoCargoCabecera Is Nothing Then
                    If comprobante.DescuentoCargoCabecera.Count > 0 Then
                        lstRecargo = comprobante.DescuentoCargoCabecera
                        bGenera = True
                    End If
                End If

                Dim lstCargos As New List(Of ENComprobanteMontosAdicionalesOtros)
                If Not comprobante.ComprobanteMontosAdicionalesOtros Is Nothing Then
                    If comprobante.ComprobanteMontosAdicionalesOtros.Count > 0 Then
                        ' Only entries whose Codigo is exactly "3001" are taken; any other codes
                        ' in ComprobanteMontosAdicionalesOtros are ignored here.
                        lstCargos = (From eTexto In comprobante.ComprobanteMontosAdicionalesOtros
                                     Where eTexto.Codigo = "3001").ToList

                        If lstCargos.Count > 0 Then
                            bGenera = True
                        End If
                    End If
                End If

                If bGenera Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationCharge")

                    If Not lstCargos Is Nothing Then
                        If lstCargos.Count > 0 Then
                            For lnPos As Integer = 0 To lstCargos.Count - 1
                                ' An entry is written only if its code passes the string check and
                                ' Monto is zero or more; negative amounts are skipped without
                                ' error.
                                If p_ValidaNuloVacio_Cadena(lstCargos(lnPos).Codigo) And lstCargos(lnPos).Monto >= 0 Then
                                    .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                                    p_WriteElementString(writer, lstCargos(lnPos).Codigo, "evdaria:ID", "Codigo3001", "C")
                                    .WriteStartElement("evdaria:PayableAmount")
                                    ' The currencyID attribute is written before the value,
                                    ' because attributes must come before element content in
                                    ' XmlTextWriter.
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    ' Rounds to two places and always prints two decimals with a
                                    ' leading digit. For example, 15 gives "15.00", 0.5 gives
                                    ' "0.50", and 0.125 gives "0.12" because Math.Round rounds
                                    ' midpoints to even by default.
                                    p_WriteValues(writer, Math.Round(lstCargos(lnPos).Monto, 2).ToString("#0.00"), "Monto3001", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                            Next
                        End If
                    End If

                    If Not lstRecargo Is Nothing Then
                        If lstRecargo.Count > 0 Then
                            For lnPos As Integer = 0 To lstRecargo.Count - 1
                                ' Opened for every entry before the condition is tested and closed
                                ' afterwards in either case, so an entry that fails the test still
                                ' produces an empty AllowanceCharge.
                                .WriteStartElement("evdaria:AllowanceCharge")

                                ' Uses OrElse, so an entry with a valid description but a negative
                                ' Monto still passes. For example, Monto -3 with description "X"
                                ' writes an Amount of "-3.00".
                                If p_ValidaNuloVacio_Cadena(lstRecargo(lnPos).Descripcion) OrElse lstRecargo(lnPos).Monto >= 0 Then

                                    ' Only Indicador = 1 gives "true"; any other value, including
                                    ' 0, gives "false".
                                    If lstRecargo(lnPos).Indicador = 1 Then
                                        p_WriteElementString(writer, "true", "evdaria:ChargeIndicator", "Indicador", "C")
                                    Else
                                        p_WriteElementString(writer, "false", "evdaria:ChargeIndicator", "Indicador", "C")
                                    End If

                                    ' The reason is checked with p_ValidaNuloVacio, not the string
                                    ' check used in the outer condition.
                                    If p_ValidaNuloVacio(lstRecargo(lnPos).Descripcion) Then
                                        p_WriteElementString(writer, lstRecargo(lnPos).Descripcion, "evdaria:AllowanceChargeReason", "Descripcion", "C")
                                    End If

                                    .WriteStartElement("evdaria:Amount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(lstRecargo(lnPos).Monto, 2).ToString("#0.00"), "Monto3001", "M")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            Next
                        End If
                    End If

                    ' Closes AdditionalInformationCharge, ExtensionContent and UBLExtension, which
                    ' were opened together above.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other methods, this one writes a complete UBLExtension for each guarantee-fund
    ''' entry, so N entries give N separate extensions. The three values are passed as they are,
    ''' without the rounding or presence checks used elsewhere.
    ''' </summary>
    Private Sub p_Genera_FondoGarantia(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_FondoGarantia"
        Try
            With writer
                If Not comprobante.FondoGarantia Is Nothing Then
                    If comprobante.FondoGarantia.Count > 0 Then
                        For Each lista As ENFondoGarantia In comprobante.FondoGarantia
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:GuaranteeFund")

                            p_WriteElementString(writer, lista.Monto, "evdaria:PayableAmount", "Monto", "C")
                            p_WriteElementString(writer, lista.TotalPagar, "evdaria:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, lista.Porcentaje, "evdaria:Percent", "Monto", "C")

                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the education block when any of the seven student fields is present, then writes each
    ''' present field on its own. There are four nested elements here, so there are four closes.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Educacion"
        Dim bVacio As Boolean = True

        Try
            With writer
                If Not comprobante.Educacion Is Nothing Then
                    ' Or, unlike OrElse, evaluates all seven checks even after one has already
                    ' returned True.
                    If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True Or
                        p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True Or
                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True Or
                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True Or
                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True Or
                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True Or
                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True Then

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationEducation")
                        .WriteStartElement("evdaria:Education")

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) Then
                            p_WriteElementString(writer, comprobante.Educacion.CodAlumno.ToString, "evdaria:AlumnCode", "CodAlumno", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) Then
                            p_WriteElementString(writer, comprobante.Educacion.Facultad.ToString, "evdaria:Faculty", "Facultad", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) Then
                            p_WriteElementString(writer, comprobante.Educacion.Sede.ToString, "evdaria:Sede", "Sede", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) Then
                            p_WriteElementString(writer, comprobante.Educacion.Ciclo.ToString, "evdaria:Level", "Descripcion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) Then
                            p_WriteElementString(writer, comprobante.Educacion.NumeroCuota.ToString, "evdaria:QuotaNumber", "Descripcion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) Then
                            p_WriteElementString(writer, comprobante.Educacion.NombreAlumno.ToString, "evdaria:AlumnName", "NombreAlumno", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) Then
                            p_WriteElementString(writer, comprobante.Educacion.CarreraAcademica.ToString, "evdaria:AcademicCareer", "CarreraAcademica", "C")
                        End If

                        ' Four closes, for Education, AdditionalInformationEducation,
                        ' ExtensionContent and UBLExtension.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                End If
            End With
        Catch ex As Exception
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the extra amount-in-words text as a single evdaria:Letter. The null test runs before
    ''' the string check, so a Nothing value writes nothing.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_MontoLetrasAdicional"
        Try
            With writer
                If Not comprobante.MontoLetrasAdicional Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalAmountLetters")
                        p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "evdaria:Letter", "MontoLetrasAdicional", "c")
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the integration block if either the emission system or the emission branch is
    ''' present. Each of the two is then written only when it is present itself.
    ''' </summary>
    Private Sub p_Genera_IntegracionExtension(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_IntegracionExtension"
        Try
            With writer
                If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) OrElse
                    p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:Integration")

                    If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) Then
                        p_WriteElementString(writer, comprobante.SistemaEmision, "evdaria:EmissionSystem", "SistemaEmision", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then
                        p_WriteElementString(writer, comprobante.SucursalEmision, "evdaria:EmissionBranch", "SucursalEmision", "C")
                    End If
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Try block, so any exception propagates as thrown rather than wrapped with _strGrupo.
    ''' The code written is the Ruc argument, a hyphen and the stored code; for example, Ruc "R" and
    ''' Codigo "7" give "R-7".
    ''' </summary>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, Ruc As String)
        _strGrupo = "p_Genera_AutenticacionCorreo"
        If Not comprobante.AutenticacionCorreo Is Nothing Then
            If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalEmailAuthentication")
                    If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then p_WriteElementString(writer, Ruc & "-" & comprobante.AutenticacionCorreo.Codigo, "evdaria:Code", "comprobante.AutenticacionCorreo.Codigo", "C")

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds AdditionalInformationDocument from four independent flags. Inside it, Notes (Glosa,
    ''' then Multiglosa) come first, then one PaymentMeans per dated row, then the charge total.
    ''' This method neither sets _strGrupo nor wraps its exceptions.
    ''' </summary>
    Private Sub p_Genera_AdditionalInformationDocument(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        With writer
            Dim bGenerar As Boolean = False
            Dim bGenerarMultiGlosa As Boolean = False
            Dim bGenerarTerminoFormaPago As Boolean = False
            Dim bGenerarIndicadorCargos As Boolean = False

            If Not comprobante.Glosa Is Nothing Then
                If p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                    bGenerar = True
                End If
            End If

            ' Any row count above zero sets the flag, even if no row later holds a valid date. In
            ' that case the wrapper can be written without any PaymentMeans.
            If Not comprobante.dtTerminosFormaPago Is Nothing Then
                If comprobante.dtTerminosFormaPago.Rows.Count > 0 Then
                    bGenerarTerminoFormaPago = True
                End If
            End If

            ' The flag becomes True as soon as one non-blank entry is found; later entries do not
            ' reset it.
            If Not comprobante.Multiglosa Is Nothing Then
                If comprobante.Multiglosa.Count > 0 Then
                    For Each valor In comprobante.Multiglosa
                        If p_ValidaNuloVacio_Cadena(valor) Then
                            bGenerarMultiGlosa = True
                        End If
                    Next
                End If
            End If

            ' Only a positive TotalCargo writes RequestedMonetaryTotal; zero or a negative value
            ' omits it.
            If comprobante.TotalCargo > 0 Then
                bGenerarIndicadorCargos = True
            End If

            If bGenerar Or bGenerarMultiGlosa Or bGenerarTerminoFormaPago Or bGenerarIndicadorCargos Then
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:AdditionalInformationDocument")

                ' Glosa and the non-blank Multiglosa entries share one Notes element. Each Note is
                ' written through p_WriteCData rather than as plain element text.
                If bGenerar Or bGenerarMultiGlosa Then
                    .WriteStartElement("evdaria:Notes")
                    If bGenerar Then
                        If p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                            .WriteStartElement("evdaria:Note")
                            p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                            .WriteEndElement()
                        End If
                    End If

                    If bGenerarMultiGlosa Then
                        For Each valor In comprobante.Multiglosa
                            If p_ValidaNuloVacio_Cadena(valor) Then
                                .WriteStartElement("evdaria:Note")
                                p_WriteCData(writer, valor, "Glosa", "C")
                                .WriteEndElement()
                            End If
                        Next
                    End If

                    .WriteEndElement()
                End If

                If bGenerarTerminoFormaPago Then
                    ' Rows whose FechaVencimiento fails IsDate, such as DBNull, are skipped, so
                    ' the number of PaymentMeans can be smaller than the number of rows.
                    For nContador As Integer = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        If IsDate(comprobante.dtTerminosFormaPago.Rows(nContador).Item("FechaVencimiento")) Then
                            .WriteStartElement("evdaria:PaymentMeans")

                            If IsDate(comprobante.dtTerminosFormaPago.Rows(nContador).Item("FechaVencimiento")) Then
                                ' The date is always printed as year-month-day with zero padding,
                                ' with no time part.
                                p_WriteElementString(writer, CType(comprobante.dtTerminosFormaPago.Rows(nContador).Item("FechaVencimiento"), Date).ToString("yyyy-MM-dd"), "evdaria:PaymentDueDate", "FechaVencimiento", "C")
                            End If

                            .WriteEndElement()
                        End If
                    Next
                End If

                If bGenerarIndicadorCargos Then
                    .WriteStartElement("evdaria:RequestedMonetaryTotal")
                    .WriteStartElement("evdaria:ChargeTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' The same two-decimal formatting as the charges: for example, 100.456 is
                    ' written as "100.46".
                    p_WriteValues(writer, Math.Round(comprobante.TotalCargo, 2).ToString("#0.00"), "TotalCargo", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Writes one cac:AdditionalItemProperty without testing anything, so callers decide whether it
    ''' is needed. The NameCode carries fixed SUNAT catalogue 55 attributes.
    ''' </summary>
    Private Sub p_Genera_AdditionalItemProperty(ByRef writer As XmlTextWriter, ByVal descripcion As String, ByVal nameCode As String, ByVal valor As String, ByVal descripcionValor As String)
        With writer
            .WriteStartElement("cac:AdditionalItemProperty")
            p_WriteElementString(writer, descripcion, "cbc:Name", "Descripción", "C")
            .WriteStartElement("cbc:NameCode")
            ' The three list attributes follow WriteStartElement directly and come before the
            ' NameCode value, as the writer requires.
            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "C")
            p_WriteAtributotString(writer, "Propiedad del item", "listName", "Propiedad del item", "C")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "C")
            p_WriteValues(writer, nameCode, "NameCode", "C")
            .WriteEndElement()
            p_WriteElementString(writer, valor, "cbc:Value", descripcionValor, "C")
            .WriteEndElement()
        End With
    End Sub
    ''' <summary>
    ''' Writes one cac:TaxSubtotal: the taxable base and the tax, each with a currencyID; an
    ''' optional Percent; then TaxCategory/TaxScheme holding the catalogue-05 tax ID, its name and
    ''' its type code. Numbers are formatted by ProcesaFactura.f_transformar_decimales.
    ''' </summary>
    Private Sub p_Genera_SubTotal(ByRef writer As XmlTextWriter, ByVal id As String, ByVal name As String, ByVal typeCode As String, ByVal moneda As String, ByVal valorImpuesto As Double,
                                  ByVal cValorImpuesto As String, ByVal base As Double, ByVal cBase As String, ByVal bPorcentaje As Boolean, ByVal porcentaje As Double, ByVal cPorcentaje As String)
        ' A new ProcesaFactura instance is created on every call, only to format the three
        ' numbers.
        Dim clsProc As New ProcesaFactura
        With writer
            .WriteStartElement("cac:TaxSubtotal")
            .WriteStartElement("cbc:TaxableAmount")
            p_WriteAtributotString(writer, moneda, "currencyID", "Moneda", "M")
            p_WriteValues(writer, clsProc.f_transformar_decimales(base), "Base", cBase)
            .WriteEndElement()
            .WriteStartElement("cbc:TaxAmount")
            p_WriteAtributotString(writer, moneda, "currencyID", "Moneda", "M")
            p_WriteValues(writer, clsProc.f_transformar_decimales(valorImpuesto), "ValorImpuesto", cValorImpuesto)
            .WriteEndElement()
            ' Percent needs both the flag and a positive value. For example, bPorcentaje True with
            ' 18 writes it, but True with 0 omits it.
            If bPorcentaje = True AndAlso porcentaje > 0 Then
                p_WriteElementString(writer, clsProc.f_transformar_decimales(porcentaje), "cbc:Percent", "Porcentaje", cPorcentaje)
            End If
            .WriteStartElement("cac:TaxCategory")
            .WriteStartElement("cac:TaxScheme")
            .WriteStartElement("cbc:ID")
            p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "Codigo de tributos", "M")
            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "M")
            p_WriteValues(writer, id, "ID", "M")
            ' Closes cbc:ID, so that Name and TaxTypeCode become siblings of it inside TaxScheme.
            .WriteEndElement()
            p_WriteElementString(writer, name, "cbc:Name", "Name", "M")
            p_WriteElementString(writer, typeCode, "cbc:TaxTypeCode", "TaxTypeCode", "M")
            ' These three closes end TaxScheme, TaxCategory and TaxSubtotal, which returns the
            ' writer to where the caller had it.
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
        End With
    End Sub

End Class
