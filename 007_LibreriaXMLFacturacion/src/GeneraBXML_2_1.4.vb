' Builds the optional UBL cac:Delivery block of an electronic invoice from an ENComprobante and
' writes it straight into the caller's XmlTextWriter. p_Genera_ConsignatarioRemitente first checks
' the delivery addresses, the Remitente list, InformacionGuia and Incoterm to decide whether the
' block is needed at all. It then writes, in UBL order, one delivery location, one cac:Despatch
' per Remitente entry, and a cac:Shipment built from InformacionGuia with its stage, carrier,
' vehicles, drivers, arrival point and origin point. Each element is opened and closed inside the
' same branch, so the nesting stays balanced whichever fields are present. Field values go through
' ModUtil helpers, and any failure is rethrown tagged with the name held in _strGrupo.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports log4net
Imports System.Xml.Schema
Imports ProyPruebaFirma_v1.XMLValidation 
Imports System.Runtime.InteropServices

Partial Public Class GeneraBXML_2_1

#Region "Consignatario_Remitente"
    ''' <summary>
    ''' Elements land at the writer's current position, so the caller must already have the parent
    ''' element open. When none of the source data is present, nothing at all is written. writer is
    ''' passed ByRef but is never reassigned here; it is only written to.
    ''' </summary>
    Private Sub p_Genera_ConsignatarioRemitente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is a field of the class, not a local, and is set first so the Catch at the end
        ' can put this method's name into the rethrown message.
        _strGrupo = "p_Genera_ConsignatarioRemitente"
        'OPCIONALES ---------------------------------------------------------------

        Dim NoHayDatos As Boolean = False

        ' Remitente counts only when it is non-null and holds at least one entry. A non-null but
        ' empty list leaves the flag unchanged, and Count is read only after the null test.
        If Not (comprobante.Remitente Is Nothing) Then
            If comprobante.Remitente.Count > 0 Then
                NoHayDatos = True
            End If

        End If

        ' direcciones starts as Nothing when the source list is Nothing and as an empty list
        ' otherwise, which is why the Count test further down still needs its own null check.
        Dim direcciones = If(comprobante.DireccionEntregaBienServicio Is Nothing, Nothing, New List(Of ENDireccionEntregaBienServicio))
        If Not comprobante.DireccionEntregaBienServicio Is Nothing Then
            ' Keeps only the addresses for which the ModUtil check passes on at least one of the
            ' seven fields. The Urbanizacion test sits outside the inner parentheses, but it is
            ' joined by OrElse, so the result is the same as a plain seven-way OR. An entry whose
            ' seven fields all fail is dropped and does not help open cac:Delivery.
            direcciones = comprobante.DireccionEntregaBienServicio.Where(Function(ePar) (ModUtil.p_ValidaNuloVacio(ePar.Calle) OrElse ModUtil.p_ValidaNuloVacio(ePar.CodDistrito) OrElse ModUtil.p_ValidaNuloVacio(ePar.CodPais) OrElse ModUtil.p_ValidaNuloVacio(ePar.Departamento) OrElse ModUtil.p_ValidaNuloVacio(ePar.Distrito) OrElse ModUtil.p_ValidaNuloVacio(ePar.Provincia)) OrElse ModUtil.p_ValidaNuloVacio(ePar.Urbanizacion)).ToList
        End If
        If Not direcciones Is Nothing Then
            If direcciones.Count > 0 Then
                NoHayDatos = True
            End If
        End If

        ' Any non-null InformacionGuia opens the block even when none of its fields hold data. In
        ' that case cac:Shipment is still written, holding whatever children pass their own
        ' checks.
        If Not (comprobante.InformacionGuia Is Nothing) Then
            NoHayDatos = True
        End If
        ' InformacionIncoterms
        If Not comprobante.Incoterm Is Nothing Then
            NoHayDatos = True
        End If

        ' Every write to the XML happens inside the Try. If an exception is thrown part-way
        ' through, elements are left open on the writer, so the caller has to discard the partial
        ' output instead of going on writing.
        Try
            If NoHayDatos Then
                With writer
                    ' The outer cac:Delivery holds DeliveryLocation, then every Despatch, then
                    ' Shipment. This is the order the UBL delivery type lists those children in,
                    ' so the three sections must not be reordered.
                    .WriteStartElement("cac:Delivery")
                    If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                        ' Runs the same filter as direcciones above. Here the source is already
                        ' known to be non-null, so direcciones2 is always a list and the Count
                        ' test below cannot meet Nothing.
                        Dim direcciones2 = If(comprobante.DireccionEntregaBienServicio Is Nothing, Nothing, New List(Of ENDireccionEntregaBienServicio))
                        If Not comprobante.DireccionEntregaBienServicio Is Nothing Then
                            direcciones2 = comprobante.DireccionEntregaBienServicio.Where(Function(ePar) (ModUtil.p_ValidaNuloVacio(ePar.Calle) OrElse ModUtil.p_ValidaNuloVacio(ePar.CodDistrito) OrElse ModUtil.p_ValidaNuloVacio(ePar.CodPais) OrElse ModUtil.p_ValidaNuloVacio(ePar.Departamento) OrElse ModUtil.p_ValidaNuloVacio(ePar.Distrito) OrElse ModUtil.p_ValidaNuloVacio(ePar.Provincia)) OrElse ModUtil.p_ValidaNuloVacio(ePar.Urbanizacion)).ToList
                        End If
                        ' If every address was filtered out, no DeliveryLocation is written.
                        ' cac:Delivery itself stays open if another source set NoHayDatos.
                        If direcciones2.Count > 0 Then
                            ' UBL allows one cac:Address in cac:DeliveryLocation, so only the
                            ' first kept address is written.
                            .WriteStartElement("cac:DeliveryLocation")
                            For Each v_ENDireccion As ENDireccionEntregaBienServicio In direcciones2.Take(1)
                                ' Children follow the order UBL gives cac:Address: ID,
                                ' CitySubdivisionName, CityName, CountrySubentity, District,
                                ' AddressLine, Country. Each child is written only when its own
                                ' field passes, so an address with only a street yields a
                                ' cac:Address containing just cac:AddressLine.
                                .WriteStartElement("cac:Address")
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.CodDistrito) Then
                                    ' Attributes have to be written right after WriteStartElement
                                    ' and before any content, which is why the two fixed scheme
                                    ' attributes come first and the district code is written last
                                    ' as the text.
                                    .WriteStartElement("cbc:ID")
                                    ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "schemeName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "schemeAgencyName", "M")
                                    ModUtil.p_WriteValues(writer, v_ENDireccion.CodDistrito, "CodDistrito", "M")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.Urbanizacion) Then
                                    ModUtil.p_WriteElementString(writer, v_ENDireccion.Urbanizacion, "cbc:CitySubdivisionName", "Urbanizacion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.Provincia) Then
                                    ' cbc:CityName is filled from the Provincia field, not from a
                                    ' separate city field.
                                    ModUtil.p_WriteElementString(writer, v_ENDireccion.Provincia, "cbc:CityName", "Urbanizacion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.Departamento) Then
                                    ModUtil.p_WriteElementString(writer, v_ENDireccion.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.Distrito) Then
                                    ModUtil.p_WriteElementString(writer, v_ENDireccion.Distrito, "cbc:District", "Distrito", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.Calle) Then
                                    .WriteStartElement("cac:AddressLine")
                                    ModUtil.p_WriteElementString(writer, v_ENDireccion.Calle, "cbc:Line", "Calle", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENDireccion.CodPais) Then
                                    .WriteStartElement("cac:Country")
                                    ModUtil.p_WriteElementString(writer, v_ENDireccion.CodPais, "cbc:IdentificationCode", "Ubigeo", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            Next
                            .WriteEndElement()
                        End If
                    End If

                    '| P: Destinatario |
                    If comprobante.Remitente IsNot Nothing Then
                        ' One cac:Despatch is opened for each Remitente entry, including entries
                        ' whose fields all fail the checks; those produce an empty cac:Despatch.
                        ' The tests below use Or instead of OrElse, so every field is evaluated
                        ' even after one passes, but the outcome is the same.
                        For Index As Integer = 0 To comprobante.Remitente.Count - 1
                            .WriteStartElement("cac:Despatch") 'loop
                            If (ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Ubigeo) _
                        Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Direccion) _
                        Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Urbanizacion) _
                        Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Provincia) _
                        Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Departamento) _
                        Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Distrito) _
                        Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).CodigoPais)) Then


                                ' Once any address field passes, Ubigeo, Direccion, Provincia,
                                ' Departamento and Distrito go to p_WriteElementString with no
                                ' check of their own here, so that helper decides what an empty
                                ' value produces. Only CitySubdivisionName and Country are
                                ' guarded. StreetName takes Direccion, and the children follow UBL
                                ' address order.
                                .WriteStartElement("cac:DespatchAddress") 'loop
                                ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).Ubigeo, "cbc:ID", "Ubigeo", "C")
                                ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).Direccion, "cbc:StreetName", "Direccion", "C")
                                If ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Urbanizacion) Then
                                    ' Urbanizacion is written as CDATA through p_WriteCData,
                                    ' inside an element opened here, instead of through
                                    ' p_WriteElementString like the neighbouring fields.
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    ModUtil.p_WriteCData(writer, comprobante.Remitente(Index).Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement()
                                End If
                                ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).Provincia, "cbc:CityName", "Provincia", "C")
                                ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).Distrito, "cbc:District", "Distrito", "C")
                                If ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                            '[302] Telefono de destino
                            If (ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).RazonSocial) Or ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Telefono)) Then
                                ' DespatchParty opens when either RazonSocial or Telefono passes.
                                ' It receives PartyLegalEntity/RegistrationName, written as CDATA,
                                ' only when RazonSocial passes.
                                .WriteStartElement("cac:DespatchParty")

                                If ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).RazonSocial) Then
                                    .WriteStartElement("cac:PartyLegalEntity")
                                    .WriteStartElement("cbc:RegistrationName")
                                    ModUtil.p_WriteCData(writer, comprobante.Remitente(Index).RazonSocial, "RazonSocial", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()

                                ' cac:Contact is written after DespatchParty has been closed. It
                                ' therefore sits directly under cac:Despatch, after DespatchParty,
                                ' which is where the UBL despatch type places it, rather than
                                ' inside the party.
                                If ModUtil.p_ValidaNuloVacio(comprobante.Remitente(Index).Telefono) Then
                                    .WriteStartElement("cac:Contact") 'loop
                                    ModUtil.p_WriteElementString(writer, comprobante.Remitente(Index).Telefono, "cbc:Telephone", "Telefono", "C")
                                    .WriteEndElement()
                                End If
                            End If

                            .WriteEndElement()
                        Next
                    End If

                    If Not (comprobante.InformacionGuia Is Nothing) Then
                        ' cac:Shipment is written for any non-null InformacionGuia. Its children
                        ' follow UBL shipment order: ID, GrossWeightMeasure, ShipmentStage,
                        ' Delivery, TransportHandlingUnit, OriginAddress.
                        .WriteStartElement("cac:Shipment") 'OPCIONAL

                        '[76] Codigo de motivo de traslado
                        If (comprobante.InformacionGuia.TotalPesoBruto > 0) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoMotivoTraslado) Then
                            ' The outer test also passes on weight alone, and the weight is
                            ' written after the motivo check, so a positive TotalPesoBruto
                            ' without CodigoMotivoTraslado is still written here.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoMotivoTraslado) Then
                                ' The transfer reason goes into cbc:ID with three fixed scheme
                                ' attributes that name SUNAT catalogue 20, and the code follows as
                                ' text content.
                                .WriteStartElement("cbc:ID")
                                ModUtil.p_WriteAtributotString(writer, "Motivo de Traslado", "schemeName", "CodigoMoneda", "M")
                                ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo20", "schemeURI", "schemeURI", "M")
                                ModUtil.p_WriteValues(writer, comprobante.InformacionGuia.CodigoMotivoTraslado, "CodigoMotivoTraslado", "M")
                                .WriteEndElement()
                            End If
                                If comprobante.InformacionGuia.TotalPesoBruto > 0 Then
                                    ' unitCode is taken from UnidadPesoBruto as given. The weight
                                    ' is rounded to two decimals and formatted with "#0.00", so
                                    ' 1250.456 becomes "1250.46" and 7.5 becomes "7.50", with no
                                    ' thousands separator. ToString without a culture argument
                                    ' uses the thread's current culture for the decimal separator.
                                    .WriteStartElement("cbc:GrossWeightMeasure")
                                    ModUtil.p_WriteAtributotString(writer, comprobante.InformacionGuia.UnidadPesoBruto, "unitCode", "CodigoMoneda", "M")
                                    ModUtil.p_WriteValues(writer, Math.Round(comprobante.InformacionGuia.TotalPesoBruto, 2).ToString("#0.00"), "TotalPesoBruto", "M")
                                    .WriteEndElement()
                                End If
                        End If
                        ''FIN [76] Codigo de motivo de traslado

                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.FechaInicio) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) _
                            OrElse (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo)) _
                            OrElse (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC)) _
                            OrElse (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoTipoDocumento) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NumeroDocumento)) _
                            ) _
                         OrElse Not (comprobante.InformacionGuia.Secundarios Is Nothing) Then
                            ' cac:ShipmentStage opens for date, mode, carrier or vehicle fields,
                            ' main driver data, or a non-null Secundarios. Main driver data is
                            ' CodigoTipoDocumento and NumeroDocumento together. A non-null but
                            ' empty Secundarios can open it with no children.
                            .WriteStartElement("cac:ShipmentStage") 'OPCIONAL
                            ' This test repeats the outer one but leaves out the vehicle fields,
                            ' the driver data and Secundarios. A stage opened only by those
                            ' therefore gets no TransportModeCode, TransitPeriod or CarrierParty,
                            ' while TransportMeans and the DriverPerson elements are still
                            ' written.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.FechaInicio) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) _
                            OrElse (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo)) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC) _
                            Then

                                '[20] Modalidad de transporte
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) Then
                                    ' TransportModeCode carries three fixed attributes that name
                                    ' SUNAT catalogue 18 and takes ModalidadTransporte as its
                                    ' text. It precedes TransitPeriod and CarrierParty because UBL
                                    ' orders ShipmentStage children that way.
                                    .WriteStartElement("cbc:TransportModeCode")
                                    ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "Modalidad de Transporte", "listName", "listName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo18", "listURI", "listURI", "M")
                                    ModUtil.p_WriteValues(writer, comprobante.InformacionGuia.ModalidadTransporte, "ModalidadTransporte", "M")
                                    .WriteEndElement()
                                End If
                                ''FIN [20] Modalidad de transporte

                                '[21] Fecha de inicio de traslado 
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.FechaInicio) Then
                                    ' FechaInicio is written as the text of cbc:StartDate exactly
                                    ' as stored, with no date formatting here, so the string has
                                    ' to arrive already in the form the schema expects.
                                    .WriteStartElement("cac:TransitPeriod")
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.FechaInicio, "cbc:StartDate", "FechaInicio", "C")
                                    .WriteEndElement()
                                End If
                                ''FIN [21] Fecha de inicio de traslado 

                                If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo)) Or (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC)) Then
                                    ' CarrierParty opens when the RUC and its document code are
                                    ' both present, or when the name or MTC registration is
                                    ' present. A RUC without TransportistaCodigo, and without a
                                    ' name or registration, writes no CarrierParty at all.
                                    .WriteStartElement("cac:CarrierParty")
                                    '[10] Numero de RUC del transportista || [303] Codigo del documento de identidad
                                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo) Then
                                        .WriteStartElement("cac:PartyIdentification")
                                        .WriteStartElement("cbc:ID")
                                        ' schemeID takes TransportistaCodigo and the element text
                                        ' takes TransportistaRuc. The other three attributes point
                                        ' at SUNAT catalogue 06.
                                        ModUtil.p_WriteAtributotString(writer, comprobante.InformacionGuia.TransportistaCodigo, "schemeID", "schemeID ", "M")
                                        ModUtil.p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                        ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "M")
                                        ModUtil.p_WriteValues(writer, comprobante.InformacionGuia.TransportistaRuc, "TransportistaRuc", "M")
                                        .WriteEndElement()
                                        .WriteEndElement()
                                    End If
                                    ''FIN [10] Numero de RUC del transportista

                                    '' '[23] Registro MTC || [24] Nombre o razon social
                                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC) Then
                                        ' PartyLegalEntity holds RegistrationName from
                                        ' Transportista and CompanyID from RegistroMTC, in that
                                        ' order. Each is written only when its own field passes,
                                        ' so the entity can hold either one or both.
                                        .WriteStartElement("cac:PartyLegalEntity")
                                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then
                                            ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.Transportista, "cbc:RegistrationName", "Transportista", "C")
                                        End If
                                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC) Then
                                            ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.RegistroMTC, "cbc:CompanyID", "RegistroMTC", "C")
                                        End If
                                        .WriteEndElement()
                                    End If
                                    '''FIN [23] Registro MTC || [24] Nombre o razon social

                                    .WriteEndElement() 'LOOP TRANSPORTISTA
                                End If

                            End If

                            '' '[95] Placa del vehículo principal || NROCONSTANCIAINSCRIPCIONVEHIC
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Then
                                ' TransportMeans sits outside the mode/date/carrier test above, so
                                ' vehicle data is written even when none of those is.
                                ' RegistrationNationalityID from VehiculoConstanciaInscripcion
                                ' must come before RoadTransport/LicensePlateID to keep UBL order.
                                .WriteStartElement("cac:TransportMeans")
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoConstanciaInscripcion, "cbc:RegistrationNationalityID", "VehiculoPlaca", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) Then
                                    .WriteStartElement("cac:RoadTransport")
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoPlaca, "cbc:LicensePlateID", "VehiculoPlaca", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement() 'LOOP VEHICULO PRINCIPAL
                            End If
                            '''FIN [95] Placa del vehiculo principal || [96] Constancia de inscripcion del vehiculo

                            '' '[100] Datos del Conductor
                            If Not comprobante.InformacionGuia Is Nothing Then
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoTipoDocumento) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NumeroDocumento) Then
                                    ' The main driver becomes one cac:DriverPerson, with the
                                    ' document type in schemeID and the number as the cbc:ID text.
                                    ' Both CodigoTipoDocumento and NumeroDocumento must pass, or
                                    ' nothing is written. It follows TransportMeans, matching UBL
                                    ' ShipmentStage order.
                                    .WriteStartElement("cac:DriverPerson") 'Datos del Conductor
                                    .WriteStartElement("cbc:ID")
                                    ModUtil.p_WriteAtributotString(writer, comprobante.InformacionGuia.CodigoTipoDocumento, "schemeID", "CodigoMoneda", "M") 'OJO AQUI NO DICE QUE ES CONDUCTOR ID -----
                                    ModUtil.p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI  ", "M")
                                    ModUtil.p_WriteValues(writer, comprobante.InformacionGuia.NumeroDocumento, "NumeroDocumento", "C") 'OJO AQUI NO DICE QUE ES CONDUCTOR ID
                                    .WriteEndElement()
                                    .WriteEndElement() 'LOOP
                                End If
                            End If

                            If Not comprobante.InformacionGuia.Secundarios Is Nothing Then
                                ' Each secondary entry with both a document type and a number adds
                                ' another cac:DriverPerson of the same shape after the main
                                ' driver. Secundarios is walked again further down for vehicle
                                ' plates, so an entry may yield a driver here, a plate there,
                                ' both, or neither.
                                For Each v_ENSecundarios As ENSecundarios In comprobante.InformacionGuia.Secundarios
                                    If ModUtil.p_ValidaNuloVacio_Cadena(v_ENSecundarios.CodigoTipoDocumento) AndAlso ModUtil.p_ValidaNuloVacio_Cadena(v_ENSecundarios.NumeroDocumento) Then
                                        .WriteStartElement("cac:DriverPerson") 'Datos del Conductor
                                        .WriteStartElement("cbc:ID")
                                        ModUtil.p_WriteAtributotString(writer, v_ENSecundarios.CodigoTipoDocumento, "schemeID", "CodigoMoneda", "M") 'OJO AQUI NO DICE QUE ES CONDUCTOR ID -----
                                        ModUtil.p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                        ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI  ", "M")
                                        ModUtil.p_WriteValues(writer, v_ENSecundarios.NumeroDocumento, "NumeroDocumento", "C") 'OJO AQUI NO DICE QUE ES CONDUCTOR ID
                                        .WriteEndElement()
                                        .WriteEndElement() 'LOOP
                                    End If
                                Next
                            End If
                            ' Closes cac:ShipmentStage. It must stay after the secondary-driver
                            ' loop so that those DriverPerson elements remain inside the stage.
                            .WriteEndElement()
                        End If

                        '[1002] Indicador de subcontratacion
                        '303 - Direccion del Punto de llegada
                        '306	cbc:ID	Ubigeo de punto de llegada	                1 : 1	string	        C	6
                        '302	cac:AddressLine/cbc:AddressTypeCode	PE:SUNAT -	                1 : 1	code		ID: 0, AddressTypeCode list URI: urn:oasis:names:specification:Ubl:codelist:gc:AddressTypeCode-2.1
                        '99	    cac:AddressLine/cbc:Line	Dirección del punto de llegada	1 : 1	string	            200
                        '104	cac:Country/cbc:IdentificationCode	Código de país de ubigeo	                        1 : 1
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.SubContratacion) _
                            OrElse (Not (comprobante.InformacionGuia.PuntoLlegada Is Nothing) _
                            AndAlso (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion))) Then


                            ' This cac:Delivery sits inside cac:Shipment and is separate from the
                            ' outer one. It opens when SubContratacion passes, or when
                            ' PuntoLlegada is non-null and at least one of its seven fields
                            ' passes. A non-null PuntoLlegada with every field empty opens it only
                            ' through SubContratacion.
                            .WriteStartElement("cac:Delivery")

                            If Not (comprobante.InformacionGuia.PuntoLlegada Is Nothing) _
                                 AndAlso (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion)) Then
                                ' Once DeliveryAddress is open, cbc:ID and its two scheme
                                ' attributes are written whether or not Ubigeo passed its own
                                ' check. The remaining fields are each guarded and follow UBL
                                ' address order.
                                .WriteStartElement("cac:DeliveryAddress")

                                .WriteStartElement("cbc:ID")
                                ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "schemeName", "M")
                                ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "schemeAgencyName", "M")
                                ModUtil.p_WriteValues(writer, comprobante.InformacionGuia.PuntoLlegada.Ubigeo, "Ubigeo", "C")
                                .WriteEndElement()

                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Urbanizacion, "cbc:CitySubdivisionName", "Urbanizacion", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Provincia, "cbc:CityName", "Provincia", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Distrito, "cbc:District", "Distrito", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) Then
                                    .WriteStartElement("cac:AddressLine")
                                    ' The arrival street is wrapped in cac:AddressLine/cbc:Line
                                    ' instead of being written as StreetName, the same shape used
                                    ' for the origin address below.
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Direccion, "cbc:Line", "Name", "C")
                                    .WriteEndElement()
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.CodigoPais, "cbc:IdentificationCode", "Distrito", "C")
                                    .WriteEndElement()
                                End If

                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.SubContratacion) Then
                                ' The value is first checked as text and then compared with 0
                                ' through VB's loose conversion, so 0 writes no DeliveryParty. If
                                ' it holds text that cannot convert to a number, the comparison
                                ' throws and the Catch wraps the error. Only a value equal to "1"
                                ' writes "true"; a value of 2 passes the > 0 test but writes
                                ' "false".
                                If comprobante.InformacionGuia.SubContratacion > 0 Then
                                    .WriteStartElement("cac:DeliveryParty")
                                    Dim ValorSubcontratacion As String = IIf(comprobante.InformacionGuia.SubContratacion = "1", "true", "false")
                                    ModUtil.p_WriteElementString(writer, ValorSubcontratacion, "cbc:MarkAttentionIndicator", "SubContratacion", "C")
                                    .WriteEndElement()
                                End If

                            End If

                            ' Closes the inner cac:Delivery. DeliveryAddress must come before
                            ' DeliveryParty inside it, which is the UBL delivery order.
                            .WriteEndElement()

                        End If

                        '[97] Placa de vehículo secundario
                        If Not comprobante.InformacionGuia.Secundarios Is Nothing Then
                            For Each v_ENSecundarios As ENSecundarios In comprobante.InformacionGuia.Secundarios
                                If ModUtil.p_ValidaNuloVacio_Cadena(v_ENSecundarios.VehiculoPlaca) Then
                                    ' Each secondary entry with a plate gets its own
                                    ' TransportHandlingUnit/TransportEquipment pair that carries
                                    ' the plate as cbc:ID. These come after the inner cac:Delivery
                                    ' because UBL orders Shipment children that way.
                                    .WriteStartElement("cac:TransportHandlingUnit") 'LOOP OPCIONAL LOOP VEHICULOS SECUNDARIOS  [97] Placa de vehículo secundario
                                    .WriteStartElement("cac:TransportEquipment") 'LOOP OPCIONAL LOOP VEHICULOS SECUNDARIOS  [97] Placa de vehículo secundario
                                    ModUtil.p_WriteElementString(writer, v_ENSecundarios.VehiculoPlaca, "cbc:ID", "Telefono", "C")
                                    .WriteEndElement()
                                    .WriteEndElement() 'LOOP OPCIONAL LOOP VEHICULOS SECUNDARIOS  [97] Placa de vehículo secundario
                                End If
                            Next
                        End If
                        ''FIN 


                        'PUNTO PARTIDA
                        If Not (comprobante.InformacionGuia.PuntoPartida Is Nothing) Then
                            ' OriginAddress, built from PuntoPartida, comes last in cac:Shipment
                            ' in UBL order. Unlike the arrival address, its cbc:ID is written only
                            ' when Ubigeo passes its own check.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion)) _
                                 OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then


                                .WriteStartElement("cac:OriginAddress")
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) Then
                                    .WriteStartElement("cbc:ID")
                                    ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "schemeName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "schemeAgencyName", "M")
                                    ModUtil.p_WriteValues(writer, comprobante.InformacionGuia.PuntoPartida.Ubigeo, "Ubigeo", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Urbanizacion, "cbc:CitySubdivisionName", "Urbanizacion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Provincia, "cbc:CityName", "Provincia", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) Then
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Distrito, "cbc:District", "Distrito", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion) Then
                                    .WriteStartElement("cac:AddressLine")
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Direccion, "cbc:Line", "Name", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.CodigoPais, "cbc:IdentificationCode", "Distrito", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                        End If
                        'FIN PUNTO PARTIDA
                        .WriteEndElement()
                    End If

                    ' Closes the outer cac:Delivery. Every element opened since it started has
                    ' been closed by this point, so the writer returns to the depth it had on
                    ' entry.
                    .WriteEndElement()
                End With
            End If

        Catch ex As Exception
            ' The new exception's message is "|Proc;" followed by the method name, " Motivo;" and
            ' the original message, for example "|Proc;p_Genera_ConsignatarioRemitente Motivo;"
            ' plus that text. The original exception is not attached as InnerException, so its
            ' type and stack trace are not passed on.
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

#End Region


End Class
