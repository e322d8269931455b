' Writes optional extension blocks of an electronic invoice XML straight into a caller-supplied
' XmlTextWriter: detraction data with additional properties, a SUNAT embedded despatch group, and
' additional monetary totals. Each method reads parts of an ENComprobante and its related lists,
' skips whatever is Nothing, empty or rejected by the ModUtil checks, and writes
' evdaria:AdditionalMonetaryTotal or evdaria:AdditionalProperty elements as ID/value pairs. The
' caller must already have opened the enclosing element. Every start element is closed in the same
' branch, so on normal return the writer is back at the depth it had on entry. The shared
' _strGrupo field labels the step that was running when an error is rewrapped.
Imports System.Xml


Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Security.Cryptography
Imports Libreria.Comun.Firma.Facturacion

Partial Public Class GeneraXML_2_1

#Region "Generacion de Documentos XML 2.1"

#Region "Documentos Comunes"
    ''' <summary>
    ''' Writes, in a fixed order, all detraction groups (referential value, hydrobiological
    ''' resources, goods transport), then supplier properties and mining-trade properties taken from
    ''' the comprobante. The supplier and trade sections sit outside the detraction null check, so
    ''' they are still written when detracciones is Nothing or empty. The comprobante supplies the
    ''' currency for amounts.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter, ByVal detracciones As List(Of ENDetraccion), ByVal comprobante As ENComprobante)
        ' Sets the shared label first, so a failure anywhere below is reported under this method's
        ' name.
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"
        Try
            ' A Nothing or empty detraction list skips only the detraction groups; execution goes
            ' on to the supplier section.
            If IsNothing(detracciones) = False Then
                If detracciones.Count > 0 Then
                    For Each detraccion As ENDetraccion In detracciones
                        With writer
                            ' Resets to False for each detraction, so the ID element is written
                            ' once for the single referential entry handled below.
                            Dim blnVariosDato As Boolean = False
                            ' Set to True here and never changed, so the referential-value block
                            ' runs for every detraction.
                            Dim flagValorRef As Boolean = True

                            '********************* Valor Referencial *********************
                            If flagValorRef Then
                                Dim _ListaValoresREf As New List(Of ENValorReferencial)
                                If IsNothing(detraccion.ValorReferencial) = False Then
                                    ' Keeps only entries that pass the code check and have a
                                    ' strictly positive value. For example, entries with values 0
                                    ' and 250 leave just the 250 entry; a negative value is
                                    ' dropped as well.
                                    _ListaValoresREf = detraccion.ValorReferencial.Where(Function(eValor) ModUtil.p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList
                                End If

                                ' The wrapper element is opened only when the filtered list has at
                                ' least one entry, so no empty AdditionalMonetaryTotal is written.
                                If _ListaValoresREf.Count > 0 Then ' Detraccion, 4.ValorReferencial (Opcional)
                                    .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                                    If Not IsNothing(detraccion.ValorReferencial) Then
                                        If detraccion.ValorReferencial.Count >= 1 Then
                                            ' Only the first entry of the filtered list above is
                                            ' written.
                                            With _ListaValoresREf(0)
                                                If Not blnVariosDato Then
                                                    ModUtil.p_WriteElementString(writer, .Codigo, "evdaria:ID", "CodigoMontoDetraccion", "M")
                                                    blnVariosDato = True
                                                End If

                                                ' The amount sits inside ReferenceAmount with the
                                                ' comprobante currency as its currencyID attribute,
                                                ' written before the text value as the writer
                                                ' requires.
                                                writer.WriteStartElement("evdaria:ReferenceAmount") ' Detraccion, 4.Valor Referencial, 1. MontoTotal (Obligatorio)
                                                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                                ' Rounds to two decimals and always prints two
                                                ' decimal places with at least one integer digit.
                                                ' For example, 150.456 becomes "150.46" and 0.5
                                                ' becomes "0.50".
                                                ModUtil.p_WriteValues(writer, Math.Round(.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                                                writer.WriteEndElement()

                                            End With
                                        End If
                                    End If
                                    ' Closes the AdditionalMonetaryTotal opened above, inside the
                                    ' same If, which keeps the writer's element stack balanced.
                                    .WriteEndElement()
                                End If
                            End If

                            '******* Grupo de Recursos Hidrobiologicos *******
                            If Not IsNothing(detraccion.RecursosHidrobiologicos) AndAlso detraccion.RecursosHidrobiologicos.Count >= 1 Then
                                ' Counts resources so that the loop can stop after the first one.
                                Dim i As Integer = 0
                                For Each recurso In detraccion.RecursosHidrobiologicos
                                    i += 1

                                    ' Each sub-list may hold several entries; each entry becomes
                                    ' its own ID/Value property, so a code can repeat in the
                                    ' output.
                                    If Not IsNothing(recurso.RecursosHidrobiologicos_Nombre) AndAlso recurso.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                        For Each nombre In recurso.RecursosHidrobiologicos_Nombre
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, nombre.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                            ModUtil.p_WriteElementString(writer, nombre.Nombre, "evdaria:Value", "NombreRecursosHidrobiologicos_Nombre", "M")
                                            .WriteEndElement()
                                        Next
                                    End If
                                    If Not IsNothing(recurso.RecursosHidrobiologicos_Descripcion) AndAlso recurso.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                        For Each recurso_desc In recurso.RecursosHidrobiologicos_Descripcion
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, recurso_desc.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_Descripcion", "M")
                                            ModUtil.p_WriteElementString(writer, recurso_desc.Descripcion, "evdaria:Value", "DescripcionRecursosHidrobiologicos_Descripcion", "M")
                                            .WriteEndElement()

                                        Next
                                    End If
                                    If Not IsNothing(recurso.RecursosHidrobiologicos_LugarDescarga) AndAlso recurso.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                        For Each recurso_GarDescargaLugar In recurso.RecursosHidrobiologicos_LugarDescarga
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, recurso_GarDescargaLugar.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_LugarDescarga", "M")
                                            ModUtil.p_WriteElementString(writer, recurso_GarDescargaLugar.LugarDescarga, "evdaria:Value", "LugarRecursosHidrobiologicos_LugarDescarga", "M")
                                            .WriteEndElement()
                                        Next
                                    End If
                                    If Not IsNothing(recurso.RecursosHidrobiologicos_FechaDescarga) AndAlso recurso.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                        For Each recurso_FechaDescarga In recurso.RecursosHidrobiologicos_FechaDescarga
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, recurso_FechaDescarga.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_FechaDescarga", "M")
                                            ' The date is written as text in year-month-day form
                                            ' with hyphens and no time part.
                                            ModUtil.p_WriteElementString(writer, recurso_FechaDescarga.FechaDescarga.ToString("yyyy-MM-dd"), "evdaria:Value", "LugarRecursosHidrobiologicos_FechaDescarga", "M")
                                            .WriteEndElement()
                                        Next
                                    End If

                                    ' Because i is 1 after the first pass, the loop always ends
                                    ' after the first resource, and any further resources in the
                                    ' list are never written.
                                    If i = 1 Then
                                        Exit For
                                    End If
                                Next
                            End If

                            '************* Detalle Transporte   *************
                            If IsNothing(detraccion.TransporteBienes) = False Then
                                If detraccion.TransporteBienes.Count > 0 Then
                                    ' Each transport item produces up to five properties with
                                    ' fixed IDs 3006 to 3010. Several items therefore produce
                                    ' repeated IDs, one set for each item, in list order.
                                    For Each itemTrans As ENTransporteBienes In detraccion.TransporteBienes

                                        ' A property is written only when
                                        ' ModUtil.p_ValidaNuloVacio_Cadena accepts the value. A
                                        ' rejected field leaves no element at all.
                                        If ModUtil.p_ValidaNuloVacio_Cadena(itemTrans.NumeroMTC) = True Then
                                            'Numero de MTC para el transporte de Bienes
                                            writer.WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3006", "evdaria:ID", "NumeroMTC", "M")
                                            ModUtil.p_WriteElementString(writer, itemTrans.NumeroMTC, "evdaria:Value", "NumeroMTC", "M")
                                            writer.WriteEndElement()
                                        End If

                                        If ModUtil.p_ValidaNuloVacio_Cadena(itemTrans.ConfiguracionVehicular) = True Then
                                            'Configuracion vehicular
                                            writer.WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3007", "evdaria:ID", "ConfiguracionVehicular", "M")
                                            ModUtil.p_WriteElementString(writer, itemTrans.ConfiguracionVehicular, "evdaria:Value", "ConfiguracionVehicular", "M")
                                            writer.WriteEndElement()
                                        End If

                                        If ModUtil.p_ValidaNuloVacio_Cadena(itemTrans.PuntoOrigen) = True Then
                                            'Punto de Origen
                                            writer.WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3008", "evdaria:ID", "PuntoOrigen", "M")
                                            ModUtil.p_WriteElementString(writer, itemTrans.PuntoOrigen, "evdaria:Value", "PuntoOrigen", "M")
                                            writer.WriteEndElement()
                                        End If

                                        If ModUtil.p_ValidaNuloVacio_Cadena(itemTrans.PuntoDestino) = True Then
                                            'Punto de Destino
                                            writer.WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3009", "evdaria:ID", "PuntoDestino", "M")
                                            ModUtil.p_WriteElementString(writer, itemTrans.PuntoDestino, "evdaria:Value", "PuntoDestino", "M")
                                            writer.WriteEndElement()
                                        End If

                                        ' Only a strictly positive referential value is written.
                                        ' Zero or a negative value omits property 3010.
                                        If itemTrans.ValorReferencial > 0 Then
                                            'Valor Referencial presuntivo
                                            Dim eProcFact As ProcesaFactura = New ProcesaFactura()
                                            writer.WriteStartElement("evdaria:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3010", "evdaria:ID", "ValorReferencial", "M")
                                            ModUtil.p_WriteElementString(writer, eProcFact.f_transformar_decimales(itemTrans.ValorReferencial), "evdaria:Value", "ValorReferencial", "M")
                                            writer.WriteEndElement()
                                        End If
                                    Next
                                End If
                            End If


                        End With
                    Next
                End If
            End If

            ' Runs whether or not any detraction data was written. Each supplier item adds
            ' properties 5000 to 5003 for the fields the string check accepts.
            If Not IsNothing(comprobante.Proveedor) Then
                If comprobante.Proveedor.Count > 0 Then
                    For Each itemProverdor In comprobante.Proveedor
                        With writer
                            ' The extra parentheses around the argument have no effect; the check
                            ' behaves like the ones that follow.
                            If ModUtil.p_ValidaNuloVacio_Cadena((itemProverdor.NumeroExpediente)) = True Then
                                'Proverdor, 1.NumeroExpediente (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "5000", "evdaria:ID", "NumeroExpediente", "M")
                                ModUtil.p_WriteElementString(writer, itemProverdor.NumeroExpediente, "evdaria:Value", "NumeroExpediente", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemProverdor.CodigoUnidadEjecutora) Then
                                'Proverdor, 1.Codigo UnidadEjecutora (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "5001", "evdaria:ID", "CodigoUnidadEjecutora", "M")
                                ModUtil.p_WriteElementString(writer, itemProverdor.CodigoUnidadEjecutora, "evdaria:Value", "CodigoUnidadEjecutora", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemProverdor.NumeroProcesoSeleccion) Then
                                'Proverdor, 1.NumeroProcSeleccion  (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "5002", "evdaria:ID", "NumeroProcesoSeleccion", "M")
                                ModUtil.p_WriteElementString(writer, itemProverdor.NumeroProcesoSeleccion, "evdaria:Value", "NumeroProcesoSeleccion", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemProverdor.NumeroContrato) Then
                                'Proverdor, 1.NumeroContrato (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "5003", "evdaria:ID", "NumeroContrato", "M")
                                ModUtil.p_WriteElementString(writer, itemProverdor.NumeroContrato, "evdaria:Value", "NumeroContrato", "M")
                                .WriteEndElement()
                            End If

                        End With
                    Next
                End If
            End If

            ' Each trade item adds properties 6000 to 6004 for the fields the string check
            ' accepts. Several items repeat the same IDs in list order.
            If Not IsNothing(comprobante.Comercializacion) Then
                If comprobante.Comercializacion.Count > 0 Then
                    For Each itemComer In comprobante.Comercializacion
                        With writer
                            If ModUtil.p_ValidaNuloVacio_Cadena(itemComer.CodigoConcesionMinera) Then
                                'Comercializacion, 1.CodigoConcesionMinera (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "6000", "evdaria:ID", "CodigoConcesionMinera", "M")
                                ModUtil.p_WriteElementString(writer, itemComer.CodigoConcesionMinera, "evdaria:Value", "CodigoConcesionMinera", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemComer.NroDeclaracionCompromiso) Then
                                'Comercializacion, 1.NroDeclaracionCompromiso (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "6001", "evdaria:ID", "NroDeclaracionCompromiso", "M")
                                ModUtil.p_WriteElementString(writer, itemComer.NroDeclaracionCompromiso, "evdaria:Value", "NroDeclaracionCompromiso", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemComer.NroRegistroEspecial) Then
                                'Comercializacion, 1.NroRegistroEspecial (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "6002", "evdaria:ID", "NroRegistroEspecial", "M")
                                ModUtil.p_WriteElementString(writer, itemComer.NroRegistroEspecial, "evdaria:Value", "NroRegistroEspecial", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemComer.NroResolucionAutoriza) Then
                                'Comercializacion, 1.NroResolucionAutoriza (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "6003", "evdaria:ID", "NroResolucionAutoriza", "M")
                                ModUtil.p_WriteElementString(writer, itemComer.NroResolucionAutoriza, "evdaria:Value", "NroResolucionAutoriza", "M")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(itemComer.LeyMineral) Then
                                'Comercializacion, 1.LeyMineral (Opcional)
                                .WriteStartElement("evdaria:AdditionalProperty")
                                ModUtil.p_WriteElementString(writer, "6004", "evdaria:ID", "LeyMineral", "M")
                                ModUtil.p_WriteElementString(writer, itemComer.LeyMineral, "evdaria:Value", "LeyMineral", "M")
                                .WriteEndElement()
                            End If
                        End With
                    Next
                End If
            End If

        Catch ex As Exception
            ' Rewraps any failure as a new Exception whose message starts with "|Proc;", then the
            ' current _strGrupo label, then " Motivo;" and the original message. Only the message
            ' text is carried over. Elements already opened stay open on the writer.
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the SUNATEmbededDespatchAdvice group from comprobante.InformacionGuia when a licence
    ''' number or a vehicle brand is present. The list parameter is not read here.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(ByRef writer As XmlTextWriter, ByVal listaComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales), ByVal comprobante As ENComprobante)
        ' Labels errors with this name, which is then immediately overwritten by the more specific
        ' sub-group label below.
        _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales"

        Try

            '1. Grupo de SUNAT (Opcional)
            _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales_InformacionGuia"

            ' With no guide information, nothing at all is written.
            If IsNothing(comprobante.InformacionGuia) = False Then
                With writer
                    'Definir si continua el grupo
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) = True OrElse _
                       ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) = True Then

                        ' Reached only when at least one of the two fields passes the check, so
                        ' the group element is never written empty.
                        .WriteStartElement("evdaria:SUNATEmbededDespatchAdvice")


                        ' The licence is written three levels deep, DriverParty, Party,
                        ' PartyIdentification, so three matching WriteEndElement calls follow.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) = True Then
                            .WriteStartElement("evdaria:DriverParty")
                            .WriteStartElement("evdaria:Party")
                            .WriteStartElement("evdaria:PartyIdentification")
                            ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.NroLicencia, "evdaria:ID", "Licencia", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        ' The brand goes inside SUNATRoadTransport. Its last argument is "C" where
                        ' the licence passes "M", the only such difference in this group.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) = True Then
                            .WriteStartElement("evdaria:SUNATRoadTransport")
                            ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoMarca, "evdaria:BrandName", "Marca", "C")
                            .WriteEndElement()
                        End If
                        ' Closes SUNATEmbededDespatchAdvice inside the same condition that opened
                        ' it.
                        .WriteEndElement()
                    End If

                End With
            End If

        Catch ex As Exception
            ' Uses the "|Grupo;" prefix where the other two methods use "|Proc;". The text after
            ' it is the current _strGrupo label and the original message.
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes monetary totals in this order: taxed total (ID 1001), free total (ID 1004), generic
    ''' additional amounts from the list, then perception amounts (ID 2001). The list must not be
    ''' Nothing; if it is, the For Each throws and the Catch rewraps the exception.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter, ByVal listaComprobanteMontosAdicionales As List(Of ENComprobanteMontosAdicionales), ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"

        Try
            '1.1 Montos Total de Facturas
            If Not IsNothing(comprobante.MontosTotales) Then
                ' The taxed and free totals are each checked separately for Nothing, so either one
                ' can appear without the other.
                If Not IsNothing(comprobante.MontosTotales.Gravado) Then
                    'Gravado
                    If comprobante.MontosTotales.Gravado.Total >= 0 Then
                        With writer
                            .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                            ' The fixed ID 1001 is passed both as the value and as the label
                            ' argument of the helper.
                            ModUtil.p_WriteElementString(writer, "1001", "evdaria:ID", "1001", "M")

                            .WriteStartElement("evdaria:PayableAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")        '1. Moneda (Obligatorio)
                            ModUtil.p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.Total, 2).ToString("#0.00"), "MontoTotal", "M")    '2. MontoTotal (Obligatorio)
                            .WriteEndElement()

                            .WriteEndElement()
                        End With
                    End If
                End If

                'GRATUITO
                If Not IsNothing(comprobante.MontosTotales.Gratuito) Then
                    ' Same rules as the taxed total: zero is written and negative is skipped, this
                    ' time under the fixed ID 1004.
                    If comprobante.MontosTotales.Gratuito.Total >= 0 Then
                        With writer
                            .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                            ModUtil.p_WriteElementString(writer, "1004", "evdaria:ID", "1004", "M")

                            .WriteStartElement("evdaria:PayableAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")        '1. Moneda (Obligatorio)
                            ModUtil.p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gratuito.Total, 2).ToString("#0.00"), "MontoTotal", "M")    '2. MontoTotal (Obligatorio)
                            .WriteEndElement()

                            .WriteEndElement()
                        End With
                    End If
                End If
            End If

            '1. Montos Adicionales
            Dim FlagPercepcionAdicional As Boolean

            ' Each entry in the list is handled independently. Its AdditionalMonetaryTotal may
            ' hold ReferenceAmount, PayableAmount and TotalAmount, in that order, depending on
            ' which values qualify.
            For Each eMontoAdic As ENComprobanteMontosAdicionales In listaComprobanteMontosAdicionales
                With writer
                    ' Skips entries whose code fails the check or is one of the listed codes.
                    ' Codes 1001 and 1004 are already written from MontosTotales above, and 2001
                    ' is written from the perception list below, so excluding them keeps those IDs
                    ' from being written twice. The operator And evaluates every comparison; it
                    ' does not short-circuit.
                    If (ModUtil.p_ValidaNuloVacio(eMontoAdic.Codigo) And eMontoAdic.Codigo <> "2003" And eMontoAdic.Codigo <> "1001" And _
                        eMontoAdic.Codigo <> "1002" And eMontoAdic.Codigo <> "1003" And _
                        eMontoAdic.Codigo <> "1004" And eMontoAdic.Codigo <> "2001" And eMontoAdic.Codigo <> "3001" And eMontoAdic.Codigo <> "1005") Then
                        .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                        ModUtil.p_WriteElementString(writer, eMontoAdic.Codigo, "evdaria:ID", "Codigo", "M")

                        ' Val turns BasePercepcion into a number only for this test. Zero, a
                        ' negative value or non-numeric text skips the element.
                        If Val(eMontoAdic.BasePercepcion) > 0 Then
                            .WriteStartElement("evdaria:ReferenceAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")        '1. Moneda (Obligatorio)
                            ' Unlike the other amounts, the base is written through CStr with no
                            ' rounding or fixed format, so 100.5 is written as "100.5", not
                            ' "100.50".
                            ModUtil.p_WriteValues(writer, CStr(eMontoAdic.BasePercepcion), "BasePercepcion", "C")    '2. Monto Base Percepcion (Opcional)
                            .WriteEndElement()
                        End If

                        ' Zero is written; only a negative total omits PayableAmount. An entry
                        ' that qualifies by code can therefore close with only its ID inside.
                        If eMontoAdic.MontoTotal >= 0 Then
                            .WriteStartElement("evdaria:PayableAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")        '1. Moneda (Obligatorio)
                            ModUtil.p_WriteValues(writer, Math.Round(eMontoAdic.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "M")    '2. MontoTotal (Obligatorio)
                            .WriteEndElement()
                        End If

                        ' Only a perception amount whose Val result is positive adds TotalAmount,
                        ' rounded and formatted like the other amounts.
                        If Val(eMontoAdic.MontoPercepcion) > 0 Then
                            .WriteStartElement("evdaria:TotalAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")        '1. Moneda (Obligatorio)
                            ModUtil.p_WriteValues(writer, Math.Round(eMontoAdic.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")    '2. MontoPercepcion (Obligatorio)
                            .WriteEndElement()
                        End If
                        .WriteEndElement()
                    End If

                End With
            Next

            ' A Nothing perception list skips this section. An empty list, or one where every
            ' entry is negative, writes nothing either.
            If Not IsNothing(comprobante.ComprobanteMontosAdicionalesPercepcion) Then

                FlagPercepcionAdicional = True
                Dim ListMontosAdi As New List(Of ENComprobanteMontosAdicionalesPercepcion)
                ' Keeps entries with MontoTotal >= 0. For example, totals of -5, 0 and 12.3 keep
                ' the last two, which are written as "0.00" and "12.30".
                ListMontosAdi = comprobante.ComprobanteMontosAdicionalesPercepcion.Where(Function(ePar) ePar.MontoTotal >= 0).ToList
                If ListMontosAdi.Count > 0 Then
                    ' The flag ends up False exactly when the filtered list has entries, which is
                    ' the only case in which the loop below writes anything.
                    FlagPercepcionAdicional = False
                End If

                If Not FlagPercepcionAdicional Then
                    With writer
                        For Each eMontoAdic As ENComprobanteMontosAdicionalesPercepcion In ListMontosAdi
                            .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                            ' Every kept perception entry gets its own AdditionalMonetaryTotal
                            ' with the fixed ID 2001, so several entries repeat that ID.
                            ModUtil.p_WriteElementString(writer, "2001", "evdaria:ID", "Codigo", "M")

                            .WriteStartElement("evdaria:TotalAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")        '1. Moneda (Obligatorio)
                            ModUtil.p_WriteValues(writer, Math.Round(eMontoAdic.MontoTotal, 2).ToString("#0.00"), "MontoPercepcion", "M")    '2. MontoPercepcion (Obligatorio)
                            .WriteEndElement()

                            .WriteEndElement()
                        Next

                    End With
                End If


            End If

        Catch ex As Exception
            ' Rewraps any failure with the "|Proc;" prefix, the current label and the original
            ' message. Any elements left open at the point of failure stay open.
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub
#End Region

#End Region

End Class
