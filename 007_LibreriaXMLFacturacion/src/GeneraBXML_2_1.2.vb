' Writes optional groups of invoice data from an ENComprobante onto an XmlTextWriter that the
' caller has already opened and positioned. Most methods wrap their content in ext:UBLExtension,
' ext:ExtensionContent and one evdaria element, and close exactly the levels they opened, so the
' writer returns to the depth it had on entry. p_Genera_Prepago writes cac:PrepaidPayment elements
' instead, and p_Genera_DatosComprobante_Hospedaje writes bare evdaria:AdditionalProperty
' elements. Each method first stores its own name in the shared _strGrupo field. It then rethrows
' any failure as a new Exception whose message carries that name and the original message, so the
' caller can tell which group failed.
Imports log4net



Partial Public Class GeneraBXML_2_1

    ''' <summary>
    ''' Only the first ENAgenteCarga in the list is used, and any later entries are ignored. A null
    ''' list or an empty one writes nothing at all, so the three wrapping elements appear only when
    ''' at least one entry exists.
    ''' </summary>
    Private Sub p_Genera_AgenteCarga(ByRef writer As System.Xml.XmlTextWriter _
                                 , ByVal comprobante As ENComprobante)
        'Genera etiquetas para Agente du Carga
        _strGrupo = "p_Genera_AgenteCarga"
        Try


            With writer
                If Not comprobante.AgenteCarga Is Nothing Then
                    If comprobante.AgenteCarga.Count > 0 Then
                        .WriteStartElement("ext:UBLExtension")              'Inico bloque 
                        .WriteStartElement("ext:ExtensionContent")          'Inico bloque 
                        .WriteStartElement("evdaria:SellerSupplierParty")   'Inicio del grupo Agente de Carga
                        Dim agenteCarga As ENAgenteCarga = comprobante.AgenteCarga.Item(0)
                        ' This test is the union of the address, legal name and phone tests
                        ' below. It keeps evdaria:Party from being written with no children.
                        ' SellerSupplierParty itself is still written even when every field is
                        ' empty.
                        If agenteCarga.Ubigeo <> "" _
                            Or agenteCarga.Calle <> "" _
                            Or agenteCarga.Urbanizacion <> "" _
                            Or agenteCarga.Provincia <> "" _
                            Or agenteCarga.Departamento <> "" _
                            Or agenteCarga.Distrito <> "" _
                            Or agenteCarga.CodPais <> "" _
                            Or agenteCarga.NombreComercial <> "" _
                            Or agenteCarga.Telefono <> "" Then
                            .WriteStartElement("evdaria:Party")                     'Inicio del grupo Empresa
                            ' In Visual Basic a Nothing string compares equal to "", so unset
                            ' fields count as empty in these tests and do not open the address
                            ' group.
                            If agenteCarga.Ubigeo <> "" _
                                Or agenteCarga.Calle <> "" _
                                Or agenteCarga.Urbanizacion <> "" _
                                Or agenteCarga.Provincia <> "" _
                                Or agenteCarga.Departamento <> "" _
                                Or agenteCarga.Distrito <> "" _
                                Or agenteCarga.CodPais <> "" Then
                                ' Every p_WriteElementString call below receives its value even
                                ' when that value is empty; these lines leave it to the helper
                                ' whether an empty value still produces an element.
                                .WriteStartElement("evdaria:PostalAddress")         'Inicio del grupo Dirección
                                p_WriteElementString(writer, agenteCarga.Ubigeo, "evdaria:ID", "Codigo Ubigeo", "C")
                                p_WriteElementString(writer, agenteCarga.Calle, "evdaria:StreetName", "Direccion completa", "C")
                                p_WriteElementString(writer, agenteCarga.Urbanizacion, "evdaria:CitySubdivisionName", "Urbanización", "C")
                                p_WriteElementString(writer, agenteCarga.Provincia, "evdaria:CityName", "Provincia", "C")
                                p_WriteElementString(writer, agenteCarga.Departamento, "evdaria:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, agenteCarga.Distrito, "evdaria:District", "Distrito", "C")
                                ' Country is a nested group, so it is opened only when the country
                                ' code is present; otherwise PostalAddress is closed without it.
                                ' Example: with only Calle set, PostalAddress is written with a
                                ' StreetName child and no Country child.
                                If agenteCarga.CodPais <> "" Then
                                    .WriteStartElement("evdaria:Country")           'Inicio del grupo Pais
                                    p_WriteElementString(writer, agenteCarga.CodPais, "evdaria:IdentificationCode", "Codigo de Pais", "C")
                                    .WriteEndElement()                          'Fin del grupo Pais 
                                End If
                                .WriteEndElement()                          'Fin del grupo Direccion 
                            End If
                            If agenteCarga.NombreComercial <> "" Then
                                .WriteStartElement("evdaria:PartyLegalEntity")
                                p_WriteElementString(writer, agenteCarga.NombreComercial, "evdaria:RegistrationName", "Razon social", "C")
                                .WriteEndElement()                      'Fin del grupo nombre legal
                            End If
                            If agenteCarga.Telefono <> "" Then
                                .WriteStartElement("evdaria:Contact")
                                p_WriteElementString(writer, agenteCarga.Telefono, "evdaria:Telephone", "Telefono", "C")
                                .WriteEndElement()  'Fin Grupo Contacto
                            End If
                            ' The end calls pop the open elements in reverse order: PostalAddress
                            ' above, then Party here, then SellerSupplierParty, ExtensionContent
                            ' and UBLExtension. Any start call added or removed above needs a
                            ' matching change among these ends, or later output nests under the
                            ' wrong parent.
                            .WriteEndElement()  'Fin Party
                        End If
                        ' SellerSupplierParty, ExtensionContent and UBLExtension are closed
                        ' without a test because they were opened without one once the list had an
                        ' entry.
                        .WriteEndElement() 'End SellerSupplierParty
                        .WriteEndElement() 'End Extension
                        .WriteEndElement() 'Fin del bloque
                    End If
                End If
            End With
        Catch ex As Exception
            ' The rethrown message has the form |Grupo;<method name> Motivo;<original message>,
            ' and only the message text of the original exception is carried into it.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes evdaria:AdditionalTemplate with up to four children: TipoPlantilla, Logo, Language
    ''' and campoAImagenCode128. Each child is written only when p_ValidaNuloVacio_Cadena returns
    ''' True for its value.
    ''' </summary>
    Private Sub p_Genera_TipoPlantilla(ByRef writer As System.Xml.XmlTextWriter _
                                       , ByVal comprobante As ENComprobante)
        'Genera Tipo de Plantilla
        _strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer
                ' The empty Then branch is the skip case. When the helper returns False for all
                ' four values, no extension block is written. If any one returns True, the whole
                ' block is written. Example: with only Idioma set, AdditionalTemplate holds just
                ' evdaria:Language.
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) = False AndAlso p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) = False AndAlso p_ValidaNuloVacio_Cadena(comprobante.Idioma) = False AndAlso p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) = False Then

                Else
                    .WriteStartElement("ext:UBLExtension")              'Inico bloque
                    .WriteStartElement("ext:ExtensionContent")          'Inico bloque
                    .WriteStartElement("evdaria:AdditionalTemplate")
                    If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) = True Then
                        p_WriteElementString(writer, comprobante.TipoPlantilla.ToString(), "evdaria:TipoPlantilla", "TipoPlantilla", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) = True Then
                        p_WriteElementString(writer, comprobante.CodigoLogo, "evdaria:Logo", "Logo", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.Idioma) = True Then
                        p_WriteElementString(writer, comprobante.Idioma, "evdaria:Language", "Idioma", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) = True Then
                        p_WriteElementString(writer, comprobante.campoAImagenCode128, "evdaria:campoAImagenCode128", "Imagen128", "C")
                    End If
                    ' Closes AdditionalTemplate, ExtensionContent and UBLExtension in that order,
                    ' matching the three start calls above.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()


                End If

            End With
        Catch ex As Exception
            ' The prefix here is |Proc; while p_Genera_AgenteCarga uses |Grupo;. The rest of the
            ' message has the same shape.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one extension block for each ENPrepago entry, each holding an evdaria:Advance group.
    ''' The same Prepago list also feeds p_Genera_Prepago, which writes the cac:PrepaidPayment form
    ''' of these entries.
    ''' </summary>
    Private Sub p_Genera_prepago_anticipo(ByRef writer As System.Xml.XmlTextWriter _
                                 , ByVal comprobante As ENComprobante)
        'Genera Anticipos
        Dim proc_fact As New ProcesaFactura

        ' _strGrupo is set before the Try, so the name is in place if anything inside fails.
        ' Because the field is shared, it keeps this name after the method returns until the next
        ' generator overwrites it.
        _strGrupo = "p_Genera_Prepago_anticipo"
        Try
            If Not comprobante.Prepago Is Nothing Then
                If comprobante.Prepago.Count > 0 Then
                    ' index counts every entry, including skipped ones, so Item numbers follow
                    ' list position. Example: if the first entry is skipped and the second is
                    ' written, the second gets Item 2, and Item 1 never appears.
                    Dim index As Integer = 0
                    For Each anticipo As ENPrepago In comprobante.Prepago
                        index = index + 1
                        With writer
                            ' An entry is skipped only when all three values are absent:
                            ' p_ValidaNuloVacio returns False for Descripcion and both amounts are
                            ' zero or negative. Example: an entry with an empty Descripcion,
                            ' PrecioReal 0 and valor 50 is still written, with Item and
                            ' ValueAmount only.
                            If p_ValidaNuloVacio(anticipo.Descripcion) = False AndAlso anticipo.PrecioReal <= 0 AndAlso anticipo.valor <= 0 Then

                            Else
                                .WriteStartElement("ext:UBLExtension")              'Inico bloque
                                .WriteStartElement("ext:ExtensionContent")          'Inico bloque
                                .WriteStartElement("evdaria:Advance")
                                ' PayableAmountAdvance sits directly under Advance, before
                                ' AdvanceDetail, and is passed as the raw number with no decimal
                                ' formatting.
                                If anticipo.PrecioReal > 0 Then
                                    p_WriteElementString(writer, anticipo.PrecioReal, "evdaria:PayableAmountAdvance", "PrecioReal", "C")
                                End If
                                .WriteStartElement("evdaria:AdvanceDetail")
                                ' evdaria:Item is always written for an entry that is not skipped,
                                ' even when the detail has no description and no value.
                                p_WriteElementString(writer, index, "evdaria:Item", "Item", "M")
                                If p_ValidaNuloVacio(anticipo.Descripcion) Then
                                    p_WriteElementString(writer, anticipo.Descripcion, "evdaria:description", "Descripcion", "C")
                                End If
                                If anticipo.valor > 0 Then
                                    ' valor goes through ProcesaFactura.f_transformar_decimales
                                    ' before it is written, unlike PrecioReal above. One
                                    ' ProcesaFactura instance is created per call and reused for
                                    ' every entry.
                                    p_WriteElementString(writer, proc_fact.f_transformar_decimales(anticipo.valor), "evdaria:ValueAmount", "valor", "M")
                                End If

                                ' Four end calls close AdvanceDetail, Advance, ExtensionContent
                                ' and UBLExtension, one for each start call in this branch.
                                .WriteEndElement()  'Fin advanceDetail
                                .WriteEndElement() 'Fin Advance
                                .WriteEndElement()  'Fin ExtensionContent
                                .WriteEndElement()  'Fin del bloque
                            End If
                        End With
                    Next
                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PrepaidPayment for each ENPrepago with no skip test, so every entry appears
    ''' even when all its fields are unset. A null list writes nothing, and so does an empty list,
    ''' because the loop does not run.
    ''' </summary>
    Private Sub p_Genera_Prepago(ByRef writer As System.Xml.XmlTextWriter _
                                 , ByVal comprobante As ENComprobante, empresa As ENEmpresa)
        'Genera Pagos Anticipados
        Dim proc_fact As New ProcesaFactura
        _strGrupo = "p_Genera_Prepago"
        Try
            With writer
                If Not comprobante.Prepago Is Nothing Then
                    ' idCampo numbers the written payments from 1 in list order and is incremented
                    ' after each ID is written, so entries get 1, 2, 3 with no gaps. The Item
                    ' numbers in p_Genera_prepago_anticipo, built from the same list, can skip
                    ' values.
                    Dim idCampo As Integer = 1
                    For Each anticipo As ENPrepago In comprobante.Prepago
                        .WriteStartElement("cac:PrepaidPayment")  'Inicio prepayment
                        .WriteStartElement("cbc:ID")
                        ' The attribute calls come before p_WriteValues because an XmlTextWriter
                        ' accepts attributes only while the start tag is still open, before any
                        ' content is written.
                        p_WriteAtributotString(writer, "Anticipo", "schemeName", "Anticipo", "M")
                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                        p_WriteValues(writer, idCampo, "Codigo", "M")
                        .WriteEndElement()  'Fin Cbc
                        idCampo = idCampo + 1
                        ' A zero amount still produces PaidAmount with 0.00, and only a negative
                        ' amount leaves it out. The amount is rounded to two decimals and
                        ' formatted with #0.00, so 1234.5 becomes 1234.50 and 0.5 becomes 0.50,
                        ' with no thousands separator. The decimal separator comes from the
                        ' current culture.
                        If anticipo.Monto >= 0 Then
                            .WriteStartElement("cbc:PaidAmount")  'Inicio paidAmount
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, Math.Round(anticipo.Monto, 2).ToString("#0.00"), "Monto", "M")
                            .WriteEndElement()  'Fin PaidAmount 
                        End If
                        ' An unset Date formats as 0001-01-01, so comparing the formatted text
                        ' skips dates that were never assigned. When the date is set, the same
                        ' text is written as the value.
                        If anticipo.FechaRecepcion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            p_WriteElementString(writer, anticipo.FechaRecepcion.ToString("yyyy-MM-dd"), "cbc:ReceivedDate", "FechaRecepcion", "C")
                        End If
                        If anticipo.FechaPago.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            p_WriteElementString(writer, anticipo.FechaPago.ToString("yyyy-MM-dd"), "cbc:PaidDate", "FechaPago", "C")
                        End If

                        ' HoraPago is tested only for Nothing, so an empty string still reaches
                        ' the helper, unlike the "" tests used elsewhere in this class.
                        If Not anticipo.HoraPago Is Nothing Then
                            p_WriteElementString(writer, anticipo.HoraPago, "cbc:PaidTime", "HoraPago", "C")
                        End If
                        ' Closes PrepaidPayment. cbc:ID and PaidAmount were closed as they were
                        ' written, so one end call is enough here.
                        .WriteEndElement()  'Fin Prepayment
                    Next
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Always writes the DocumentAlias block, even when none of its fields has a value, which
    ''' leaves an empty evdaria:DocumentAlias. The other extension writers test their values before
    ''' opening the block.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As System.Xml.XmlTextWriter _
                                       , ByVal comprobante As ENComprobante)
        'Genera Alias
        _strGrupo = "p_Genera_AliasCliente"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")              'Inico bloque 
                .WriteStartElement("ext:ExtensionContent")          'Inico bloque 
                .WriteStartElement("evdaria:DocumentAlias")
                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) = True Then
                    p_WriteElementString(writer, comprobante.ComprobanteAlias, "evdaria:Alias", "Alias", "c")
                End If
                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) = True Then
                    p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "evdaria:IdentificadorInterno", "IdcomprobanteCliente", "c")
                End If
                ' CasoNegocio is checked for Nothing before its two codes are read, so a missing
                ' business case writes neither code instead of throwing.
                If Not comprobante.CasoNegocio Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) = True Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "evdaria:CodigoAfectacion", "CodigoAfectacion", "c")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) = True Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "evdaria:CodigoCaso", "CodigoCaso", "c")
                    End If
                End If
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a single evdaria:PaymentMeans inside its own extension block, and only when TipoPago
    ''' passes p_ValidaNuloVacio_Cadena. Otherwise nothing is written.
    ''' </summary>
    Private Sub p_Genera_TipoPago(ByRef writer As System.Xml.XmlTextWriter _
                                       , ByVal comprobante As ENComprobante)
        'Genera El Tipo de Pago
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPago) = True Then
                    .WriteStartElement("ext:UBLExtension")              'Inico bloque 
                    .WriteStartElement("ext:ExtensionContent")          'Inico bloque 
                    .WriteStartElement("evdaria:AdditionalPaymentMeans")
                    p_WriteElementString(writer, comprobante.TipoPago.ToString(), "evdaria:PaymentMeans", "TipoPago", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other generators, this one opens no UBLExtension. Each evdaria:AdditionalProperty
    ''' becomes a child of whatever element is open on the writer when it is called.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Hospedaje(ByRef writer As System.Xml.XmlTextWriter _
                                     , ByVal comprobante As ENComprobante)
        'Genera Las etiquetas de Comprobante
        _strGrupo = "p_Genera_DatosComprobante_Hospedaje"
        Try

            ' Exit Sub inside the Try returns without writing anything when there is no Hospedaje
            ' data.
            If comprobante.Hospedaje Is Nothing Then
                Exit Sub
            End If
            With writer

                ' Each field becomes its own AdditionalProperty holding a fixed evdaria:ID code
                ' and an evdaria:Value. The codes run from 4000 to 4009 in the order the fields
                ' are tested, so the ID gives a property its meaning, not its position. Fields
                ' without a value are skipped, which leaves gaps in the sequence.
                If comprobante.Hospedaje.PaisPasaporte <> "" Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4000", "evdaria:ID", "CodigoPaisPasaporte", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisPasaporte, "evdaria:Value", "ValorPaisPasaporte", "M")
                    .WriteEndElement()     'Fin Propiedad Hostapedaje
                End If
                If comprobante.Hospedaje.PaisResidencia <> "" Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4001", "evdaria:ID", "CodigoPaisResidencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisResidencia, "evdaria:Value", "ValorPaisResidencia", "M")
                    .WriteEndElement()     'Fin Propiedad Hospedaje
                End If
                ' An unset Date holds 0001-01-01, so that value means no date was given. The
                ' value itself is always written as yyyy-MM-dd.
                If comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4002", "evdaria:ID", "CodigoFechaIngresoPais", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd"), "evdaria:Value", "ValorFechaIngresoPais", "M")
                    .WriteEndElement()     'Fin Propiedad Hospedaje
                End If
                If comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4003", "evdaria:ID", "CodigoFechaIngresoHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd"), "evdaria:Value", "ValorFechaIngresoHospedaje", "M")
                    .WriteEndElement()     'Fin Propiedad Hospedaje
                End If
                If comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4004", "evdaria:ID", "CodigoFechaSalidaHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd"), "evdaria:Value", "ValorFechaSalidaHospedaje", "M")
                    .WriteEndElement()     'Fin Propiedad Hospedaje
                End If
                ' DiasPermanencia must be positive, and zero or a negative count writes nothing.
                ' The number is handed to the helper unformatted.
                If comprobante.Hospedaje.DiasPermanencia > 0 Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4005", "evdaria:ID", "CodigoDiasPermanencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.DiasPermanencia, "evdaria:Value", "ValorDiasPermanencia", "M")
                    .WriteEndElement()     'Fin Propiedad Hospedaje
                End If
                If comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                    p_WriteElementString(writer, "4006", "evdaria:ID", "CodigoFechaConsumo", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd"), "evdaria:Value", "FechaConsumo", "M")
                    .WriteEndElement()     'Fin Propiedad Hospedaje
                End If
                ' The three fields with codes 4007 to 4009 come from PaqueteTuristico and are
                ' written only when that object exists. Each one also needs its own non-empty
                ' text.
                If Not comprobante.Hospedaje.PaqueteTuristico Is Nothing Then
                    If comprobante.Hospedaje.PaqueteTuristico.NombreApellido <> "" Then
                        .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                        p_WriteElementString(writer, "4007", "evdaria:ID", "CodigoNombreApellido", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NombreApellido, "evdaria:Value", "NombreApellido", "M")
                        .WriteEndElement()     'Fin Propiedad Hospedaje
                    End If
                    If comprobante.Hospedaje.PaqueteTuristico.TipoDocumento <> "" Then
                        .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                        p_WriteElementString(writer, "4008", "evdaria:ID", "CodigoTipoDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.TipoDocumento, "evdaria:Value", "TipoDocumento", "M")
                        .WriteEndElement()     'Fin Propiedad Hospedaje
                    End If
                    If comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento <> "" Then
                        .WriteStartElement("evdaria:AdditionalProperty")    'InicioPropiedadHostapedaje
                        p_WriteElementString(writer, "4009", "evdaria:ID", "CodigoNumeroDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento, "evdaria:Value", "NumeroDocumento", "M")
                        .WriteEndElement()     'Fin Propiedad Hospedaje
                    End If
                End If
            End With
        Catch ex As Exception
            ' A failure while writing any field is rethrown with the |Grupo; prefix and this
            ' method's name. Properties written before the failure stay on the writer, because
            ' nothing here undoes them.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
End Class
