' Builds part of an electronic invoice as XML by appending elements to a caller-supplied
' XmlTextWriter. The writer is expected to sit inside an open parent element. On normal completion
' each method closes every element it opened, so the writer ends at the same depth it started.
' Element, attribute and value writing goes through ModUtil helpers, and element names carry the
' "evdaria:" prefix as literal text. Each method first stores its name in the shared _strGrupo
' field, so that any exception is re-raised with that name in its message.
Imports System.Xml

Partial Public Class GeneraBXML_2_1

#Region "Generación Del XML"

    ''' <summary>
    ''' Walks each detraccion and writes three things for it: an AdditionalMonetaryTotal for its
    ''' reference value, an AdditionalProperty for each hydrobiological record, and an
    ''' AdditionalProperty for each filled transport field. After that loop it writes the provider
    ''' and commercialization properties of the comprobante exactly once. The supplier and
    ''' commercialization blocks sit outside the detracciones checks, so they run even when
    ''' detracciones is Nothing or empty.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter,
                                                     ByVal detracciones As List(Of ENDetraccion),
                                                     ByVal comprobante As ENComprobante)

        ' The name is set before the Try so that the catch block can report which group was being
        ' generated.
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"

        ' auxWriter is only ever assigned the same object as writer, so calls made through either
        ' name land in the same stream in the order they are made.
        Dim auxWriter As XmlTextWriter
        Dim bEsValido As Boolean

        ' Set back to False for each detraccion at the start of the reference-value block, so the
        ' ID element can be written once per AdditionalMonetaryTotal.
        Dim bolCodigo As Boolean

        Try
            ' A Nothing or empty list skips only the detraccion loop; execution still continues to
            ' the provider and commercialization sections below.
            If detracciones IsNot Nothing Then
                If detracciones.Count > 0 Then

                    For Each oDetra As ENDetraccion In detracciones

                        '1. tag de Informacion de cuentas para depositos
                        auxWriter = writer

                        ' The flag is cleared only when all three lists are Nothing. A list that
                        ' exists but is empty still counts as present, and in that case its
                        ' filtered copy is empty and nothing is written for it.
                        bEsValido = True
                        If oDetra.Monto Is Nothing And
                           oDetra.Porcentaje Is Nothing And
                           oDetra.ValorReferencial Is Nothing Then
                            bEsValido = False
                        End If

                        If bEsValido Then

                            Dim colEMonto As New List(Of ENMonto)

                            If oDetra.Monto IsNot Nothing Then

                                ' Keeps only entries that the ModUtil check accepts for their
                                ' Codigo and whose Valor is greater than zero. VB's And evaluates
                                ' both operands for every entry. The same filter pattern is
                                ' applied to the percentage and reference-value lists below.
                                colEMonto = oDetra.Monto.Where(Function(eMonto As ENMonto)
                                                                   Return _
                                                                       ModUtil.p_ValidaNuloVacio(eMonto.Codigo) And
                                                                       eMonto.Valor > 0
                                                               End Function).ToList
                            End If

                            Dim colEPorcentaje As New List(Of ENPorcentaje)

                            If oDetra.Porcentaje IsNot Nothing Then

                                colEPorcentaje = oDetra.Porcentaje.Where(Function(ePor As ENPorcentaje)
                                                                             Return _
                                                                                ModUtil.p_ValidaNuloVacio(ePor.Codigo) And
                                                                                ePor.Valor > 0
                                                                         End Function).ToList
                            End If

                            Dim colEValorReferencial As New List(Of ENValorReferencial)

                            If oDetra.ValorReferencial IsNot Nothing Then

                                colEValorReferencial = oDetra.ValorReferencial.Where(Function(eValor As ENValorReferencial)
                                                                                         Return _
                                                                                            ModUtil.p_ValidaNuloVacio(eValor.Codigo) And
                                                                                            eValor.Valor > 0
                                                                                     End Function).ToList
                            End If

                            ' Only the filtered reference-value list decides whether an
                            ' AdditionalMonetaryTotal is written. For example, entries with Valor
                            ' 0 and 150 leave a single survivor, 150, which produces one element.
                            If colEValorReferencial.Count > 0 Then

                                bolCodigo = False

                                auxWriter.WriteStartElement("evdaria:AdditionalMonetaryTotal")

                                'Agregamos el código del monto de detracciones 
                                If oDetra.ValorReferencial IsNot Nothing Then
                                    ' Always true at this point, because the filtered list was
                                    ' taken from this list and has at least one item.
                                    If oDetra.ValorReferencial.Count >= 1 Then
                                        ' The ID and the amount both come from the first entry of
                                        ' the filtered list above.
                                        Dim objEValorReferencial As ENValorReferencial = colEValorReferencial(0)

                                        ' bolCodigo was just set to False, so the ID element is
                                        ' written once, before ReferenceAmount.
                                        If bolCodigo = False Then
                                            ModUtil.p_WriteElementString(writer, objEValorReferencial.Codigo, "evdaria:ID", "CodigoMontoDetraccion", "M")
                                            bolCodigo = True
                                        End If

                                        auxWriter.WriteStartElement("evdaria:ReferenceAmount")

                                        ' The currencyID attribute must follow WriteStartElement
                                        ' directly. XmlWriter accepts attributes only before any
                                        ' content of the element.
                                        ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")

                                        ' Rounds to two decimals and formats with "#0.00", which
                                        ' has no thousands separator and keeps at least one
                                        ' integer digit. For example, 150 becomes "150.00" and 0.5
                                        ' becomes "0.50".
                                        ModUtil.p_WriteValues(writer,
                                                              Math.Round(objEValorReferencial.Valor, 2).ToString("#0.00"),
                                                              "ValorReferenciaDetraccion", "M")

                                        auxWriter.WriteEndElement()
                                    End If
                                End If

                                ' Closes AdditionalMonetaryTotal, which balances the start element
                                ' written above.
                                auxWriter.WriteEndElement()
                            End If
                        End If

                        ' The hydrobiological block does not depend on bEsValido, so it is written
                        ' even for a detraccion that has no amounts.
                        If oDetra.RecursosHidrobiologicos IsNot Nothing Then
                            If oDetra.RecursosHidrobiologicos.Count >= 1 Then
                                ' For each resource, four groups are written in a fixed order:
                                ' names, descriptions, landing places and landing dates. Each item
                                ' becomes its own AdditionalProperty, containing an ID taken from
                                ' the item's Codigo and a Value.
                                For Each objERecurso As ENRecursosHidrobiologicos In oDetra.RecursosHidrobiologicos
                                    'Modificado: 02/08/2019
                                    If objERecurso.RecursosHidrobiologicos_Nombre IsNot Nothing Then
                                        If objERecurso.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                            For Each objRecuso_Nombre As ENRecursosHidrobiologicos_Nombre In objERecurso.RecursosHidrobiologicos_Nombre
                                                ' Each AdditionalProperty is opened and closed
                                                ' around exactly two child elements, ID then Value.
                                                auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                                ModUtil.p_WriteElementString(writer, objRecuso_Nombre.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                                ModUtil.p_WriteElementString(writer, objRecuso_Nombre.Nombre, "evdaria:Value", "NombreRecursosHidrobiologicos_Nombre", "M")

                                                auxWriter.WriteEndElement()
                                            Next
                                        End If
                                    End If
                                    'Hasta aquí: 02/08/2019

                                    If objERecurso.RecursosHidrobiologicos_Descripcion IsNot Nothing Then
                                        If objERecurso.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                            For Each objRecuso_Descripcion As ENRecursosHidrobiologicos_Descripcion In objERecurso.RecursosHidrobiologicos_Descripcion
                                                auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                                ModUtil.p_WriteElementString(writer, objRecuso_Descripcion.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_Descripcion", "M")
                                                ModUtil.p_WriteElementString(writer, objRecuso_Descripcion.Descripcion, "evdaria:Value", "DescripcionRecursosHidrobiologicos_Descripcion", "M")

                                                auxWriter.WriteEndElement()
                                            Next
                                        End If
                                    End If

                                    If objERecurso.RecursosHidrobiologicos_LugarDescarga IsNot Nothing Then
                                        If objERecurso.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                            For Each objRecuso_LugarDescarga As ENRecursosHidrobiologicos_LugarDescarga In objERecurso.RecursosHidrobiologicos_LugarDescarga
                                                auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                                ModUtil.p_WriteElementString(writer, objRecuso_LugarDescarga.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_LugarDescarga", "M")
                                                ModUtil.p_WriteElementString(writer, objRecuso_LugarDescarga.LugarDescarga, "evdaria:Value", "LugarRecursosHidrobiologicos_LugarDescarga", "M")

                                                auxWriter.WriteEndElement()
                                            Next
                                        End If
                                    End If

                                    If objERecurso.RecursosHidrobiologicos_FechaDescarga IsNot Nothing Then
                                        If objERecurso.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                            For Each objRecuso_FechaDescarga As ENRecursosHidrobiologicos_FechaDescarga In objERecurso.RecursosHidrobiologicos_FechaDescarga
                                                auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                                ModUtil.p_WriteElementString(writer, objRecuso_FechaDescarga.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_FechaDescarga", "M")
                                                ' The landing date is formatted as a four-digit
                                                ' year, two-digit month and two-digit day separated
                                                ' by hyphens, whatever the current date format
                                                ' setting is.
                                                ModUtil.p_WriteElementString(writer, objRecuso_FechaDescarga.FechaDescarga.ToString("yyyy-MM-dd"), "evdaria:Value", "LugarRecursosHidrobiologicos_FechaDescarga", "M")

                                                auxWriter.WriteEndElement()
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        'Addendum de Transportes Terrestre de Vehículo Vacío : 16/12/2019
                        '************************************************************************************************************
                        If oDetra.TransporteBienes IsNot Nothing Then
                            ' Each transport entry can produce up to five AdditionalProperty
                            ' elements, each with a fixed ID from 3006 to 3010. A field that is
                            ' empty or not positive is skipped.
                            If oDetra.TransporteBienes.Count > 0 Then

                                For Each objETransporteBienes As ENTransporteBienes In oDetra.TransporteBienes

                                    ' In VB, comparing a string with "" treats Nothing as empty,
                                    ' so a field that is Nothing is skipped here just like an
                                    ' empty one. The same applies to every <> "" check below.
                                    If objETransporteBienes.NumeroMTC <> "" Then

                                        auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                        ' The ID here is a fixed literal rather than a value from
                                        ' the entry. The Value element carries the entry's data.
                                        ModUtil.p_WriteElementString(writer, "3006", "evdaria:ID", "NumeroMTC", "M")
                                        ModUtil.p_WriteElementString(writer, objETransporteBienes.NumeroMTC, "evdaria:Value", "NumeroMTC", "M")

                                        auxWriter.WriteEndElement()
                                    End If

                                    If objETransporteBienes.ConfiguracionVehicular <> "" Then

                                        auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                        ModUtil.p_WriteElementString(writer, "3007", "evdaria:ID", "ConfiguracionVehicular", "M")
                                        ModUtil.p_WriteElementString(writer, objETransporteBienes.ConfiguracionVehicular, "evdaria:Value", "ConfiguracionVehicular", "M")

                                        auxWriter.WriteEndElement()
                                    End If

                                    If objETransporteBienes.PuntoOrigen <> "" Then

                                        auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                        ModUtil.p_WriteElementString(writer, "3008", "evdaria:ID", "PuntoOrigen", "M")
                                        ModUtil.p_WriteElementString(writer, objETransporteBienes.PuntoOrigen, "evdaria:Value", "PuntoOrigen", "M")

                                        auxWriter.WriteEndElement()
                                    End If

                                    If objETransporteBienes.PuntoDestino <> "" Then
                                        auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                        ModUtil.p_WriteElementString(writer, "3009", "evdaria:ID", "PuntoDestino", "M")
                                        ModUtil.p_WriteElementString(writer, objETransporteBienes.PuntoDestino, "evdaria:Value", "PuntoDestino", "M")

                                        auxWriter.WriteEndElement()
                                    End If

                                    ' Only a positive reference value is written; zero and
                                    ' negative values produce no element.
                                    If objETransporteBienes.ValorReferencial > 0 Then
                                        Dim objFormato As New ProcesaFactura

                                        auxWriter.WriteStartElement("evdaria:AdditionalProperty")

                                        ModUtil.p_WriteElementString(writer, "3010", "evdaria:ID", "ValorReferencial", "M")
                                        ' The value is converted with CDec and then formatted by
                                        ' ProcesaFactura.f_transformar_decimales before it is
                                        ' written, unlike the Math.Round formatting used elsewhere
                                        ' in this file.
                                        ModUtil.p_WriteElementString(writer, objFormato.f_transformar_decimales(CDec(objETransporteBienes.ValorReferencial)), "evdaria:Value", "ValorReferencial", "M")


                                        auxWriter.WriteEndElement()
                                    End If
                                Next
                            End If
                        End If

                        ' Clears only the local alias. The caller's writer stays open and is
                        ' reassigned to auxWriter on the next iteration.
                        auxWriter = Nothing
                    Next

                End If

            End If


            ' Reads comprobante directly, so a Nothing comprobante raises an exception here, which
            ' the catch block re-raises with this method's name. Each provider can add
            ' AdditionalProperty elements with fixed IDs 5000 to 5003, one for each non-empty
            ' field.
            If comprobante.Proveedor IsNot Nothing Then
                If comprobante.Proveedor.Count > 0 Then

                    For Each oEProv As ENProveedor In comprobante.Proveedor
                        ' These blocks write through writer itself rather than auxWriter. Since
                        ' both names refer to the same object, the output is identical.
                        If oEProv.NumeroExpediente <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "5000", "evdaria:ID", "NumeroExpediente", "M")
                            ModUtil.p_WriteElementString(writer, oEProv.NumeroExpediente, "evdaria:Value", "NumeroExpediente", "M")

                            writer.WriteEndElement()
                        End If

                        If oEProv.CodigoUnidadEjecutora <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "5001", "evdaria:ID", "CodigoUnidadEjecutora", "M")
                            ModUtil.p_WriteElementString(writer, oEProv.CodigoUnidadEjecutora, "evdaria:Value", "CodigoUnidadEjecutora", "M")

                            writer.WriteEndElement()
                        End If

                        If oEProv.NumeroProcesoSeleccion <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "5002", "evdaria:ID", "NumeroProcesoSeleccion", "M")
                            ModUtil.p_WriteElementString(writer, oEProv.NumeroProcesoSeleccion, "evdaria:Value", "NumeroProcesoSeleccion", "M")

                            writer.WriteEndElement()
                        End If

                        If oEProv.NumeroContrato <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "5003", "evdaria:ID", "NumeroContrato", "M")
                            ModUtil.p_WriteElementString(writer, oEProv.NumeroContrato, "evdaria:Value", "NumeroContrato", "M")

                            writer.WriteEndElement()
                        End If

                    Next
                End If
            End If

            ' Each commercialization entry can add AdditionalProperty elements with fixed IDs 6000
            ' to 6004, in that order, one for each non-empty field.
            If comprobante.Comercializacion IsNot Nothing Then
                If comprobante.Comercializacion.Count > 0 Then
                    For Each oECom As ENComercializacion In comprobante.Comercializacion
                        If oECom.CodigoConcesionMinera <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "6000", "evdaria:ID", "CodigoConcesionMinera", "M")
                            ModUtil.p_WriteElementString(writer, oECom.CodigoConcesionMinera, "evdaria:Value", "CodigoConcesionMinera", "M")

                            writer.WriteEndElement()
                        End If

                        If oECom.NroDeclaracionCompromiso <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "6001", "evdaria:ID", "NroDeclaracionCompromiso", "M")
                            ModUtil.p_WriteElementString(writer, oECom.NroDeclaracionCompromiso, "evdaria:Value", "NroDeclaracionCompromiso", "M")

                            writer.WriteEndElement()
                        End If

                        If oECom.NroRegistroEspecial <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "6002", "evdaria:ID", "NroRegistroEspecial", "M")
                            ModUtil.p_WriteElementString(writer, oECom.NroRegistroEspecial, "evdaria:Value", "NroRegistroEspecial", "M")

                            writer.WriteEndElement()
                        End If

                        If oECom.NroResolucionAutoriza <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "6003", "evdaria:ID", "NroResolucionAutoriza", "M")
                            ModUtil.p_WriteElementString(writer, oECom.NroResolucionAutoriza, "evdaria:Value", "NroResolucionAutoriza", "M")

                            writer.WriteEndElement()
                        End If


                        If oECom.LeyMineral <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")

                            ModUtil.p_WriteElementString(writer, "6004", "evdaria:ID", "LeyMineral", "M")
                            ModUtil.p_WriteElementString(writer, oECom.LeyMineral, "evdaria:Value", "LeyMineral", "M")

                            writer.WriteEndElement()
                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            ' Any failure becomes a plain Exception whose message has the form "|Proc;" plus the
            ' group name, then " Motivo;" plus the original message. Only the message text of the
            ' original exception is carried over.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Writes optional SUNAT blocks from the comprobante. If guide information is present, it
    ''' writes a despatch-advice block holding driver and/or vehicle-brand data. It then writes one
    ''' SUNATCosts block with a road-transport plate for each vehicle that has a usable plate.
    ''' Neither block is written if the ModUtil check rejects all of its source strings.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(ByRef writer As XmlTextWriter,
                                            ByVal listaComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales),
                                            ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales"

        Dim auxWriter As XmlTextWriter

        Try

            ' This name replaces the one set above and is not changed again for the vehicle
            ' section. Any failure in either section therefore reports this group name.
            _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales_InformacionGuia"

            If comprobante.InformacionGuia IsNot Nothing Then

                auxWriter = writer

                ' The outer element opens only if at least one of the two strings passes the
                ' check. This means SUNATEmbededDespatchAdvice is never written empty, while
                ' either of its children can still be missing.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) OrElse
                   ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) Then
                    ' This element stays open while its optional children are written and is
                    ' closed by the WriteEndElement that follows the vehicle-brand block.
                    auxWriter.WriteStartElement("evdaria:SUNATEmbededDespatchAdvice")

                    '//Conductor
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) Then
                        ' Writes the nested path DriverParty, Party, PartyIdentification, ID.
                        auxWriter.WriteStartElement("evdaria:DriverParty")

                        auxWriter.WriteStartElement("evdaria:Party")

                        auxWriter.WriteStartElement("evdaria:PartyIdentification")

                        ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.NroLicencia,
                                                     "evdaria:ID", "Licencia", "M")

                        ' These three end calls close PartyIdentification, Party and DriverParty,
                        ' in that order.
                        auxWriter.WriteEndElement()

                        auxWriter.WriteEndElement()

                        auxWriter.WriteEndElement()

                    End If

                    '//Vehículo
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) Then
                        ' SUNATRoadTransport holds only BrandName. It is a sibling of DriverParty
                        ' inside the despatch-advice element.
                        auxWriter.WriteStartElement("evdaria:SUNATRoadTransport")

                        ModUtil.p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoMarca, "evdaria:BrandName", "Marca", "C")

                        auxWriter.WriteEndElement()
                    End If

                    ' Closes SUNATEmbededDespatchAdvice. This call sits inside the same If as the
                    ' start call, which keeps the writer balanced when the element was not
                    ' written.
                    auxWriter.WriteEndElement()

                End If

                auxWriter = Nothing

            End If

            'Tag del Vehículo : 22/05/2017
            If comprobante.Vehiculo IsNot Nothing Then
                ' A Nothing vehicle list skips this block, and an empty list makes the loop write
                ' nothing.
                auxWriter = writer

                For Each objEVehiculo As ENVehiculo In comprobante.Vehiculo
                    ' The Nothing test runs before the ModUtil check, so that check is only called
                    ' with a non-Nothing plate.
                    If objEVehiculo.Placa IsNot Nothing Then
                        If ModUtil.p_ValidaNuloVacio_Cadena(objEVehiculo.Placa) Then
                            ' Each qualifying vehicle gets its own SUNATCosts element containing
                            ' RoadTransport and LicensePlateID, closed by the two end calls below.
                            auxWriter.WriteStartElement("evdaria:SUNATCosts")

                            auxWriter.WriteStartElement("evdaria:RoadTransport")

                            ModUtil.p_WriteElementString(writer, objEVehiculo.Placa, "evdaria:LicensePlateID", "Placa", "C")

                            auxWriter.WriteEndElement()

                            auxWriter.WriteEndElement()
                        End If
                    End If
                Next

                auxWriter = Nothing
            End If

        Catch ex As Exception
            ' The message uses the "|Grupo;" label instead of "|Proc;", followed by the group
            ' name, " Motivo;" and the original message.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Writes one AdditionalMonetaryTotal for each additional amount whose code passes the ModUtil
    ''' check and is not one of the excluded codes. Each element holds the code as ID, followed by
    ''' up to three optional amounts in this order: ReferenceAmount, PayableAmount, TotalAmount.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter,
                                                            ByVal listaComprobanteMontosAdicionales As List(Of ENComprobanteMontosAdicionales),
                                                            ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"

        Try

            ' The list itself must not be Nothing. For Each over Nothing throws, and the catch
            ' block re-raises that error with this method's name.
            For Each oMontosAdd As ENComprobanteMontosAdicionales In listaComprobanteMontosAdicionales

                ' Codes 1001 to 1005, 2001, 2003 and 3001 are skipped without any output. For
                ' example, a code of "2002" that the ModUtil check accepts produces an element,
                ' while "1001" produces nothing.
                Dim auxWriter As XmlTextWriter = writer

                'A partir de la version 2.1 ya no irá dentro del tag: 
                ' |--> Devolcemos 16/10/2019---Iniciamos todo esto
                If (ModUtil.p_ValidaNuloVacio(oMontosAdd.Codigo) _
                    AndAlso oMontosAdd.Codigo <> "2003" _
                    AndAlso oMontosAdd.Codigo <> "1001" _
                    AndAlso oMontosAdd.Codigo <> "1002" _
                    AndAlso oMontosAdd.Codigo <> "1003" _
                    AndAlso oMontosAdd.Codigo <> "1004" _
                    AndAlso oMontosAdd.Codigo <> "2001" _
                    AndAlso oMontosAdd.Codigo <> "3001" _
                    AndAlso oMontosAdd.Codigo <> "1005") Then
                    'Devolcemos 16/10/2019---Iniciamos todo esto

                    auxWriter.WriteStartElement("evdaria:AdditionalMonetaryTotal")

                    ' ID is written first, so that it comes before the optional amount children.
                    ModUtil.p_WriteElementString(writer, oMontosAdd.Codigo, "evdaria:ID", "Codigo", "M")

                    'monto de Base Percepcion
                    If Val(oMontosAdd.BasePercepcion) > 0 Then
                        ' Reached only when Val reads BasePercepcion as greater than zero. Val
                        ' parses leading numeric text, so zero, negative values, or text without a
                        ' leading number leave ReferenceAmount out.
                        auxWriter.WriteStartElement("evdaria:ReferenceAmount")

                        ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")

                        ' The base is written as CStr of the stored value, with no rounding and no
                        ' "#0.00" formatting, unlike the other two amounts.
                        ModUtil.p_WriteValues(writer,
                                              CStr(oMontosAdd.BasePercepcion),
                                              "BasePercepcion", "C")

                        auxWriter.WriteEndElement()
                    End If

                    'monto TotalPercep 
                    If oMontosAdd.MontoTotal >= 0 Then
                        ' The test is >= 0, so a zero total is still written, as "0.00". A
                        ' negative total is left out.
                        auxWriter.WriteStartElement("evdaria:PayableAmount")

                        ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")

                        ModUtil.p_WriteValues(writer,
                                              Math.Round(oMontosAdd.MontoTotal, 2).ToString("#0.00"),
                                              "MontoTotal", "M")

                        auxWriter.WriteEndElement()
                    End If

                    'monto de Cargo
                    If oMontosAdd.MontoPercepcion > 0 Then
                        ' Only a strictly positive percepción amount produces TotalAmount. For
                        ' example, 12.345 is rounded to two decimals and formatted with "#0.00"
                        ' before it is written.
                        auxWriter.WriteStartElement("evdaria:TotalAmount")

                        ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")

                        ModUtil.p_WriteValues(writer,
                                              Math.Round(oMontosAdd.MontoPercepcion, 2).ToString("#0.00"),
                                              "MontoPercepcion", "M")

                        auxWriter.WriteEndElement()
                    End If

                    ' Closes AdditionalMonetaryTotal. It sits inside the same If as the start
                    ' call, so skipped codes leave no open element behind.
                    auxWriter.WriteEndElement()

                End If


                ' Clears only the local alias declared for this iteration. The caller's writer is
                ' not closed.
                auxWriter = Nothing

            Next

        Catch ex As Exception
            ' Any failure is re-raised as a plain Exception whose message has the form "|Proc;"
            ' plus this method's name, then " Motivo;" plus the original message.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region


End Class
