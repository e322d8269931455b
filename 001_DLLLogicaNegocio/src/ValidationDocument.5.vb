Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Facturacion.ModGeneral
Imports DLL_AccesoDatos
Imports System.Data.SqlTypes
Imports System.Linq
Partial Public Class ValidationDocument


    ''' <summary>
    ''' Runs the UBL 2.1 validation checks in a fixed order and stops at the first failure. On
    ''' failure it sets cadenaError and returns False. On success it leaves cadenaError unchanged
    ''' and returns True. Header rules use the oTipoComprobante enum in some places and the
    ''' TipoComprobante string codes "01", "03", "07", "08" in others.
    ''' </summary>
    Public Function FnValidacionUBL2_1(ByVal oGeneral As Libreria.XML.Facturacion.General,
                             ByRef cadenaError As String,
                             ByVal oTipoComprobante As TipoDocumento) As Boolean

        ' When oENEmpresa is Nothing, all issuer checks are skipped rather than reported.
        If (oGeneral.oENEmpresa IsNot Nothing) Then
            ' Issuer checks run in a fixed order: establishment code, document type, RUC,
            ' district, business name, then name length. Each returns at its own step, so for an
            ' issuer missing several fields, the caller sees only the message for the first one in
            ' this order. Reordering these blocks changes which message is reported, not whether
            ' the issuer fails.
            If (FnCadenaEsNulo(oGeneral.oENEmpresa.CodigoEstablecimientoSUNAT)) Then
                cadenaError = "El CodigoEstablecimientoSUNAT es mandatorio en la empresa emisora"
                Return False
            End If
            ' The issuer's CodigoTipoDocumento is checked only for presence. Its value is not
            ' compared against any list here, so any code that FnCadenaEsNulo does not report as
            ' missing passes this block.
            If (FnCadenaEsNulo(oGeneral.oENEmpresa.CodigoTipoDocumento)) Then
                cadenaError = "El CodigoTipoDocumento es mandatorio en la empresa emisora"
                Return False
            End If
            If (FnCadenaEsNulo(oGeneral.oENEmpresa.CodigoTipoDocumento)) Then
                cadenaError = "El CodigoTipoDocumento es mandatorio en la empresa emisora"
                Return False
            End If
            ' The issuer RUC only has to be present. No length, digit or checksum test is applied
            ' to it in this method, so its format is left to whatever builds or consumes the
            ' document later.
            If (FnCadenaEsNulo(oGeneral.oENEmpresa.Ruc)) Then
                cadenaError = "El Ruc es mandatorio en la empresa emisora"
                Return False
            End If
            ' CodDistrito is the only issuer address field this method requires. Other address
            ' parts of oENEmpresa are not inspected, so an issuer with a district code but no
            ' street data passes.
            If (FnCadenaEsNulo(oGeneral.oENEmpresa.CodDistrito)) Then
                cadenaError = "El CodDistrito es mandatorio en la empresa emisora"
                Return False
            End If
            ' RazonSocial is tested twice, first for presence here and then for a minimum length.
            ' Keeping this presence test first means the length test only ever runs on a name that
            ' FnCadenaEsNulo has accepted.
            If (FnCadenaEsNulo(oGeneral.oENEmpresa.RazonSocial)) Then
                cadenaError = "El atributo RazonSocial es mandatorio en la empresa emisora"
                Return False
            End If
            ' This length check relies on the FnCadenaEsNulo check above having already rejected a
            ' missing RazonSocial.
            If (oGeneral.oENEmpresa.RazonSocial.Length < 3) Then
                ' The length is read without trimming. For example, "AB" (two characters) fails
                ' and "ABC" passes, and a value padded with spaces counts those spaces toward the
                ' minimum of three.
                cadenaError = "El atributo RazonSocial de la entidad empresa es de minimo 3 caracteres"
                Return False
            End If
        End If

        ' The whole comprobante block is skipped when oENComprobante is Nothing. That case falls
        ' through to the explicit Nothing test after this block, so a missing comprobante is
        ' reported only after the issuer checks above have passed.
        If (oGeneral.oENComprobante IsNot Nothing) Then
            ' TipoComprobante is required before anything else in the comprobante because many
            ' later branches compare it with the string codes "01", "03", "07" and "08". Checking
            ' it first means those branches never run against a missing code and silently skip
            ' their type-specific rules.
            If (FnCadenaEsNulo(oGeneral.oENComprobante.TipoComprobante)) Then
                cadenaError = "El TipoComprobante es mandatorio en el comprobante"
                Return False
            End If

            'regla 550
            If oTipoComprobante = oTipoComprobante.Factura OrElse oTipoComprobante = oTipoComprobante.Boleta Then
                ' This rule depends on the oTipoComprobante argument, not on the entity's
                ' TipoComprobante string. A caller that passes Factura for an entity coded "07"
                ' still gets this TipoOperacion requirement, and a caller passing another enum
                ' value skips it whatever the entity code is.
                If (FnCadenaEsNulo(oGeneral.oENComprobante.TipoOperacion)) Then
                    cadenaError = "El Tipo de operacion es obligatorio en el comprobante"
                    Return False
                End If
            End If

            'Regla 3005
            If (oGeneral.oENComprobante.TipoComprobante = "07" OrElse oGeneral.oENComprobante.TipoComprobante = "08") Then
                ' Credit and debit notes ("07", "08") must carry additional properties, even
                ' though the per-item checks below run only for facturas and boletas.
                If (oGeneral.oENComprobante.ComprobantePropiedadesAdicionales Is Nothing) Then
                    ' Only the reference is tested. On a credit or debit note, a Nothing
                    ' collection stops validation here, while an empty but non-Nothing collection
                    ' passes this rule because no entry count is required.
                    cadenaError = "ComprobantePropiedadesAdicionales es obligatorio en el comprobante"
                    Return False
                End If
            End If

            'regla 554
            If oTipoComprobante = oTipoComprobante.Factura OrElse oTipoComprobante = oTipoComprobante.Boleta Then

                ' Rule 554 depends on the Factura or Boleta argument. Each additional property
                ' entry must have Codigo and then Valor present, and the first entry missing
                ' either one decides the message. Entries are visited in list order.
                If (oGeneral.oENComprobante.ComprobantePropiedadesAdicionales IsNot Nothing) Then
                    For Each objCPA As ENComprobantePropiedadesAdicionales In oGeneral.oENComprobante.ComprobantePropiedadesAdicionales
                        If (FnCadenaEsNulo(objCPA.Codigo)) Then
                            cadenaError = "El atributo Codigo de la entidad ComprobantePropiedadesAdicionales es obligatorio en el comprobante"
                            Return False
                        End If
                        ' Valor is checked for presence before its Length is read on the
                        ' truncation step below, so the truncation only runs on values that
                        ' FnCadenaEsNulo accepted. For example, a 250-character Valor passes here
                        ' and is then cut to its first 200 characters.
                        If (FnCadenaEsNulo(objCPA.Valor)) Then
                            cadenaError = "El atributo Valor de la entidad ComprobantePropiedadesAdicionales es obligatorio en el comprobante"
                            Return False
                        End If
                        ' Valor is cut to 200 characters in place, so the caller's object comes
                        ' back modified even when validation succeeds.
                        If objCPA.Valor.Length > 200 Then objCPA.Valor = objCPA.Valor.Substring(0, 200)
                    Next
                End If
            End If

            ' Moneda is required for every document type. Only presence is tested, so the currency
            ' code is not matched against any list in this method.
            If (FnCadenaEsNulo(oGeneral.oENComprobante.Moneda)) Then
                cadenaError = "La Moneda es obligatorio en el comprobante"
                Return False
            End If

            If (Not FnCadenaEsNulo(oGeneral.oENComprobante.FechaEmision) AndAlso Not IsValidDate(oGeneral.oENComprobante.FechaEmision.ToString("yyyy-MM-dd"), {"yyyy-MM-dd"})) Then
                cadenaError = "FechaEmision no tiene el formato correcto (yyyy-MM-dd)"
                Return False
            End If

            Dim fechaEmision As String
            ' The issue date is turned into text so it can be compared with the default-date
            ' string on the next step. The comparison is a plain string equality, so it depends on
            ' the "yyyy-MM-dd" pattern used here.
            fechaEmision = oGeneral.oENComprobante.FechaEmision.ToString("yyyy-MM-dd")
            ' A DateTime that was never set holds its default value, which formats as
            ' "0001-01-01". That value is treated here as a missing issue date.
            If (fechaEmision = "0001-01-01") Then
                cadenaError = "La FechaEmision del comprobante es un campo mandatorio "
                Return False
            End If

            ' Serie is required here, and later steps read it through StartsWith for the "B", "F"
            ' and "S" prefix rules on perception and note references. Those later steps rely on
            ' this presence check having run first.
            If (FnCadenaEsNulo(oGeneral.oENComprobante.Serie)) Then
                cadenaError = "La Serie es obligatorio en el comprobante"
                Return False
            End If

            ' Only presence is required for the document's own Numero. Unlike guide,
            ' other-document and referenced-document numbers later in this method, it is not
            ' passed through IsNumeric, the separator test or the zero comparison.
            If (FnCadenaEsNulo(oGeneral.oENComprobante.Numero)) Then
                cadenaError = "El Numero es obligatorio en el comprobante"
                Return False
            End If

            If (FnCadenaEsNulo(oGeneral.oENComprobante.Moneda)) Then
                cadenaError = "La Moneda es obligatorio en el comprobante"
                Return False
            End If

            ' The receiver's identity document type, RUC and business name are each required for
            ' every document type, in that order. None of them is checked for format or length,
            ' and none depends on the identity type chosen.
            If (FnCadenaEsNulo(oGeneral.oENComprobante.TipoDocumentoIdentidad)) Then
                cadenaError = "El TipoDocumentoIdentidad es obligatorio en el comprobante"
                Return False
            End If

            If (FnCadenaEsNulo(oGeneral.oENComprobante.Ruc)) Then
                cadenaError = "El Ruc receptor es obligatorio en el comprobante"
                Return False
            End If

            If (FnCadenaEsNulo(oGeneral.oENComprobante.RazonSocial)) Then
                cadenaError = "La RazonSocial es obligatorio en el comprobante"
                Return False
            End If

            ' ImporteTotal of exactly zero is accepted, and only values below zero are rejected.
            ' The same rule, with zero allowed, applies to each header amount tested in the steps
            ' that follow unless a comment says otherwise.
            If (oGeneral.oENComprobante.ImporteTotal < 0) Then
                cadenaError = "El ImporteTotal debe ser mayor o igual a cero en el comprobante"
                Return False
            End If

            ' TotalCargo is checked for types 01, 03 and 08, while prepaid and discount totals
            ' below are checked only for 01 and 03.
            If (oGeneral.oENComprobante.TipoComprobante = "01" Or oGeneral.oENComprobante.TipoComprobante = "03" Or oGeneral.oENComprobante.TipoComprobante = "08") Then
                If (oGeneral.oENComprobante.TotalCargo < 0) Then
                    cadenaError = "El TotalCargo debe ser mayor o igual a cero en el comprobante"
                    Return False
                End If
            End If

            ' CargoNoAfecto is checked for every document type, unlike TotalCargo just above,
            ' which is limited to types 01, 03 and 08.
            If (oGeneral.oENComprobante.CargoNoAfecto < 0) Then
                cadenaError = "El CargoNoAfecto debe ser mayor o igual a cero en el comprobante"
                Return False
            End If

            If (oGeneral.oENComprobante.TipoComprobante = "01" OrElse oGeneral.oENComprobante.TipoComprobante = "03") Then
                If (oGeneral.oENComprobante.TotalPrepago < 0) Then
                    cadenaError = "El TotalPrepago debe ser mayor o igual a cero en el comprobante"
                    Return False
                End If
            End If

            If (oGeneral.oENComprobante.TipoComprobante = "01" Or oGeneral.oENComprobante.TipoComprobante = "03") Then
                If (oGeneral.oENComprobante.DescuentoGlobal < 0) Then
                    cadenaError = "El DescuentoGlobal debe ser mayor o igual a cero en el comprobante"
                    Return False
                End If

                ' DescuentoNoAfecto shares the 01 and 03 filter with DescuentoGlobal. Credit and
                ' debit notes may carry negative values in both fields without being rejected
                ' here.
                If (oGeneral.oENComprobante.DescuentoNoAfecto < 0) Then
                    cadenaError = "El DescuentoNoAfecto debe ser mayor o igual a cero en el comprobante"
                    Return False
                End If
            End If

            ' HoraEmision is required for every document type. The format test that follows runs
            ' only once this presence test has passed, so a missing time always reports this
            ' message rather than the format message.
            If (FnCadenaEsNulo(oGeneral.oENComprobante.HoraEmision)) Then
                cadenaError = "La HoraEmision es obligatorio en el comprobante"
                Return False
            End If

            If (Not FnCadenaEsNulo(oGeneral.oENComprobante.HoraEmision)) Then
                ' Both a plain time and a time with a trailing zone designator are accepted.
                If (Not IsValidDate(oGeneral.oENComprobante.HoraEmision, {"HH:mm:ss", "HH:mm:ssZ"})) Then
                    cadenaError = "El atributo HoraEmision comprobante no tiene el formato correcto (HH:mm:ss o HH:mm:ssZ)."
                    Return False
                End If
            End If

            ' TotalImpuesto is checked for every document type, including credit and debit notes.
            ' Zero is accepted, so a document with no tax still passes.
            If (oGeneral.oENComprobante.TotalImpuesto < 0) Then
                cadenaError = "El TotalImpuesto debe ser mayor o igual a cero en el comprobante"
                Return False
            End If

            If (oGeneral.oENComprobante.TipoComprobante = "01" OrElse oGeneral.oENComprobante.TipoComprobante = "03") Then
                ' TotalValorVenta and TotalPrecioVenta are checked only for types 01 and 03, so
                ' credit and debit notes skip both lower bounds. Zero is accepted for each.
                If (oGeneral.oENComprobante.TotalValorVenta < 0) Then
                    cadenaError = "El TotalValorVenta debe ser mayor o igual a cero en el comprobante"
                    Return False
                End If

                If (oGeneral.oENComprobante.TotalPrecioVenta < 0) Then
                    cadenaError = "El TotalPrecioVenta debe ser mayor o igual a cero en el comprobante"
                    Return False
                End If
            End If

            ' Texto may be absent or empty, but it may not hold more than one entry.
            If oGeneral.oENComprobante.Texto IsNot Nothing Then
                If oGeneral.oENComprobante.Texto.Count > 1 Then
                    cadenaError = "Los Texto  es de 1 a 1 en el comprobante"
                    Return False
                End If
            End If

            ' The same at-most-one rule applies to Vendedor. Each seller present must also have a
            ' Nombre, which is checked further down.
            If oGeneral.oENComprobante.Vendedor IsNot Nothing Then
                If oGeneral.oENComprobante.Vendedor.Count > 1 Then
                    cadenaError = "El Vendedor  es de 1 a 1 en el comprobante"
                    Return False
                End If
            End If

            ' The Notificacion at-most-one rule here depends on the Factura argument. For any
            ' other argument value, an entity carrying several notifications passes this step, and
            ' its entries are not inspected further down either.
            If oTipoComprobante = oTipoComprobante.Factura Then

                If oGeneral.oENComprobante.Notificacion IsNot Nothing Then
                    If oGeneral.oENComprobante.Notificacion.Count > 1 Then
                        cadenaError = "La Notificacion  es de 1 a 1 en el comprobante"
                        Return False
                    End If
                End If
            End If

            ' FondoGarantia is limited to at most one entry for every document type. Only the
            ' count is tested. The entry's own fields are not inspected anywhere in this method.
            If oGeneral.oENComprobante.FondoGarantia IsNot Nothing Then
                If oGeneral.oENComprobante.FondoGarantia.Count > 1 Then
                    cadenaError = "El FondoGarantia  es de 1 a 1 en el comprobante"
                    Return False
                End If
            End If

            ' Transport guide data is validated only for documents that are not credit or debit
            ' notes.
            If oGeneral.oENComprobante.TipoComprobante <> "07" AndAlso oGeneral.oENComprobante.TipoComprobante <> "08" Then

                ' Guide data is optional. When InformacionGuia is Nothing, every transport check
                ' in this block is skipped. Once it is present, transport mode, transfer reason,
                ' both address points and all seven fields in each point become required.
                If oGeneral.oENComprobante.InformacionGuia IsNot Nothing Then
                    If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.ModalidadTransporte)) Then
                        cadenaError = "ModalidadTransporte en la informacion guia es obligatorio en el comprobante"
                        Return False
                    End If
                    ' ModalidadTransporte and CodigoMotivoTraslado are required in that order, and
                    ' only their presence is tested. Neither value is compared with a list of
                    ' accepted codes.
                    If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.CodigoMotivoTraslado)) Then
                        cadenaError = "CodigoMotivoTraslado en la informacion guia es obligatorio en el comprobante"
                        Return False
                    End If

                    ' A unit is required only when the gross weight is positive. A weight of zero
                    ' may be sent without a unit, and a negative weight is rejected next.
                    If (oGeneral.oENComprobante.InformacionGuia.TotalPesoBruto > 0) Then
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.UnidadPesoBruto)) Then
                            cadenaError = "UnidadPesoBruto en la informacion guia es obligatorio cuando TotalPesoBruto es mayor a cero en el comprobante"
                            Return False
                        End If
                    End If
                    If (oGeneral.oENComprobante.InformacionGuia.TotalPesoBruto < 0) Then
                        cadenaError = "TotalPesoBruto en la informacion guia no puede ser negativo en el comprobante"
                        Return False
                    End If

                    ' FechaInicio is optional and is passed to IsValidDate as the caller's own
                    ' string, unlike FechaEmision, which is first formatted from a date value. A
                    ' value such as "01/02/03" in another layout is rejected with the format
                    ' message.
                    If Not (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.FechaInicio)) Then
                        If (Not FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.FechaInicio) AndAlso Not IsValidDate(oGeneral.oENComprobante.InformacionGuia.FechaInicio, {"yyyy-MM-dd"})) Then
                            cadenaError = "FechaInicio no tiene el formato correcto (yyyy-MM-dd)"
                            Return False
                        End If
                    End If

                    If Not FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.SubContratacion) Then
                        ' The match is an exact string comparison, so " 1", "01" or "true" all
                        ' fall into Case Else and return the SubContratacion message. An absent
                        ' value skips the Select entirely.
                        Select Case oGeneral.oENComprobante.InformacionGuia.SubContratacion
                            ' Only "0", "1" and "2" are accepted. Any other non-empty value is
                            ' rejected.
                            Case "1", "2", "0"

                                Exit Select
                            Case Else
                                cadenaError = "SubContratacion en la informacion guia solo acepta 1(true) o 2 (false)"
                                Return False
                        End Select
                    End If

                    ' When InformacionGuia is present, both the start and arrival points are
                    ' required, and all seven address fields must be filled in each.
                    If (oGeneral.oENComprobante.InformacionGuia.PuntoPartida Is Nothing) Then
                        ' PuntoPartida is checked before PuntoLlegada, so when both points are
                        ' missing only the start-point message is reported. A caller fixing that
                        ' error will then see the arrival-point message on the next call.
                        cadenaError = "PuntoPartida en la informacion guia es obligatorio en el comprobante"
                        Return False
                    Else
                        ' Within each point the fields are checked in the order country,
                        ' department, address, district, province, Ubigeo and Urbanizacion. The
                        ' first missing one determines the message. No field is checked for
                        ' format, only for presence.
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.CodigoPais)) Then
                            cadenaError = "CodigoPais en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.Departamento)) Then
                            cadenaError = "Departamento en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If

                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.Direccion)) Then
                            cadenaError = "Direccion en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.Distrito)) Then
                            cadenaError = "Distrito en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.Provincia)) Then
                            cadenaError = "Provincia en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.Ubigeo)) Then
                            cadenaError = "Ubigeo en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoPartida.Urbanizacion)) Then
                            cadenaError = "Urbanizacion en PuntoPartida de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                    End If

                    ' PuntoLlegada applies the same seven-field rule as PuntoPartida, in the same
                    ' order, with messages naming the arrival point. A change to one block's field
                    ' list should normally be mirrored in the other to keep the two points
                    ' consistent.
                    If (oGeneral.oENComprobante.InformacionGuia.PuntoLlegada Is Nothing) Then
                        cadenaError = "PuntoLlegada en la informacion guia es obligatorio en el comprobante"
                        Return False
                    Else
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.CodigoPais)) Then
                            cadenaError = "CodigoPais en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.Departamento)) Then
                            cadenaError = "Departamento en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If

                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.Direccion)) Then
                            cadenaError = "Direccion en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.Distrito)) Then
                            cadenaError = "Distrito en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.Provincia)) Then
                            cadenaError = "Provincia en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.Ubigeo)) Then
                            cadenaError = "Ubigeo en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(oGeneral.oENComprobante.InformacionGuia.PuntoLlegada.Urbanizacion)) Then
                            cadenaError = "Urbanizacion en PuntoLlegada de la informacion guia es obligatorio en el comprobante"
                            Return False
                        End If
                    End If

                End If
            End If

            ' Vehiculo is limited to at most one entry for every document type, credit and debit
            ' notes included. Only the count is tested here, and the entry's fields are not
            ' inspected.
            If (oGeneral.oENComprobante.Vehiculo IsNot Nothing) Then
                If oGeneral.oENComprobante.Vehiculo.Count > 1 Then
                    cadenaError = "El Vehiculo  es de 1 a 1 en el comprobante"
                    Return False
                End If
            End If

            If (oGeneral.oENComprobante.Texto IsNot Nothing) Then
                If oGeneral.oENComprobante.Texto.Count > 1 Then
                    cadenaError = "El Texto  es de 1 a 1 en el comprobante"
                    Return False
                End If
            End If

            If (oGeneral.oENComprobante.Vendedor IsNot Nothing) Then
                If oGeneral.oENComprobante.Vendedor.Count > 1 Then
                    cadenaError = "El Vendedor  es de 1 a 1 en el comprobante"
                    Return False
                End If
            End If

            ' Each seller entry's Nombre is required. Because the Vendedor count check earlier in
            ' this block returns on more than one entry, this loop reads at most one seller.
            If (oGeneral.oENComprobante.Vendedor IsNot Nothing) Then
                For Each objVendedor As ENVendedor In oGeneral.oENComprobante.Vendedor
                    If (FnCadenaEsNulo(objVendedor.Nombre)) Then
                        cadenaError = "Nombre del vendedor es obligatorio en el comprobante"
                        Return False
                    End If
                Next

            End If

            ' Prepayment entries are validated only for types 01 and 03. Each one needs a code,
            ' non-negative amounts, an instruction code, the issuer RUC and an identity document
            ' type.
            If oGeneral.oENComprobante.TipoComprobante = "01" OrElse oGeneral.oENComprobante.TipoComprobante = "03" Then
                If (oGeneral.oENComprobante.Prepago IsNot Nothing) Then
                    For Each objPrepago As ENPrepago In oGeneral.oENComprobante.Prepago
                        If (FnCadenaEsNulo(objPrepago.Codigo)) Then
                            cadenaError = "Codigo en Prepago  es obligatorio en el comprobante"
                            Return False
                        End If
                        ' Monto and valor both accept zero. For example, a prepayment with Monto 0
                        ' passes, while a Monto of -0.01 is rejected. The string fields after them
                        ' are checked only for presence.
                        If (objPrepago.Monto < 0) Then
                            cadenaError = "El Monto en Prepago  no puede ser menor a cero"
                            Return False
                        End If
                        If (objPrepago.valor < 0) Then
                            cadenaError = "El Valor en Prepago  no puede ser menor a cero"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objPrepago.CodigoInstruccion)) Then
                            cadenaError = "CodigoInstruccion en Prepago  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objPrepago.RucEmisor)) Then
                            cadenaError = "RucEmisor en Prepago  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objPrepago.TipoDocumentoIdentidad)) Then
                            cadenaError = "TipoDocumentoIdentidad en Prepago  es obligatorio en el comprobante"
                            Return False
                        End If
                    Next
                End If
            End If

            ' Notification data is validated only on a factura. At most one entry is allowed, and
            ' every address and contact field is required.
            If oTipoComprobante = oTipoComprobante.Factura Then
                If oGeneral.oENComprobante.Notificacion IsNot Nothing Then
                    If oGeneral.oENComprobante.Notificacion.Count > 1 Then
                        cadenaError = "Notificacion  es de 1 a 1 en el comprobante"
                        Return False
                    End If
                End If

                If (oGeneral.oENComprobante.Notificacion IsNot Nothing) Then
                    ' Because the count check above returns on more than one entry, this loop sees
                    ' at most one notification. Its nine fields are checked in the order shown,
                    ' and the first missing one determines the message.
                    For Each objNotificacion As ENNotificacion In oGeneral.oENComprobante.Notificacion
                        If (FnCadenaEsNulo(objNotificacion.Telefono)) Then
                            cadenaError = "Telefono en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.CodPais)) Then
                            cadenaError = "CodPais en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.Distrito)) Then
                            cadenaError = "Distrito en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.Departamento)) Then
                            cadenaError = "Departamento en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.NombreComercial)) Then
                            cadenaError = "NombreComercial en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.Ubigeo)) Then
                            cadenaError = "Ubigeo en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.Calle)) Then
                            cadenaError = "Calle en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.Urbanizacion)) Then
                            cadenaError = "Urbanizacion en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                        If (FnCadenaEsNulo(objNotificacion.Provincia)) Then
                            cadenaError = "Provincia en Notificacion  es obligatorio en el comprobante"
                            Return False
                        End If
                    Next
                End If
            End If

            ' At least one detail line is required. Both Nothing and an empty list are rejected
            ' with the same message.
            If oGeneral.oENComprobante.ComprobanteDetalle Is Nothing Then
                cadenaError = "ComprobanteDetalle es obligatorio en el comprobante"
                Return False
            Else
                If oGeneral.oENComprobante.ComprobanteDetalle.Count = 0 Then
                    cadenaError = "ComprobanteDetalle es obligatorio en el comprobante"
                    Return False
                End If
            End If

            If oGeneral.oENComprobante.ComprobanteDetalle IsNot Nothing Then
                ' Each detail line is validated fully, including its discounts, charges and taxes,
                ' before the next line is examined. The first failing line in list order therefore
                ' determines the message, and later lines are not checked at all.
                For Each objComprobanteDetalle As ENComprobanteDetalle In oGeneral.oENComprobante.ComprobanteDetalle
                    ' The line number must be between 1 and 99999 inclusive. For example, 0 and
                    ' 100000 are both rejected.
                    If (objComprobanteDetalle.Item > 99999 OrElse objComprobanteDetalle.Item <= 0) Then
                        cadenaError = "Item en el comprobante detalle  debe ser entre 1 y  99999 del comprobante"
                        Return False
                    End If
                    ' UnidadComercial is required on every line, and only presence is tested. The
                    ' unit code is not compared with any list of accepted units here.
                    If (FnCadenaEsNulo(objComprobanteDetalle.UnidadComercial)) Then
                        cadenaError = "UnidadComercial en el comprobante detalle es obligatorio en el comprobante"
                        Return False
                    End If

                    If Not FnCadenaEsNulo(objComprobanteDetalle.Codigo) Then
                        ' The code is optional. When it is present, its trimmed length may not
                        ' exceed 30 characters, so trailing spaces do not count against the limit.
                        If (objComprobanteDetalle.Codigo.Trim.Length > 30) Then
                            cadenaError = "Codigo en el comprobante detalle debe tener entre 1 y 30 caracteres."
                            Return False
                        End If
                    End If
                    ' CodigoTipoPrecio is required on every line and is checked only for presence.
                    ' No rule in this method ties its value to the line's amounts or tax codes.
                    If (FnCadenaEsNulo(objComprobanteDetalle.CodigoTipoPrecio)) Then
                        cadenaError = "CodigoTipoPrecio en el comprobante detalle  es obligatorio en el comprobante"
                        Return False
                    End If
                    ' The amounts from ImpuestoTotal through ValorVentaUnitario accept zero and
                    ' reject only negatives. For example, a free line with Total 0,
                    ' PrecioVentaItem 0 and ValorVentaUnitario 0 passes every one of these bounds.
                    If (objComprobanteDetalle.ImpuestoTotal < 0) Then
                        cadenaError = "ImpuestoTotal en el comprobante detalle  no puede ser negativo en el comprobante"
                        Return False
                    End If
                    If (objComprobanteDetalle.BaseComision < 0) Then
                        cadenaError = "BaseComision en el comprobante detalle  no puede ser negativo en el comprobante"
                        Return False
                    End If
                    If (objComprobanteDetalle.Bulto < 0) Then
                        cadenaError = "Bulto en el comprobante detalle  no puede ser negativo en el comprobante"
                        Return False
                    End If
                    ' Cantidad of zero is accepted, so a line with no quantity still passes this
                    ' loop. No rule here relates Cantidad to Total or to the unit values.
                    If (objComprobanteDetalle.Cantidad < 0) Then
                        cadenaError = "Cantidad en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.Total < 0) Then
                        cadenaError = "Total en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.Costo < 0) Then
                        cadenaError = "Costo en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.ImpuestoTotal < 0) Then
                        cadenaError = "ImpuestoTotal en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.Item < 0) Then
                        cadenaError = "Item en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.PesoNeto < 0) Then
                        cadenaError = "PesoNeto en el comprobante detalle no puede ser negativo"
                        Return False
                    End If

                    ' PorcentajeDescuento has only a lower bound. A value above 100 is not
                    ' rejected by this method.
                    If (objComprobanteDetalle.PorcentajeDescuento < 0) Then
                        cadenaError = "PorcentajeDescuento en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.PrecioVentaItem < 0) Then
                        cadenaError = "PrecioVentaItem en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.Total < 0) Then
                        cadenaError = "Total en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.ValorVentaUnitarioIncIgv < 0) Then
                        cadenaError = "ValorVentaUnitarioIncIgv en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    If (objComprobanteDetalle.ValorVentaUnitario < 0) Then
                        cadenaError = "ValorVentaUnitario en el comprobante detalle no puede ser negativo"
                        Return False
                    End If
                    ' Descripcion is required on every line here. Its 500-character upper limit is
                    ' checked only in the second pass over the lines, after the header-level
                    ' checks.
                    If (FnCadenaEsNulo(objComprobanteDetalle.Descripcion)) Then
                        cadenaError = "Descripcion en el comprobante detalle  es obligatorio en el comprobante"
                        Return False
                    End If


                    ' Inside this With a leading dot refers to oENComprobante, which the type
                    ' filters further down in this line's loop read as .TipoComprobante. The
                    ' detail line itself is always named explicitly as objComprobanteDetalle.
                    With oGeneral.oENComprobante
                        ' The discount and charge checks run only when the line has a
                        ' DescuentoCargoDetalle collection. The required
                        ' ComprobanteDetalleImpuestos block below runs for every line.
                        If objComprobanteDetalle.DescuentoCargoDetalle IsNot Nothing Then
                            ' The type filter sits inside this loop, so for documents other than
                            ' 01 and 03 the loop still walks every entry but checks none of them.
                            ' An entry list on a credit note is therefore accepted whatever it
                            ' holds.
                            For Each objDescuentoCargoDetalle As ENDescuentoCargoDetalle In objComprobanteDetalle.DescuentoCargoDetalle
                                If oGeneral.oENComprobante.TipoComprobante = "01" OrElse oGeneral.oENComprobante.TipoComprobante = "03" Then
                                    If (FnCadenaEsNulo(objDescuentoCargoDetalle.Indicador)) Then
                                        cadenaError = "Indicador en el DescuentoCargoDetalle en el comprobante detalle  es obligatorio en el comprobante"
                                        Return False
                                    End If
                                    ' The Indicador values are compared as exact strings, so only
                                    ' "0" (discount) and "1" (charge) are accepted.
                                    If (Not "0" = objDescuentoCargoDetalle.Indicador) AndAlso (Not "1" = objDescuentoCargoDetalle.Indicador) Then
                                        cadenaError = "Indicador en el DescuentoCargoDetalle del comprobante detalle  acepta los valores 0: Descuento, 1: Cargo  en el comprobante"
                                        Return False
                                    End If
                                    ' CodigoAplicado is required only after Indicador has been
                                    ' accepted as "0" or "1". The three amounts after it accept
                                    ' zero and reject only negatives, checked in the order
                                    ' MontoBase, Porcentaje, Monto.
                                    If (FnCadenaEsNulo(objDescuentoCargoDetalle.CodigoAplicado)) Then
                                        cadenaError = "CodigoAplicado en el DescuentoCargoDetalle del comprobante detalle  es obligatorio en el comprobante"
                                        Return False
                                    End If
                                    If (objDescuentoCargoDetalle.MontoBase < 0) Then
                                        cadenaError = "MontoBase en el DescuentoCargoDetalle del comprobante detalle  no puede ser negativo en el comprobante"
                                        Return False
                                    End If
                                    If (objDescuentoCargoDetalle.Porcentaje < 0) Then
                                        cadenaError = "Porcentaje en el DescuentoCargoDetalle del comprobante detalle  no puede ser negativo en el comprobante"
                                        Return False
                                    End If
                                    If (objDescuentoCargoDetalle.Monto < 0) Then
                                        cadenaError = "Monto en el DescuentoCargoDetalle del comprobante detalle  no puede ser negativo en el comprobante"
                                        Return False
                                    End If

                                End If
                            Next
                        End If
                            ' Unlike the DescuentoCargoDetalle block, the type test here sits
                            ' outside the loop. For credit and debit notes the IGV-level entries
                            ' are not iterated at all.
                            If oGeneral.oENComprobante.TipoComprobante = "01" OrElse oGeneral.oENComprobante.TipoComprobante = "03" Then
                                If objComprobanteDetalle.DescuentoCargoDetalleIGV IsNot Nothing Then
                                    For Each objDescuentoCargoDetalleIGV As ENDescuentoCargoDetalleIGV In objComprobanteDetalle.DescuentoCargoDetalleIGV
                                        If (FnCadenaEsNulo(objDescuentoCargoDetalleIGV.Indicador)) Then
                                            cadenaError = "Indicador en el DescuentoCargoDetalleIGV en el comprobante detalle  es obligatorio en el comprobante"
                                            Return False
                                        End If
                                        ' The same "0" or "1" rule applies to the IGV-level
                                        ' discount or charge lines, which are checked only for
                                        ' types 01 and 03.
                                        If (Not "1" = objDescuentoCargoDetalleIGV.Indicador) AndAlso (Not "0" = objDescuentoCargoDetalleIGV.Indicador) Then
                                            cadenaError = "Indicador en el DescuentoCargoDetalleIGV del comprobante detalle  acepta los valores 0: Descuento, 1: Cargo  en el comprobante"
                                            Return False
                                        End If
                                        ' Monto of zero is accepted for IGV-level discount or
                                        ' charge entries. No base or percentage is checked for
                                        ' them, unlike the line-level DescuentoCargoDetalle
                                        ' entries.
                                        If (objDescuentoCargoDetalleIGV.Monto < 0) Then
                                            cadenaError = "Monto en el DescuentoCargoDetalleIGV del comprobante detalle  debe ser mayor o igual a cero en el comprobante"
                                            Return False
                                        End If
                                    Next
                                End If
                            End If
                            ' Each line that reaches this block must have at least one tax entry.
                            If (objComprobanteDetalle.ComprobanteDetalleImpuestos Is Nothing) Then
                                cadenaError = "ComprobanteDetalleImpuestos es obligatorio en el detalle del comprobante."
                                Return False
                            Else
                                If objComprobanteDetalle.ComprobanteDetalleImpuestos.Count = 0 Then
                                    cadenaError = "ComprobanteDetalleImpuestos es obligatorio en el detalle del comprobante."
                                    Return False
                                End If
                            End If

                            If objComprobanteDetalle.ComprobanteDetalleImpuestos.Count = 0 Then
                                cadenaError = "ComprobanteDetalleImpuestos es obligatorio en el detalle del comprobante."
                                Return False
                            End If

                            ' Each tax entry is checked on its own. A line with several entries
                            ' must satisfy the AfectacionIGV or SistemaISC rule on every one of
                            ' them, not just once across the line.
                            For Each objComprobanteDetalleImpuestos As ENComprobanteDetalleImpuestos In objComprobanteDetalle.ComprobanteDetalleImpuestos
                                ' Exactly one of AfectacionIGV and SistemaISC must be filled on
                                ' each tax line. This check rejects both being set, and the next
                                ' one rejects neither being set.
                                If Not FnCadenaEsNulo(objComprobanteDetalleImpuestos.AfectacionIGV) And Not FnCadenaEsNulo(objComprobanteDetalleImpuestos.SistemaISC) Then
                                    cadenaError = "Solo se puede mandar uno de ellos AfectacionIGV o SistemaISC en el ComprobanteDetalleImpuestos del comprobante detalle en el comprobante"
                                    Return False
                                End If

                                If FnCadenaEsNulo(objComprobanteDetalleImpuestos.AfectacionIGV) And FnCadenaEsNulo(objComprobanteDetalleImpuestos.SistemaISC) Then
                                    cadenaError = "Mandar al menos uno de ellos AfectacionIGV o SistemaISC en el ComprobanteDetalleImpuestos del comprobante detalle en el comprobante"
                                    Return False
                                End If

                                ' ImporteTributo accepts zero. CodigoTributo, DesTributo and
                                ' CodigoUN are then required in that order. CodigoTributo must be
                                ' present before the rate rule below compares it with specific
                                ' codes.
                                If (objComprobanteDetalleImpuestos.ImporteTributo < 0) Then
                                    cadenaError = "ImporteTributo en el ComprobanteDetalleImpuestos del comprobante detalle  debe ser mayor o igual a cero en el comprobante"
                                    Return False
                                End If
                                If (FnCadenaEsNulo(objComprobanteDetalleImpuestos.CodigoTributo)) Then
                                    cadenaError = "CodigoTributo en el ComprobanteDetalleImpuestos del comprobante detalle  es obligatorio en el comprobante"
                                    Return False
                                End If
                                If (FnCadenaEsNulo(objComprobanteDetalleImpuestos.DesTributo)) Then
                                    cadenaError = "DesTributo en el ComprobanteDetalleImpuestos del comprobante detalle  es obligatorio en el comprobante"
                                    Return False
                                End If
                                If FnCadenaEsNulo(objComprobanteDetalleImpuestos.CodigoUN) Then
                                    cadenaError = "CodigoUN en el ComprobanteDetalleImpuestos del comprobante detalle  es obligatorio en el comprobante"
                                    Return False
                                End If

                                ' MontoBase accepts zero and rejects only negatives. It runs
                                ' before the TasaAplicada rules, so a negative base reports this
                                ' message even when the rate is also wrong.
                                If (objComprobanteDetalleImpuestos.MontoBase < 0) Then
                                    cadenaError = "MontoBase en el ComprobanteDetalleImpuestos del comprobante detalle   no puede ser negativo"
                                    Return False
                                End If
                                If (FnCadenaEsNulo(objComprobanteDetalleImpuestos.TasaAplicada)) Then
                                    cadenaError = "TasaAplicada en el ComprobanteDetalleImpuestos del comprobante detalle  es obligatorio en el comprobante"
                                    Return False
                                Else
                                    ' CodigoTributo must be "1000", "1016" or "2000" here for
                                    ' TasaAplicada to need to be strictly above zero. The Not(...
                                    ' AndAlso ...) part is true only for "1000" or "1016", and the
                                    ' OrElse adds "2000". For example, code "1000" with rate 0 is
                                    ' rejected, while code "9997" with rate 0 passes through the
                                    ' Else branch, which only forbids negatives.
                                    If Not (objComprobanteDetalleImpuestos.CodigoTributo <> "1000" AndAlso objComprobanteDetalleImpuestos.CodigoTributo <> "1016") OrElse objComprobanteDetalleImpuestos.CodigoTributo = "2000" Then
                                        ' For the codes selected above, a rate of exactly zero
                                        ' fails here. For example, CodigoTributo "2000" with
                                        ' TasaAplicada 0 returns this message, while the same code
                                        ' with TasaAplicada 1 passes.
                                        If objComprobanteDetalleImpuestos.TasaAplicada <= 0 Then
                                            cadenaError = "TasaAplicada en el ComprobanteDetalleImpuestos del comprobante detalle  no puede ser menor o igual a cero"
                                            Return False
                                        End If
                                    Else
                                        ' Codes outside the selected three accept a zero rate, so
                                        ' only negative values fail here. For example, a
                                        ' TasaAplicada of -1 on any such code returns this
                                        ' message.
                                        If (objComprobanteDetalleImpuestos.TasaAplicada < 0) Then
                                            cadenaError = "TasaAplicada en el ComprobanteDetalleImpuestos del comprobante detalle  no puede ser negativo"
                                            Return False
                                        End If
                                    End If
                                End If
                            Next
                        ' Fishery item dates are checked only on a factura.
                        If (.TipoComprobante = "01") Then
                            ' HidrobiologicoItem is optional. Only its FechaDescarga is inspected,
                            ' and only when present. Other documents with the same item data skip
                            ' the check because of the "01" filter above.
                            If (objComprobanteDetalle.HidrobiologicoItem IsNot Nothing) Then
                                If (Not FnCadenaEsNulo(objComprobanteDetalle.HidrobiologicoItem.FechaDescarga)) Then
                                    If (Not IsValidDate(objComprobanteDetalle.HidrobiologicoItem.FechaDescarga, {"yyyy-MM-dd"})) Then
                                        cadenaError = "La FechaDescarga de la entidad ENHidrobiologicoItem no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                End If
                            End If
                        End If

                        ' Passenger and oil royalty dates are checked only for types 01 and 03.
                        ' All of these fields are optional and are validated only when present.
                        If (.TipoComprobante = "01" OrElse .TipoComprobante = "03") Then

                            If (objComprobanteDetalle.PasajeroItem IsNot Nothing) Then
                                If (Not FnCadenaEsNulo(objComprobanteDetalle.PasajeroItem.HoraProgramado)) Then
                                    If (Not IsValidDate(objComprobanteDetalle.PasajeroItem.HoraProgramado, {"HH:mm:ss", "HH:mm:ssZ"})) Then
                                        cadenaError = "La HoraProgramado de la entidad ENPasajeroItem no tiene el formato correcto (HH:mm:ss o HH:mm:ssZ)."
                                        Return False
                                    End If
                                End If
                                If (Not FnCadenaEsNulo(objComprobanteDetalle.PasajeroItem.FechaProgramado)) Then
                                    If (Not IsValidDate(objComprobanteDetalle.PasajeroItem.FechaProgramado, {"yyyy-MM-dd"})) Then
                                        cadenaError = "La FechaProgramado de la entidad ENPasajeroItem no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                End If
                            End If
                            ' The oil royalty start and end dates are validated independently,
                            ' each only when present. No rule here requires FechaFin to fall after
                            ' FechaInicio or requires both to be sent together.
                            If (objComprobanteDetalle.RegaliaPetrolera IsNot Nothing) Then
                                If (Not FnCadenaEsNulo(objComprobanteDetalle.RegaliaPetrolera.FechaInicio)) Then
                                    If (Not IsValidDate(objComprobanteDetalle.RegaliaPetrolera.FechaInicio, {"yyyy-MM-dd"})) Then
                                        cadenaError = "La FechaInicio de la entidad ENRegaliaPetrolera no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                End If
                                If (Not FnCadenaEsNulo(objComprobanteDetalle.RegaliaPetrolera.FechaFin)) Then
                                    If (Not IsValidDate(objComprobanteDetalle.RegaliaPetrolera.FechaFin, {"yyyy-MM-dd"})) Then
                                        cadenaError = "La FechaFin de la entidad ENRegaliaPetrolera no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                End If
                            End If

                        End If

                        ' Mortgage expense data is checked for every type except boletas ("03").
                        If .TipoComprobante <> "03" Then
                            ' GastosHipotecario is optional, and only FechaOtorgaCredito is
                            ' inspected when it is present. The inner With rebinds the leading dot
                            ' to the mortgage entity, so .FechaOtorgaCredito reads that entity,
                            ' not the comprobante.
                            If (objComprobanteDetalle.GastosHipotecario IsNot Nothing) Then
                                With objComprobanteDetalle.GastosHipotecario
                                    If (Not FnCadenaEsNulo(.FechaOtorgaCredito)) Then
                                        If (Not IsValidDate(.FechaOtorgaCredito, {"yyyy-MM-dd"})) Then
                                            cadenaError = "La FechaOtorgaCredito de la entidad ENGastosHipotecario no tiene el formato correcto (yyyy-MM-dd)."
                                            Return False
                                        End If
                                    End If
                                End With
                            End If
                        End If
                    End With

                Next
            End If
        End If

        ' This check runs after the whole comprobante block. For example, an input with a blank
        ' issuer RUC and no comprobante reports the RUC message, not this one.
        If (oGeneral.oENComprobante Is Nothing) Then
            cadenaError = "No se ha enviado la entidad comprobante."
            Return False
        End If

        ' From here on, a leading dot refers to oENComprobante.
        With oGeneral.oENComprobante
            If (Not (oGeneral.oENComprobante Is Nothing)) Then
                If Not (.redondeo Is Nothing) Then
                    ' At most one rounding amount is allowed, and it must be strictly positive, so
                    ' zero is rejected as well.
                    If (.redondeo.Count > 1) Then
                        cadenaError = "Debe enviar un único monto de redondeo."
                        Return False
                    End If
                    ' Since the count check limits the list to one entry, this loop tests at most
                    ' one amount. For example, MontoRedondeo 0.01 passes and 0 fails.
                    For Each montoRedondeo As ENRedondeo In .redondeo
                        If (montoRedondeo.MontoRedondeo <= 0) Then
                            cadenaError = "El monto de redondeo no debe ser menor o igual a cero."
                            Return False
                        End If
                    Next
                End If
            End If


            ' At most one exchange rate is allowed. Null entries are skipped, and a rate of zero
            ' is accepted.
            If .TipoCambio IsNot Nothing Then
                If .TipoCambio.Count > 1 Then
                    cadenaError = "Solo puede enviar un tipo de cambio."
                    Return False
                End If
                For Each tipoCambio As ENTipoCambio In .TipoCambio
                    If (Not tipoCambio Is Nothing) Then
                        ' The rate is compared only against zero. A value of 0 passes, and any
                        ' negative value, such as -0.5, returns this message.
                        If tipoCambio.TipoCambio < 0 Then
                            cadenaError = "No se puede enviar un tipo cambio negativo."
                            Return False
                        End If
                    End If
                Next
            End If


            ' The empty Then branch skips all perception checks for UBL 2.1 credit and debit
            ' notes. Every other document type, or another version, goes to the Else branch.
            If (.VersionUbl = "2.1") AndAlso (.TipoComprobante = "07" OrElse .TipoComprobante = "08") Then
            Else
                ' Perception data is optional. When present it may hold at most one entry, whose
                ' fields are checked in the order MontoPercepcion, MontoTotal, BasePercepcion,
                ' CodigoRegimen, TasaAplicada. The first failure decides the message.
                If (.ComprobanteMontosAdicionalesPercepcion IsNot Nothing) Then
                    If .ComprobanteMontosAdicionalesPercepcion.Count > 1 Then
                        cadenaError = "Solo se debe enviar un único monto de percepción."
                        Return False
                    End If
                    For Each montoPercepcion As ENComprobanteMontosAdicionalesPercepcion In .ComprobanteMontosAdicionalesPercepcion
                        If (montoPercepcion.MontoPercepcion < 0) Then
                            cadenaError = "El MontoPercepcion en la entidad ENComprobanteMontosAdicionalesPercepcion no debe ser menor a cero."
                            Return False
                        End If
                        If (montoPercepcion.MontoTotal < 0) Then
                            cadenaError = "El MontoTotal en la entidad ENComprobanteMontosAdicionalesPercepcion no debe ser menor a cero."
                            Return False
                        End If
                        ' A series starting with "B" needs BasePercepcion strictly above zero.
                        ' Other series only need it to be zero or more, which is checked next.
                        If (.Serie.StartsWith("B")) AndAlso (montoPercepcion.BasePercepcion <= 0) Then
                            cadenaError = "La BasePercepcion en la entidad ENComprobanteMontosAdicionalesPercepcion debe ser mayor a cero"
                            Return False
                        End If
                        ' For a series not starting with "B", this is the only BasePercepcion
                        ' bound, so zero passes. For example, Serie "F001" with BasePercepcion 0
                        ' is accepted, while Serie "B001" with BasePercepcion 0 was already
                        ' rejected by the stricter test above.
                        If (montoPercepcion.BasePercepcion < 0) Then
                            cadenaError = "El BasePercepcion en la entidad ENComprobanteMontosAdicionalesPercepcion no debe ser menor a cero."
                            Return False
                        End If
                        ' CodigoRegimen is required on the perception entry. Only presence is
                        ' tested, so the regime code is not compared with any list and is not tied
                        ' to TasaAplicada.
                        If (FnCadenaEsNulo(montoPercepcion.CodigoRegimen)) Then
                            cadenaError = "El CodigoRegimen en la entidad ENComprobanteMontosAdicionalesPercepcion no puede ser vacío."
                            Return False
                        End If
                        ' As with BasePercepcion, a "B" series needs a positive rate, and other
                        ' series only need a non-negative one.
                        If (.Serie.StartsWith("B")) AndAlso (montoPercepcion.TasaAplicada <= 0) Then
                            cadenaError = "La TasaAplicada en la entidad ENComprobanteMontosAdicionalesPercepcion debe ser mayor a cero"
                            Return False
                        End If
                        ' For a series not starting with "B", a TasaAplicada of 0 passes this last
                        ' bound. The same value on a "B" series has already returned the stricter
                        ' message above.
                        If (montoPercepcion.TasaAplicada < 0) Then
                            cadenaError = "La TasaAplicada en la entidad ENComprobanteMontosAdicionalesPercepcion no debe ser menor a cero"
                            Return False
                        End If
                    Next
                End If
            End If

            ' Detraction data is skipped for UBL 2.1 credit and debit notes, in the same way as
            ' perception above.
            If (.VersionUbl = "2.1") AndAlso (.TipoComprobante = "07" OrElse .TipoComprobante = "08") Then
            Else
                If (.Detraccion IsNot Nothing) Then


                    ' At most one detraction is allowed. Inside it, at most one NumeroCuenta and
                    ' exactly one Monto are allowed, and Porcentaje and BienesServicios are
                    ' optional but limited to one each.
                    If .Detraccion.Count > 1 Then
                        cadenaError = "Solo se debe enviar una entidad de detracción."
                        Return False
                    End If
                    For Each objDetraccion As ENDetraccion In .Detraccion
                        With objDetraccion
                            If .NumeroCuenta.Count > 1 Then
                                cadenaError = "Solo se debe enviar una entidad de NumeroCuenta de detracción."
                                Return False
                            End If
                            ' Each account entry needs a Valor of at most 100 characters, then a
                            ' CodigoFormaPago. For example, a 101-character Valor fails at the
                            ' length check even when CodigoFormaPago is present.
                            For Each numeroCuentaDetraccion As ENNumeroCuenta In .NumeroCuenta
                                With numeroCuentaDetraccion
                                    If (FnCadenaEsNulo(.Valor)) Then
                                        cadenaError = "No se ha enviado el Valor de NumeroCuenta en la entidad Detraccion."
                                        Return False
                                    End If
                                    If (.Valor.Length > 100) Then
                                        cadenaError = "El Valor de NumeroCuenta en la entidad Detraccion no debe exceder los 100 caracteres."
                                        Return False
                                    End If
                                    If (FnCadenaEsNulo(.CodigoFormaPago)) Then
                                        cadenaError = "No se ha enviado el CodigoFormaPago de NumeroCuenta en la entidad Detraccion."
                                        Return False
                                    End If
                                End With
                            Next
                            ' Monto is required as a collection. Nothing is rejected here, while
                            ' an empty list passes both this test and the count test because the
                            ' loop then compares no entry.
                            If (.Monto Is Nothing) Then
                                cadenaError = "No se ha enviado el monto de la detracción."
                                Return False
                            End If
                            If (.Monto.Count > 1) Then
                                cadenaError = "Solo se debe enviar una entidad de monto de detracción."
                                Return False
                            End If
                            For Each montoDetraccion As ENMonto In .Monto
                                ' A detraction amount of zero is accepted, and only negative
                                ' values fail. Every entry in the list is compared, and the count
                                ' check above limits the list to one.
                                If (montoDetraccion.Valor < 0) Then
                                    cadenaError = "El monto de la detracción no debe ser menor a cero."
                                    Return False
                                End If
                            Next
                            ' Porcentaje is optional. When present it may hold one entry whose
                            ' Valor must not be negative. No upper bound is applied, so a
                            ' percentage above 100 passes.
                            If (.Porcentaje IsNot Nothing) Then
                                If (.Porcentaje.Count > 1) Then
                                    cadenaError = "Solo se debe enviar una entidad de porcentaje de detracción."
                                    Return False
                                End If
                                For Each porcentajeDetraccion As ENPorcentaje In .Porcentaje
                                    If (porcentajeDetraccion.Valor < 0) Then
                                        cadenaError = "El valor de porcentaje no debe ser menor a cero."
                                        Return False
                                    End If
                                Next
                            End If
                            If (.BienesServicios IsNot Nothing) Then
                                If (.BienesServicios.Count > 1) Then
                                    cadenaError = "Solo se debe enviar una entidad de bien servicio de detracción"
                                    Return False
                                End If
                                For Each bienesServiciosDetraccion As ENBienesServicios In .BienesServicios
                                    ' The goods or service value must be strictly positive, so
                                    ' zero is rejected here, unlike the other detraction amounts.
                                    If (bienesServiciosDetraccion.Valor <= 0) Then
                                        cadenaError = "El valor de bien servicio no debe ser menor o igual a cero."
                                        Return False
                                    End If
                                Next
                            End If
                        End With
                    Next
                End If
            End If

            'ENComprobanteGuia
            If (.ComprobanteGuia IsNot Nothing) Then
                ' Each guide reference is checked in the order Serie, Numero, numeric form,
                ' separators, sign, date, TipoDocReferencia. For example, a reference missing both
                ' Serie and TipoDocReferencia reports the Serie message.
                For Each comprobanteGuia As ENComprobanteGuia In .ComprobanteGuia
                    With comprobanteGuia
                        If (FnCadenaEsNulo(.Serie)) Then
                            cadenaError = "No se ha enviado la serie de la entidad ENComprobanteGuia."
                            Return False
                        End If
                        If (FnCadenaEsNulo(.Numero)) Then
                            cadenaError = "No se ha enviado el número de la entidad ENComprobanteGuia."
                            Return False
                        End If
                        ' IsNumeric must pass before the decimal-separator test and the comparison
                        ' with zero. The comparison below converts the string to a number and
                        ' would throw on non-numeric text. For example, "0012" passes, "12.5"
                        ' fails here, and "-3" fails at the zero check.
                        If Not IsNumeric(.Numero) Then
                            cadenaError = "El atributo Numero de la entidad ENComprobanteGuia solo acepta numeros."
                            Return False
                        End If
                        ' This separator test rejects any value that passed IsNumeric but contains
                        ' "." or ",", for example "12.5". Only whole-number text reaches the zero
                        ' comparison that follows.
                        If .Numero.Contains(".") OrElse .Numero.Contains(",") Then
                            cadenaError = "El atributo Numero de la entidad ENComprobanteGuia solo acepta numeros enteros."
                            Return False
                        End If
                        ' Numero is a string, so this comparison relies on implicit numeric
                        ' conversion. It is safe only because IsNumeric has already passed above.
                        If (.Numero <= 0) Then
                            cadenaError = "El atributo Numero de la entidad ENComprobanteGuia no puede ser negativo o cero."
                            Return False
                        End If
                        Dim fechaEntidad As String = .Fecha.ToString()
                        If Not FnCadenaEsNulo(.Fecha) AndAlso Not IsValidDate(.Fecha.ToString("yyyy-MM-dd"), {"yyyy-MM-dd"}) Then
                            cadenaError = "La fecha de la entidad ENComprobanteGuia no tiene el formato correcto (yyyy-MM-dd)."
                            Return False
                        End If
                        ' TipoDocReferencia is the last required field on a guide reference, and
                        ' only presence is tested. Its value is not compared with any list of
                        ' document types.
                        If (FnCadenaEsNulo(.TipoDocReferencia)) Then
                            cadenaError = "No se ha enviado el TipoDocReferencia de la entidad ENComprobanteGuia."
                            Return False
                        End If
                    End With
                Next
            End If

            If (.ComprobanteOtrosDocumentos IsNot Nothing) Then
                For Each comprobanteOtrosDocumentos As ENComprobantesOtrosDocumentos In .ComprobanteOtrosDocumentos

                    With comprobanteOtrosDocumentos
                        ' Type "99" references have their Numero limited to 30 characters. This
                        ' runs before the empty and numeric checks below, so it guards against
                        ' Nothing itself.
                        If (.TipoDocReferencia IsNot Nothing AndAlso .TipoDocReferencia = "99") Then
                            If (.Numero IsNot Nothing) Then
                                ' For example, a 31-character Numero on a type "99" reference
                                ' fails here, while the same value on a reference of another type
                                ' goes on to the numeric checks without a length limit.
                                If (.Numero.Length > 30) Then
                                    cadenaError = "El atributo Numero de la entidad ComprobanteOtrosDocumentos debe contener como máximo 30 caracteres."
                                    Return False
                                End If
                            End If
                        End If

                        ' After the type "99" length rule, other-document references follow the
                        ' same sequence as guide references: Serie, Numero, numeric form,
                        ' separators, sign, then TipoDocReferencia. No date is checked for them.
                        If (FnCadenaEsNulo(.Serie)) Then
                            cadenaError = "No se ha enviado la serie en la entidad comprobante otros."
                            Return False
                        End If
                        If (FnCadenaEsNulo(.Numero)) Then
                            cadenaError = "No se ha enviado el número en la entidad comprobante otros."
                            Return False
                        End If
                        If Not IsNumeric(.Numero) Then
                            cadenaError = "El atributo Numero de la entidad ComprobanteOtrosDocumentos solo acepta numeros."
                            Return False
                        End If
                        If .Numero.Contains(".") OrElse .Numero.Contains(",") Then
                            cadenaError = "El atributo Numero de la entidad ComprobanteOtrosDocumentos solo acepta numeros enteros."
                            Return False
                        End If
                        ' The earlier IsNumeric and separator tests leave only whole-number text
                        ' for this comparison. For example, "0" and "-5" are rejected here, and
                        ' "7" passes.
                        If (.Numero <= 0) Then
                            cadenaError = "El atributo Numero de la entidad ComprobanteOtrosDocumentos no puede ser negativo o cero."
                            Return False
                        End If
                        ' TipoDocReferencia presence is checked last. A reference missing its type
                        ' but holding an invalid Numero reports the Numero message first.
                        If (FnCadenaEsNulo(.TipoDocReferencia)) Then
                            cadenaError = "No se ha enviado el tipo de comprobante en la entidad comprobante otros."
                            Return False
                        End If
                    End With
                Next
            End If

            If (.DescuentoCargoCabecera IsNot Nothing) Then
                For Each descuentoCargoCabecera As ENDescuentoCargoCabecera In .DescuentoCargoCabecera
                    With descuentoCargoCabecera
                        ' Indicador is compared as a number here, while the line-level Indicador
                        ' fields are compared as the strings "0" and "1".
                        If (.Indicador <> 0) AndAlso (.Indicador <> 1) Then
                            cadenaError = "No se ha enviado el indicador en la entidad descuento cargo cabecera (0:Descuento, 1:Cargo)."
                            Return False
                        End If
                        ' Monto of zero is accepted for header discounts and charges on every
                        ' document type. Negative values fail before the type-specific fields are
                        ' looked at.
                        If (.Monto < 0) Then
                            cadenaError = "El monto de la entidad descuento cargo cabecera no debe ser menor a cero."
                            Return False
                        End If
                        ' Credit and debit notes skip CodigoMotivo, PorcentajeAplicado and
                        ' MontoBase, but Indicador and Monto are still checked for every document
                        ' type.
                        If oGeneral.oENComprobante.TipoComprobante <> "07" AndAlso oGeneral.oENComprobante.TipoComprobante <> "08" Then
                            ' For documents other than notes, CodigoMotivo is required and
                            ' PorcentajeAplicado and MontoBase must not be negative. Zero is
                            ' accepted for both amounts.
                            If (FnCadenaEsNulo(.CodigoMotivo)) Then
                                cadenaError = "No se ha enviado el CodigoMotivo de la entidad descuento cargo cabecera."
                                Return False
                            End If
                            If (.PorcentajeAplicado < 0) Then
                                cadenaError = "El PorcentajeAplicado en la entidad DescuentoCargoCabecera no puede ser menor a cero."
                                Return False
                            End If
                            If (.MontoBase < 0) Then
                                cadenaError = "El MontoBase en la entidad DescuentoCargoCabecera no puede ser menor a cero."
                                Return False
                            End If
                        End If
                    End With
                Next
            End If

            ' FechaVencimiento is checked for every document type, while the code and days checks
            ' are skipped for UBL 2.1 notes.
            If (.FormaPago IsNot Nothing) Then
                For Each formaPago As ENFormaPago In .FormaPago
                    With formaPago
                        ' This inner With rebinds the leading dot to the comprobante, so formaPago
                        ' members must be written out in full inside it. The empty Then branch
                        ' skips the code and days checks for UBL 2.1 credit and debit notes.
                        With oGeneral.oENComprobante
                            If (.VersionUbl = "2.1") AndAlso (.TipoComprobante = "07" OrElse .TipoComprobante = "08") Then
                            Else
                                ' CodigoFormaPago is required only outside UBL 2.1 credit and
                                ' debit notes, and only presence is tested. The payment code is
                                ' not compared with any list here.
                                If (FnCadenaEsNulo(formaPago.CodigoFormaPago)) Then
                                    cadenaError = "No se ha enviado el código de la forma de pago."
                                    Return False
                                End If

                                ' DiasVencimiento accepts zero, so a payment due on the same day
                                ' passes. Only negative values are rejected.
                                If (formaPago.DiasVencimiento < 0) Then
                                    cadenaError = "Los días de vencimiento no pueden ser valores menores a cero."
                                    Return False
                                End If
                            End If

                        End With

                        Dim fechaVencimiento As String
                        ' The due date is turned into text so it can be compared with the
                        ' default-date string. An unset date formats to that default and is
                        ' skipped.
                        fechaVencimiento = formaPago.FechaVencimiento.ToString("yyyy-MM-dd")
                        ' "0001-01-01" is the default DateTime value, so an unset FechaVencimiento
                        ' is skipped instead of validated.
                        If (fechaVencimiento <> "0001-01-01") AndAlso Not IsValidDate(fechaVencimiento, {"yyyy-MM-dd"}) Then
                            cadenaError = "La FechaVencimiento de la entidad FormaPago no tiene el formato correcto (yyyy-MM-dd)"
                            Return False
                        End If
                    End With
                Next
            End If

            ' The Then branch is empty, so FISE data is checked only on a factura ("01") or when
            ' VersionUbl is not "2.1".
            If (.VersionUbl = "2.1") AndAlso (.TipoComprobante <> "01") Then
            Else
                If (.Fise IsNot Nothing) Then
                    For Each fise As ENFise In .Fise
                        ' Each FISE entry needs CodigoMotivo, then a non-negative Monto, then a
                        ' non-negative MontoBase. The first failure in that order decides the
                        ' message, and zero is accepted for both amounts.
                        If (FnCadenaEsNulo(fise.CodigoMotivo)) Then
                            cadenaError = "No se ha enviado el código de motivo de la entidad FISE."
                            Return False
                        End If
                        If (fise.Monto < 0) Then
                            cadenaError = "El Monto de la entidad FISE no puede ser menor a cero."
                            Return False
                        End If
                        If (fise.MontoBase < 0) Then
                            cadenaError = "El MontoBase de la entidad FISE no puede ser menor a cero."
                            Return False
                        End If
                    Next

                End If
            End If

            ' This second pass over the detail lines adds GS1, description length and
            ' type-specific checks to those done in the first loop.
            If (.ComprobanteDetalle IsNot Nothing) Then
                For Each detalle As ENComprobanteDetalle In .ComprobanteDetalle
                    With detalle
                        ' EstructuraGTIN and CodigoProductoGS1 must be sent together or both left
                        ' empty.
                        If Not FnCadenaEsNulo(.EstructuraGTIN) And FnCadenaEsNulo(.CodigoProductoGS1) Then
                            ' The two GS1 tests together reject only the mixed cases. For example,
                            ' EstructuraGTIN set with no CodigoProductoGS1 fails this test, the
                            ' reverse fails the next one, and a line with both present or both
                            ' missing passes.
                            cadenaError = "El atributo CodigoProductoGS1 es mandatorio si el EstructuraGTIN tiene un valor a nivel detalle del comprobante"
                            Return False
                        End If

                        If Not FnCadenaEsNulo(.CodigoProductoGS1) And FnCadenaEsNulo(.EstructuraGTIN) Then
                            cadenaError = "El atributo EstructuraGTIN es mandatorio si el CodigoProductoGS1 tiene un valor a nivel detalle del comprobante"
                            Return False
                        End If

                        If (.ImpuestoTotal < 0) Then
                            cadenaError = "El atributo ImpuestoTotal no puede ser menor a cero a nivel detalle del comprobante"
                            Return False
                        End If

                        ' The description may be empty here, because it was already required
                        ' earlier, but it may not exceed 500 characters.
                        If (Not FnCadenaEsNulo(.Descripcion) AndAlso .Descripcion.Length > 500) Then
                            ' For example, a 501-character description fails here, while one of
                            ' exactly 500 characters passes. Length counts characters as sent,
                            ' without trimming.
                            cadenaError = "La descripción del producto no debe exceder los 500 caracteres."
                            Return False
                        End If

                        ' Passenger transport dates are checked only for types 01 and 03.
                        If (oGeneral.oENComprobante.TipoComprobante = "01") OrElse (oGeneral.oENComprobante.TipoComprobante = "03") Then
                            ' TransportePasajero is optional. Its programmed date and time are
                            ' each checked only when present, so a passenger entry with neither
                            ' field passes.
                            If (.TransportePasajero IsNot Nothing) Then
                                With .TransportePasajero
                                    If (Not FnCadenaEsNulo(.FechaProgramado) AndAlso Not IsValidDate(.FechaProgramado, {"yyyy-MM-dd"})) Then
                                        cadenaError = "El atributo FechaProgramado de la entidad transporte pasajero no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                    If (Not FnCadenaEsNulo(.HoraProgramado) AndAlso Not IsValidDate(.HoraProgramado, {"HH:mm:ss", "HH:mm:ssZ"})) Then
                                        cadenaError = "El atributo HoraProgramado de la entidad transporte pasajero no tiene el formato correcto (HH:mm:ss o HH:mm:ssZ)."
                                        Return False
                                    End If
                                End With
                            End If
                        End If

                        ' Lodging, detraction transport and vehicle details are checked only for
                        ' facturas and boletas.
                        If (oGeneral.oENComprobante.TipoComprobante = "01") OrElse (oGeneral.oENComprobante.TipoComprobante = "03") Then
                            ' The empty Then branch means lodging data is checked only when
                            ' HospedajeDetalle is present. Each of its four dates is then
                            ' validated only when sent.
                            If (.HospedajeDetalle Is Nothing) Then
                            Else
                                With .HospedajeDetalle
                                    If (Not FnCadenaEsNulo(.FechaIngresoPais) AndAlso Not IsValidDate(.FechaIngresoPais, {"yyyy-MM-dd"})) Then
                                        cadenaError = "El atributo FechaIngresoPais de la entidad HospedajeDetalle no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                    If (Not FnCadenaEsNulo(.FechaIngreso) AndAlso Not IsValidDate(.FechaIngreso, {"yyyy-MM-dd"})) Then
                                        cadenaError = "El atributo FechaIngreso de la entidad HospedajeDetalle no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                    If (Not FnCadenaEsNulo(.FechaSalida) AndAlso Not IsValidDate(.FechaSalida, {"yyyy-MM-dd"})) Then
                                        cadenaError = "El atributo FechaSalida de la entidad HospedajeDetalle no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                    ' DiasPermanencia accepts zero, so a same-day stay passes.
                                    ' Only negative values are rejected, and no rule ties this
                                    ' count to FechaIngreso or FechaSalida.
                                    If (.DiasPermanencia < 0) Then
                                        cadenaError = "El atributo DiasPermanencia de la entidad HospedajeDetalle no debe ser menor a cero."
                                        Return False
                                    End If
                                    If (Not FnCadenaEsNulo(.FechaConsumo) AndAlso Not IsValidDate(.FechaConsumo, {"yyyy-MM-dd"})) Then
                                        cadenaError = "El atributo FechaConsumo de la entidad HospedajeDetalle no tiene el formato correcto (yyyy-MM-dd)."
                                        Return False
                                    End If
                                End With
                            End If

                            ' Detraction transport detail is optional at two levels.
                            ' DetraccioDetalle and its CargaTransporteDetalle list may each be
                            ' Nothing, and either case skips the whole block without error.
                            If (.DetraccioDetalle IsNot Nothing) Then
                                If (.DetraccioDetalle.CargaTransporteDetalle IsNot Nothing) Then
                                    For Each cargaTransporte As ENCargaTransporteDetalle In .DetraccioDetalle.CargaTransporteDetalle
                                        With cargaTransporte
                                            ' A null entry is skipped before any member is read
                                            ' through the With, so the With itself does not fail
                                            ' on it.
                                            If (cargaTransporte Is Nothing) Then
                                                Continue For
                                            End If
                                            ' The three reference values accept zero and are
                                            ' checked in the order ValorReferencialTrans,
                                            ' ValorReferencialEfectiva, ValorReferencialUtil. The
                                            ' first negative one decides the message.
                                            If (.ValorReferencialTrans < 0) Then
                                                cadenaError = "El atributo ValorReferencialTrans de la entidad CargaTransporteDetalle no debe ser menor a cero."
                                                Return False
                                            End If
                                            If (.ValorReferencialEfectiva < 0) Then
                                                cadenaError = "El atributo ValorReferencialEfectiva de la entidad CargaTransporteDetalle no debe ser menor a cero."
                                                Return False
                                            End If
                                            If (.ValorReferencialUtil < 0) Then
                                                cadenaError = "El atributo ValorReferencialUtil de la entidad CargaTransporteDetalle no debe ser menor a cero."
                                                Return False
                                            End If
                                            ' CargaTramoDetalle is optional. Each non-null leg
                                            ' must have a non-negative ValorReferencial, and null
                                            ' entries are skipped in the same way as null
                                            ' transport entries above.
                                            If (.CargaTramoDetalle IsNot Nothing) Then
                                                For Each cargaTramo As ENCargaTramoDetalle In .CargaTramoDetalle
                                                    With cargaTramo
                                                        If (cargaTramo Is Nothing) Then
                                                            Continue For
                                                        End If
                                                        If (.ValorReferencial < 0) Then
                                                            cadenaError = "El atributo ValorReferencial de la entidad CargaTramoDetalle no debe ser menor a cero."
                                                            Return False
                                                        End If
                                                    End With
                                                Next
                                            End If
                                            ' CargaVehiculoDetalle is optional. Each non-null
                                            ' entry has four amounts that must not be negative,
                                            ' followed by the Indicador rule below.
                                            If (.CargaVehiculoDetalle IsNot Nothing) Then
                                                For Each cargaVehiculo As ENCargaVehiculoDetalle In .CargaVehiculoDetalle
                                                    With cargaVehiculo
                                                        If (cargaVehiculo Is Nothing) Then
                                                            Continue For
                                                        End If
                                                        If (.CargaUtil < 0) Then
                                                            cadenaError = "El atributo CargaUtil de la entidad CargaVehiculoDetalle no debe ser menor a cero."
                                                            Return False
                                                        End If
                                                        If (.CargaTM < 0) Then
                                                            cadenaError = "El atributo CargaTM de la entidad CargaVehiculoDetalle no debe ser menor a cero."
                                                            Return False
                                                        End If
                                                        If (.ValorTM < 0) Then
                                                            cadenaError = "El atributo ValorTM de la entidad CargaVehiculoDetalle no debe ser menor a cero."
                                                            Return False
                                                        End If
                                                        If (.ValorPreliminar < 0) Then
                                                            cadenaError = "El atributo ValorPreliminar de la entidad CargaVehiculoDetalle no debe ser menor a cero."
                                                            Return False
                                                        End If
                                                        ' An Indicador of 0 is accepted as unset, a positive
                                                        ' value must be 1 or 2, and a negative value is
                                                        ' rejected.
                                                        If (.Indicador > 0) Then
                                                            ' For example, Indicador 3 fails here, while 1 and 2
                                                            ' pass. This branch is reached only for positive
                                                            ' values.
                                                            If (.Indicador <> 1) AndAlso (.Indicador <> 2) Then
                                                                cadenaError = "El atributo Indicador de la entidad CargaVehiculoDetalle no debe ser diferente de 1 o 2."
                                                                Return False
                                                            End If
                                                        ElseIf (.Indicador < 0) Then
                                                            cadenaError = "El atributo Indicador de la entidad CargaVehiculoDetalle no debe ser negativo."
                                                            Return False
                                                        End If
                                                    End With
                                                Next
                                            End If
                                        End With
                                    Next
                                End If
                            End If

                            ' The Then branch is empty, so vehicle details are checked only when
                            ' VehiculoItem is present.
                            If (.VehiculoItem Is Nothing) Then
                            Else
                                With .VehiculoItem
                                    ' IsValidDate with the "yyyy" format checks that the value is
                                    ' a four-digit year. Empty values are allowed.
                                    If (Not FnCadenaEsNulo(.AFabricacion) AndAlso Not IsValidDate(.AFabricacion, {"yyyy"})) Then
                                        cadenaError = "El campo AFabricación de la entidad ENVehiculoItem no tiene el formato correcto (yyyy)."
                                        Return False
                                    End If
                                    If (Not FnCadenaEsNulo(.AModelo) AndAlso Not IsValidDate(.AModelo, {"yyyy"})) Then
                                        cadenaError = "El campo AModelo de la entidad ENVehiculoItem no tiene el formato correcto (yyyy)."
                                        Return False
                                    End If
                                    ' Each of the twelve counts and dimensions from Ejes through
                                    ' Ancho accepts zero and rejects only negatives, checked in
                                    ' the order shown. No upper limit is applied to any of them.
                                    If (.Ejes < 0) Then
                                        cadenaError = "El campo Ejes de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Asientos < 0) Then
                                        cadenaError = "El campo Asientos de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Pasajeros < 0) Then
                                        cadenaError = "El campo Pasajeros de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Ruedas < 0) Then
                                        cadenaError = "El campo Ruedas de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Cilindros < 0) Then
                                        cadenaError = "El campo Cilindros de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Cilindrada < 0) Then
                                        cadenaError = "El campo Cilindrada de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.PesoBruto < 0) Then
                                        cadenaError = "El campo PesoBruto de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.PesoNeto < 0) Then
                                        cadenaError = "El campo PesoNeto de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.CargaUtil < 0) Then
                                        cadenaError = "El campo CargaUtil de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Longitud < 0) Then
                                        cadenaError = "El campo Longitud de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Altura < 0) Then
                                        cadenaError = "El campo Altura de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                    If (.Ancho < 0) Then
                                        cadenaError = "El campo Ancho de la entidad ENVehiculoItem no debe ser negativo."
                                        Return False
                                    End If
                                End With
                            End If
                        End If
                    End With
                Next
            End If

            ' The list is walked by index from 0 to Count - 1, so an empty list runs the loop body
            ' zero times. Each entry is checked in the order Codigo, Monto presence, Monto sign.
            If (.ComprobanteMontosAdicionalesOtros IsNot Nothing) Then
                For i As Integer = 0 To (.ComprobanteMontosAdicionalesOtros.Count - 1)
                    ' Comparing a String to Nothing with = in VB is also true for an empty string,
                    ' so "" is rejected here as well.
                    If (.ComprobanteMontosAdicionalesOtros(i).Codigo = Nothing) Then
                        cadenaError = "No se ha enviado El Codigo del valor de venta neto del Comprobante."
                        Return False
                    End If
                    If (.ComprobanteMontosAdicionalesOtros(i).Monto.ToString() = String.Empty) Then
                        cadenaError = "No se ha enviado El Monto del valor de venta neto del Comprobante."
                        Return False
                    End If
                    ' Monto of zero is accepted on additional amounts, and only negative values
                    ' fail this step.
                    If (.ComprobanteMontosAdicionalesOtros(i).Monto() < 0) Then
                        cadenaError = "El Monto de la entidad ComprobanteMontosAdicionalesOtros no puede ser menor a cero."
                        Return False
                    End If
                Next
            End If

            ' AgenteCarga is limited to at most one entry for every document type. Only the count
            ' is tested, and the agent's own fields are not inspected.
            If (.AgenteCarga IsNot Nothing) Then
                If (.AgenteCarga.Count > 1) Then
                    cadenaError = "Solo se debe enviar una entidad de AgenteCarga."
                    Return False
                End If
            End If

            ' MontosTotales is required for every document type, credit and debit notes included.
            ' A Nothing value stops validation here, before any note-specific rules run.
            If (.MontosTotales Is Nothing) Then
                cadenaError = "No se ha enviado la entidad MontosTotales."
                Return False
            Else
                With .MontosTotales
                    ' MontosTotales must carry at least one of Gravado, Gratuito, Exonerado,
                    ' Exportacion or Inafecto. An instance with all five set to Nothing is
                    ' rejected.
                    If ((.Gravado Is Nothing) And (.Gratuito Is Nothing) And (.Exonerado Is Nothing) And (.Exportacion Is Nothing) And (.Inafecto Is Nothing)) Then
                        cadenaError = "Se ha instanciado la entidad MontosTotales pero no se ha enviado ninguna entidad interior."
                        Return False
                    End If

                    ' Within Gravado, Total is checked first, then each optional tax group that is
                    ' present, in the order IGV, ISC, OTROS, IVAP. Groups left as Nothing are
                    ' skipped without error.
                    If (.Gravado IsNot Nothing) Then
                        With .Gravado
                            If (.Total < 0) Then
                                cadenaError = "El total de la entidad Gravado debe ser mayor o igual a cero."
                                Return False
                            End If
                            If (.GravadoIGV IsNot Nothing) Then
                                ' Base, ValorImpuesto and Porcentaje each accept zero and reject
                                ' only negatives. No rule here checks that ValorImpuesto matches
                                ' Base times Porcentaje.
                                If (.GravadoIGV.Base < 0) Then
                                    cadenaError = "La base de la entidad GravadoIGV debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoIGV.ValorImpuesto < 0) Then
                                    cadenaError = "El ValorImpuesto de la entidad GravadoIGV debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoIGV.Porcentaje < 0) Then
                                    cadenaError = "El porcentaje de la entidad GravadoIGV debe ser mayor o igual a cero."
                                    Return False
                                End If
                            End If

                            If (.GravadoISC IsNot Nothing) Then
                                If (.GravadoISC.Base < 0) Then
                                    cadenaError = "La base de la entidad GravadoISC debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoISC.ValorImpuesto < 0) Then
                                    cadenaError = "El ValorImpuesto de la entidad GravadoISC debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoISC.Porcentaje < 0) Then
                                    cadenaError = "El porcentaje de la entidad GravadoIGC debe ser mayor o igual a cero."
                                    Return False
                                End If
                            End If

                            ' GravadoOTROS has no Porcentaje check, unlike the IGV, ISC and IVAP
                            ' groups.
                            If (.GravadoOTROS IsNot Nothing) Then
                                If (.GravadoOTROS.Base < 0) Then
                                    cadenaError = "La base de la entidad GravadoOTROS debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoOTROS.ValorImpuesto < 0) Then
                                    cadenaError = "El ValorImpuesto de la entidad GravadoOTROS debe ser mayor o igual a cero."
                                    Return False
                                End If
                            End If

                            If (.GravadoIVAP IsNot Nothing) Then
                                If (.GravadoIVAP.Base < 0) Then
                                    cadenaError = "La base de la entidad GravadoIVAP debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoIVAP.ValorImpuesto < 0) Then
                                    cadenaError = "El ValorImpuesto de la entidad GravadoIVAP debe ser mayor o igual a cero."
                                    Return False
                                End If
                                If (.GravadoIVAP.Porcentaje < 0) Then
                                    cadenaError = "El porcentaje de la entidad GravadoIVAP debe ser mayor o igual a cero."
                                    Return False
                                End If
                            End If
                        End With
                    End If

                    If (.Inafecto IsNot Nothing) Then
                        ' Only the Total of the Inafecto group is checked. Zero is accepted, so an
                        ' instance present with a zero total still satisfies the
                        ' at-least-one-group rule above.
                        If (.Inafecto.Total < 0) Then
                            cadenaError = "El Total de la entidad Inafecto debe ser mayor o igual a cero."
                            Return False
                        End If
                    End If

                    If (.Exonerado IsNot Nothing) Then
                        ' As with Inafecto, only the Exonerado Total is checked, and zero is
                        ' accepted.
                        If (.Exonerado.Total < 0) Then
                            cadenaError = "El Total de la entidad Exonerado debe ser mayor o igual a cero."
                            Return False
                        End If
                    End If

                    ' A Gratuito block must include GratuitoImpuesto. The other totals groups have
                    ' no required inner entity.
                    If (.Gratuito IsNot Nothing) Then
                        If (.Gratuito.Total < 0) Then
                            cadenaError = "El Total de la entidad Gratuito debe ser mayor o igual a cero."
                            Return False
                        End If

                        If (.Gratuito.GratuitoImpuesto IsNot Nothing) Then
                            ' GratuitoImpuesto Base and ValorImpuesto both accept zero. The
                            ' message for a missing GratuitoImpuesto comes from the Else branch
                            ' below, after the Gratuito Total check.
                            If (.Gratuito.GratuitoImpuesto.Base < 0) Then
                                cadenaError = "La base de la entidad GratuitoImpuesto debe ser mayor o igual a cero."
                                Return False
                            End If
                            If (.Gratuito.GratuitoImpuesto.ValorImpuesto < 0) Then
                                cadenaError = "El ValorImpuesto de la entidad GratuitoImpuesto debe ser mayor o igual a cero."
                                Return False
                            End If
                        Else
                            cadenaError = "El atributo GratuitoImpuesto es mandatorio en la entidad MontosTotales."
                            Return False
                        End If
                    End If

                    If (.Exportacion IsNot Nothing) Then
                        ' Only the Exportacion Total is checked, and zero is accepted, in the same
                        ' way as for Inafecto and Exonerado.
                        If (.Exportacion.Total < 0) Then
                            cadenaError = "El Total de la entidad Exportacion debe ser mayor o igual a cero."
                            Return False
                        End If
                    End If
                End With
            End If

            ' documentoAfectadoConSerie starts False and is set only inside the debit-note motivo
            ' loop below. It stays False for credit notes and for every other document type.
            Dim documentoAfectadoConSerie As Boolean = False

            ' Everything in this block applies only to credit ("07") and debit ("08") notes.
            If (.TipoComprobante = "07" OrElse .TipoComprobante = "08") Then
                ' A series may start with a digit instead of the letter that its document type
                ' expects. Only the first character is compared against this list.
                Dim listadoNumerosPermitidosSerie As String() = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9"}
                ' Motivo data is optional at this point. When it is Nothing on a debit note,
                ' validation still fails later, because the matched-reference list is then empty
                ' and documentoAfectadoConSerie stays False.
                If (.ComprobanteMotivosDocumentos IsNot Nothing) Then
                    ' A note may affect only one document, so at most one motivo is allowed.
                    If (.ComprobanteMotivosDocumentos.Count > 1) Then
                        cadenaError = "La nota solo debe afectar a un solo comprobante."
                        Return False
                    End If
                    For Each _ComprobanteMotivosDocumentos As ENComprobanteMotivoDocumento In .ComprobanteMotivosDocumentos
                        ' The flag is set only for type "08". A credit note with motivo "03"
                        ' leaves it False, so on credit notes SerieDocRef and NumeroDocRef are
                        ' always required.
                        If (.TipoComprobante = "08") Then
                            ' Motivo "03" on a debit note sets documentoAfectadoConSerie. That
                            ' lets SerieDocRef and NumeroDocRef be omitted below and relaxes the
                            ' affected-document check at the end. The flag is never reset, which
                            ' is safe only because the Count check above allows at most one
                            ' motivo.
                            If (_ComprobanteMotivosDocumentos.CodigoMotivoEmision = "03") Then
                                documentoAfectadoConSerie = True
                            End If
                        End If
                        ' Every motivo must include at least one Sustento, and every Sustento must
                        ' have a non-empty text.
                        If (_ComprobanteMotivosDocumentos.Sustentos Is Nothing) Then
                            cadenaError = "No se ha enviado la entidad Sustento en la entidad ComprobanteMotivoDocumento"
                            Return False
                        End If
                        If (_ComprobanteMotivosDocumentos.Sustentos.Count = 0) Then
                            cadenaError = "No se ha enviado la entidad Sustento en la entidad ComprobanteMotivoDocumento"
                            Return False
                        End If
                        For Each doc As ENComprobanteMotivoDocumentoSustento In _ComprobanteMotivosDocumentos.Sustentos
                            If (FnCadenaEsNulo(doc.Sustento)) Then
                                cadenaError = "No se ha enviado el atributo Sustento en la entidad ComprobanteMotivoDocumento"
                                Return False
                            End If
                        Next

                        ' When documentoAfectadoConSerie is set, the affected document's series
                        ' and number become optional. When they are given, they are still
                        ' validated below.
                        If Not (documentoAfectadoConSerie) Then
                            ' For credit notes, and for debit notes whose motivo is not "03",
                            ' SerieDocRef and NumeroDocRef are both required, and the series is
                            ' checked first.
                            If (FnCadenaEsNulo(_ComprobanteMotivosDocumentos.SerieDocRef)) Then
                                cadenaError = "No se ha enviado la serie del comprobante afectado."
                                Return False
                            End If
                            If (FnCadenaEsNulo(_ComprobanteMotivosDocumentos.NumeroDocRef)) Then
                                cadenaError = "No se ha enviado el número del comprobante afectado."
                                Return False
                            End If
                        End If
                        If (Not FnCadenaEsNulo(_ComprobanteMotivosDocumentos.NumeroDocRef)) Then
                            ' NumeroDocRef, when present, goes through the same numeric, separator
                            ' and sign checks used for guide numbers. This applies even when the
                            ' "03" motivo made it optional.
                            If Not IsNumeric(_ComprobanteMotivosDocumentos.NumeroDocRef) Then
                                cadenaError = "El atributo NumeroDocRef de la entidad ComprobanteMotivosDocumentos solo acepta numeros"
                                Return False
                            End If
                            If _ComprobanteMotivosDocumentos.NumeroDocRef.Contains(".") OrElse _ComprobanteMotivosDocumentos.NumeroDocRef.Contains(",") Then
                                cadenaError = "El atributo NumeroDocRef de la entidad ComprobanteMotivosDocumentos solo acepta numeros enteros"
                                Return False
                            End If

                            ' The string is converted to a number for this comparison. The
                            ' IsNumeric check above keeps the conversion from throwing.
                            If (_ComprobanteMotivosDocumentos.NumeroDocRef <= 0) Then
                                cadenaError = "El atributo NumeroDocRef de la entidad ComprobanteMotivosDocumentos no puede ser negativo o cero"
                                Return False
                            End If

                            ' NumeroDocRef may have at most 20 characters, and SerieDocRef at most
                            ' 50 characters.
                            If (_ComprobanteMotivosDocumentos.NumeroDocRef.Length > 20) Then
                                ' For example, a 21-digit NumeroDocRef passes the numeric and sign
                                ' checks above but fails here.
                                cadenaError = "El numero del comprobante Sustento no debe tener más de 20 caracteres."
                                Return False
                            End If
                        End If
                        If (Not FnCadenaEsNulo(_ComprobanteMotivosDocumentos.SerieDocRef)) Then

                            ' For example, a 51-character SerieDocRef fails here, while one of 50
                            ' passes. Length counts characters as sent, without trimming.
                            If (_ComprobanteMotivosDocumentos.SerieDocRef.Length > 50) Then
                                cadenaError = "La Serie del comprobante Sustento no debe tener más de 50 caracteres."
                                Return False
                            End If

                            ' CodigoMotivoEmision is required only when SerieDocRef is present, so
                            ' a motivo sent without a series skips this check.
                            If (FnCadenaEsNulo(_ComprobanteMotivosDocumentos.CodigoMotivoEmision)) Then
                                cadenaError = "No se ha enviado el CodigoMotivoEmision del comprobante afectado."
                                Return False
                            End If
                        End If
                    Next

                End If
                ' The {0} placeholder takes the required letter and {1} takes the referenced
                ' document type.
                Dim errorSerieReferenciado As String = "La serie del comprobante referenciado debe iniciar con la letra {0} o número cuando el tipo de comprobante es {1}."
                ' Each referenced document must have Serie, Numero and TipoComprobante, and Numero
                ' must be whole-number text above zero, before the prefix, length, note-series and
                ' date rules are applied.
                If (.ComprobanteNotaCreditoDocRef IsNot Nothing) Then
                    For Each comprobante As ENComprobanteNotaDocRef In .ComprobanteNotaCreditoDocRef
                        If (FnCadenaEsNulo(comprobante.Serie)) Then
                            cadenaError = "No se ha enviado la serie del comprobante referenciado."
                            Return False
                        End If

                        If (FnCadenaEsNulo(comprobante.Numero)) Then
                            cadenaError = "No se ha enviado el número del comprobante referenciado."
                            Return False
                        End If

                        If Not IsNumeric(comprobante.Numero) Then
                            cadenaError = "El atributo Numero de la entidad ComprobanteNotaCreditoDocRef solo acepta numeros"
                            Return False
                        End If

                        ' Any reference Numero containing "." or "," is rejected here, so only
                        ' whole-number text reaches the zero comparison below.
                        If comprobante.Numero.Contains(".") OrElse comprobante.Numero.Contains(",") Then
                            cadenaError = "El atributo Numero de la entidad ComprobanteNotaCreditoDocRef solo acepta numeros enteros"
                            Return False
                        End If

                        ' Numero is converted implicitly for the comparison with zero. IsNumeric
                        ' and the separator check must stay above this line.
                        If (comprobante.Numero <= 0) Then
                            cadenaError = "El atributo Numero de la entidad ComprobanteNotaCreditoDocRef no puede ser negativo o cero"
                            Return False
                        End If

                        ' TipoComprobante is required before the Select below reads it. A
                        ' reference without a type reports this message rather than any prefix
                        ' message.
                        If (FnCadenaEsNulo(comprobante.TipoComprobante)) Then
                            cadenaError = "No se ha enviado el TipoComprobante del comprobante referenciado."
                            Return False
                        End If

                        ' This Select ties the reference's Serie prefix to the reference's own
                        ' type. Types 01 and 56 need F or a digit, 03 needs B or a digit, and 14
                        ' needs S with no digit allowance. Other types pass.
                        Select Case comprobante.TipoComprobante
                            ' For example, a type "03" reference with Serie "B001" or "0001"
                            ' passes, while "F001" fails. A type "14" reference with Serie "0001"
                            ' fails because no digit allowance applies to it.
                            Case "01", "03", "14", "56"
                                If (comprobante.TipoComprobante = "01" OrElse comprobante.TipoComprobante = "56") Then
                                    If Not comprobante.Serie.StartsWith("F") AndAlso
                                        Not listadoNumerosPermitidosSerie.Contains(comprobante.Serie.Substring(0, 1)) Then

                                        cadenaError = String.Format(errorSerieReferenciado, "F", "'01' o '56'")
                                        Return False
                                    End If
                                End If
                                If (comprobante.TipoComprobante = "03") Then
                                    If Not comprobante.Serie.StartsWith("B") AndAlso
                                        Not listadoNumerosPermitidosSerie.Contains(comprobante.Serie.Substring(0, 1)) Then

                                        cadenaError = String.Format(errorSerieReferenciado, "B", "'03'")
                                        Return False
                                    End If
                                End If
                                If (comprobante.TipoComprobante = "14") Then
                                    If Not comprobante.Serie.StartsWith("S") Then

                                        cadenaError = String.Format("La serie del comprobante referenciado debe iniciar con la letra {0} cuando el tipo de comprobante es {1}.", "S", "'14'")
                                        Return False
                                    End If
                                End If
                        End Select
                        ' A referenced document's number may have at most 20 characters, and its
                        ' series at most 50 characters.
                        If (comprobante.Numero.Length > 20) Then
                            cadenaError = "El numero del comprobante referenciado no debe tener más de 20 caracteres."
                            Return False
                        End If
                        ' The series limit is 50 characters, checked after the 20-character number
                        ' limit, so a reference exceeding both reports the number message.
                        If (comprobante.Serie.Length > 50) Then
                            cadenaError = "La Serie del comprobante referenciado no debe tener más de 50 caracteres."
                            Return False
                        End If

                        Dim errorTipoReferenciado As String = "El tipo de comprobante referenciado debe ser {0} cuando la serie del comprobante empieza con la letra {1}."
                        ' This Select ties the allowed reference types to the prefix of the note's
                        ' own Serie. For example, a note with Serie "F001" may reference "01",
                        ' "12" or "56", but not "03". References of any type outside 01, 03, 12
                        ' and 56 skip this check.
                        Select Case comprobante.TipoComprobante
                            Case "01", "03", "12", "56"
                                If (.Serie.StartsWith("F")) Then
                                    Select Case comprobante.TipoComprobante
                                        Case "01", "12", "56"
                                        Case Else
                                            cadenaError = String.Format(errorTipoReferenciado, "'01', '12' o '56'", "F")
                                            Return False
                                    End Select
                                ElseIf (.Serie.StartsWith("B")) Then
                                    Select Case comprobante.TipoComprobante
                                        Case "03", "12"
                                        Case Else
                                            cadenaError = String.Format(errorTipoReferenciado, "'03' o '12'", "B")
                                            Return False
                                    End Select
                                ElseIf (.Serie.StartsWith("S")) Then
                                    ' Because "14" is not in the outer Case list, a type "14"
                                    ' reference from an "S" note never reaches this inner Select
                                    ' and passes. Types "01", "03" and "56" fail here.
                                    Select Case comprobante.TipoComprobante
                                        Case "12", "14"
                                        Case Else
                                            cadenaError = String.Format(errorTipoReferenciado, "'12' o '14'", "S")
                                            Return False
                                    End Select
                                End If
                        End Select

                        ' The reference date is optional. When it is present, it must be in
                        ' yyyy-MM-dd format.
                        If Not FnCadenaEsNulo(comprobante.FechaDocRef) AndAlso Not IsValidDate(comprobante.FechaDocRef, {"yyyy-MM-dd"}) Then
                            ' The date is passed to IsValidDate as sent. For example, a
                            ' FechaDocRef in a day-first layout is rejected with this message,
                            ' while an absent date skips the test.
                            cadenaError = "La fecha de emisión del comprobante referenciado no tiene el formado correcto (yyyy-MM-dd)."
                            Return False
                        End If
                    Next
                End If

                ' A reference counts as the affected document only when its Serie and Numero both
                ' equal the motivo's SerieDocRef and NumeroDocRef as strings. For example, Numero
                ' "0001" does not match NumeroDocRef "1". Later checks rely on this list being
                ' empty or holding only matched references.
                Dim listaReferenciasNotaConSerie As List(Of ENComprobanteNotaDocRef) =
                        (From notaCreditoDocRef As ENComprobanteNotaDocRef In If(.ComprobanteNotaCreditoDocRef, Enumerable.Empty(Of ENComprobanteNotaDocRef)())
                         Join motivoDocumento As ENComprobanteMotivoDocumento In If(.ComprobanteMotivosDocumentos, Enumerable.Empty(Of ENComprobanteMotivoDocumento)())
                             On notaCreditoDocRef.Serie Equals motivoDocumento.SerieDocRef And
                                notaCreditoDocRef.Numero Equals motivoDocumento.NumeroDocRef
                         Select notaCreditoDocRef).ToList

                Dim errorFaltaComprobanteAfectado As String = "La relación de comprobantes referenciados debe contener al comprobante afectado."
                ' For a debit note without the "03" motivo, at least one reference must match the
                ' affected document. With motivo "03", a match is required only when references
                ' were sent at all.
                If (.TipoComprobante = "08") Then
                    If (Not documentoAfectadoConSerie) Then
                        ' For example, a debit note with motivo "01", SerieDocRef "F001" and
                        ' NumeroDocRef "123" and a single reference "F001"/"0123" fails here,
                        ' because the join compares the numbers as text.
                        If (listaReferenciasNotaConSerie.Count = 0) Then
                            cadenaError = errorFaltaComprobanteAfectado
                            Return False
                        End If
                    Else
                        ' With motivo "03", an absent or empty reference list passes. A non-empty
                        ' list with no matching reference fails with the same message as the
                        ' non-"03" case.
                        If (.ComprobanteNotaCreditoDocRef IsNot Nothing) Then
                            If (.ComprobanteNotaCreditoDocRef.Count > 0) Then
                                If (listaReferenciasNotaConSerie.Count = 0) Then
                                    cadenaError = errorFaltaComprobanteAfectado
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If

                ' This last check reads only the first matched reference, not the whole list.
                ' Unmatched references were subject only to the per-reference rules earlier in
                ' this block.
                Dim errorComprobanteAfectado As String = "La serie del comprobante afectado debe iniciar con la letra {0} o número cuando el tipo de comprobante referenciado es {1}."
                If (.ComprobanteMotivosDocumentos IsNot Nothing) Then
                    If (.ComprobanteMotivosDocumentos.Count > 0) Then
                        ' Only the first motivo is checked against the first matched reference.
                        ' The Count check above allows at most one motivo.
                        Dim _ComprobanteMotivosDocumentos As ENComprobanteMotivoDocumento = .ComprobanteMotivosDocumentos(0)

                        ' With no matched reference this whole check is skipped. For a debit note
                        ' without motivo "03" that case was already rejected above, while a credit
                        ' note with no match passes without this prefix rule.
                        If (listaReferenciasNotaConSerie.Count() >= 1) Then

                            Dim comprobanteNotaCreditoDoc = listaReferenciasNotaConSerie(0)

                            ' Only types "01", "03", "14" and "56" have a prefix rule here. The
                            ' outer and inner Select lists name the same four types, so any other
                            ' matched type passes.
                            Select Case comprobanteNotaCreditoDoc.TipoComprobante
                                Case "01", "03", "14", "56"
                                    Select Case comprobanteNotaCreditoDoc.TipoComprobante
                                        Case "01", "56"
                                            ' The join only keeps references whose Serie equals
                                            ' the motivo's SerieDocRef, so both Serie values
                                            ' checked here are the same string. The F or digit
                                            ' prefix rule therefore applies to that one series.
                                            If Not (_ComprobanteMotivosDocumentos.SerieDocRef.StartsWith("F")) AndAlso
                                                Not (listadoNumerosPermitidosSerie.Contains(comprobanteNotaCreditoDoc.Serie.Substring(0, 1))) Then
                                                cadenaError = String.Format(errorComprobanteAfectado, "F",
                                                                            "'01' o '56'")
                                                Return (False)
                                            End If
                                        ' For example, an affected type "03" document with
                                        ' SerieDocRef "B001" or "0001" passes, while "F001"
                                        ' returns the message naming the letter B.
                                        Case "03"
                                            If Not (_ComprobanteMotivosDocumentos.SerieDocRef.StartsWith("B")) AndAlso
                                                Not (listadoNumerosPermitidosSerie.Contains(comprobanteNotaCreditoDoc.Serie.Substring(0, 1))) Then
                                                cadenaError = String.Format(errorComprobanteAfectado, "B", "'03'")
                                                Return (False)
                                            End If
                                        Case "14"
                                            ' Type "14" has no digit allowance. For example,
                                            ' SerieDocRef "0001" fails here even though it would
                                            ' pass for types "01", "03" and "56".
                                            If Not (_ComprobanteMotivosDocumentos.SerieDocRef.StartsWith("S")) Then
                                                cadenaError = String.Format(
                                                    "La serie del comprobante afectado debe iniciar con la letra {0} cuando el tipo de comprobante referenciado es {1}.",
                                                    "S", "'14'")
                                                Return (False)
                                            End If
                                    End Select
                            End Select
                        End If

                    End If
                End If
            End If

            ' Buyer data is validated only on a factura, and only when Comprador is present.
            If (.TipoComprobante = "01") Then
                ' Comprador is optional even on a factura. When present, its CodigoTipoDocumento
                ' and NumeroDocumento are required, type first, and neither is checked for format.
                If (.Comprador IsNot Nothing) Then
                    If (FnCadenaEsNulo(.Comprador.CodigoTipoDocumento)) Then
                        cadenaError = "No se ha enviado el CodigoTipoDocumento de la entidad ENComprador."
                        Return False
                    End If
                    If (FnCadenaEsNulo(.Comprador.NumeroDocumento)) Then
                        cadenaError = "No se ha enviado el NumeroDocumento de la entidad ENComprador."
                        Return False
                    End If
                End If
            End If

            ' This block uses the entity's TipoComprobante string, not the oTipoComprobante
            ' argument, so its checks follow the document's own code.
            If (.TipoComprobante = "01") OrElse (.TipoComprobante = "03") Then
                If (.InformacionAdicional IsNot Nothing) Then
                    If (Not FnCadenaEsNulo(.InformacionAdicional.TipoGuia)) Then
                        ' TipoGuia is optional. When it is present, it must be exactly "0" or "1".
                        If (.InformacionAdicional.TipoGuia <> "0") AndAlso (.InformacionAdicional.TipoGuia <> "1") Then
                            cadenaError = "El atributo TipoGuia de la entidad InformacionAdicional no debe ser diferente de 0 y 1."
                            Return False
                        End If
                    End If
                End If
                ' Other party, Incoterm and railway payment data are each optional. When any of
                ' them is present, its listed fields are required.
                If (.OtroInvolucrado IsNot Nothing) Then
                    ' The other party's TipoDocumento, NumeroDocumento and RazonSocial are
                    ' required in that order. The first missing one decides the message, and no
                    ' format is checked.
                    If (FnCadenaEsNulo(.OtroInvolucrado.TipoDocumento)) Then
                        cadenaError = "No se ha enviado el TipoDocumento de la entidad ENOtroInvolucrado."
                        Return False
                    End If
                    If (FnCadenaEsNulo(.OtroInvolucrado.NumeroDocumento)) Then
                        cadenaError = "No se ha enviado el NumeroDocumento de la entidad ENOtroInvolucrado."
                        Return False
                    End If
                    If (FnCadenaEsNulo(.OtroInvolucrado.RazonSocial)) Then
                        cadenaError = "No se ha enviado la RazonSocial de la entidad ENOtroInvolucrado."
                        Return False
                    End If
                End If
                If (.Incoterm IsNot Nothing) Then
                    ' Incoterm, when present, needs only a Valor. The value is not compared with
                    ' any list of trade terms here.
                    If (FnCadenaEsNulo(.Incoterm.Valor)) Then
                        cadenaError = "No se ha enviado el Valor de la entidad ENIncoterm."
                        Return False
                    End If
                End If
                If (.FormaPagoFerroviario IsNot Nothing) Then
                    ' Railway payment data, when present, needs FormaPago and then
                    ' NumeroAutorizacion. Both are checked only for presence.
                    If (FnCadenaEsNulo(.FormaPagoFerroviario.FormaPago)) Then
                        cadenaError = "No se ha enviado la FormaPago de la entidad ENFormaPagoFerroviario."
                        Return False
                    End If
                    If (FnCadenaEsNulo(.FormaPagoFerroviario.NumeroAutorizacion)) Then
                        cadenaError = "No se ha enviado el NumeroAutorizacion de la entidad ENFormaPagoFerroviario."
                        Return False
                    End If
                End If
            End If

        End With

        ' This is reached only when every check has passed, and cadenaError keeps whatever value
        ' the caller passed in.
        Return True
    End Function

End Class
