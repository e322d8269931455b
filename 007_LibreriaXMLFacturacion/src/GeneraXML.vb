' Writes optional UBL extension blocks for an electronic invoice onto a shared XmlTextWriter. Each
' method takes the writer and an ENComprobante and writes zero or more ext:UBLExtension /
' ext:ExtensionContent wrappers, each around one payload element. Leaf values go through
' p_WriteElementString (once through p_WriteElementStringNulo), and the presence of string fields
' is decided by p_ValidaNuloVacio_Cadena. Every method records its own name in _strGrupo on entry
' and, on any failure, rethrows an Exception whose message carries that name. Within each method
' every start element is matched by an end element, so the writer leaves at the depth it had on
' entry and the groups can be called one after another.
Imports System.Xml
Imports log4net
Partial Public Class GeneraXML
    Private log As ILog = LogManager.GetLogger(GetType(GeneraXML))

    ''' <summary>
    ''' Holds the name of the group method now writing. Each method overwrites it on entry and reads
    ''' it only in its catch block to build the error message, so it reflects the last group
    ''' entered, not a call chain.
    ''' </summary>
    Private _strGrupo As String = ""

#Region "Metodos_DE_Grupos_GENERALES"

    ''' <summary>
    ''' Ignores the comprobante and always writes the same output. WriteEndElement on an element
    ''' with no content gives the short form, so the result is an ext:UBLExtension holding a
    ''' self-closing ext:ExtensionContent.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_BloqueFirma"
        Try
            With writer
                '--------------------INICIO NODO sac:Signature---------------------------------
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteEndElement()
                .WriteEndElement()
                '--------------------FIN NODO sac:Signature------------------------------------
            End With
        Catch ex As Exception
            ' The new message is "|Proc;" + group name + " Motivo;" + the original message. Only
            ' the text is carried over: the original exception is not attached as an inner
            ' exception, so its type and stack trace are lost to callers.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "Metodos_DE_Grupos_ADICIONALES"

    Private Sub p_Genera_AdditionalInformationSupervisor(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationSupervisor"
        Try
            ' A null Supervisor writes nothing at all, not even the extension wrappers.
            If comprobante.Supervisor IsNot Nothing Then
                ' Or evaluates both checks, and the block opens when at least one field passes.
                ' For example, with Nombre filled and Telefono blank the output is a block holding
                ' only cbc:Name.
                If p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Or p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalInformationSupervisor")
                        If p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Then
                            Call p_WriteElementString(writer, comprobante.Supervisor.Nombre, "cbc:Name", "Nombre", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                            Call p_WriteElementString(writer, comprobante.Supervisor.Telefono, "cbc:Telephone", "Telefono", "C")
                        End If
                        ' These three ends close AdditionalInformationSupervisor, ExtensionContent
                        ' and UBLExtension, innermost first. The count must stay equal to the
                        ' three starts above, or every later group would be written nested inside
                        ' this one.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With
                End If
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    Private Sub p_Genera_AdditionalInformationRequest(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationRequest"
        Try
            ' The block is written when there is an order number or FechaPedido has a value. A
            ' null date alone does not open it.
            If p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Or comprobante.FechaPedido.HasValue Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalInformationRequest")
                    If p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Then
                        ' Both leaves in this group use the cac: prefix, unlike the cbc: leaves
                        ' used in the other groups.
                        Call p_WriteElementString(writer, comprobante.NrodePedido, "cac:NroPedido", "NrodePedido", "C")
                    End If
                    If comprobante.FechaPedido.HasValue Then
                        ' The nullable date is formatted as a four-digit year, two-digit month and
                        ' two-digit day joined by hyphens. The time part is dropped.
                        Call p_WriteElementString(writer, comprobante.FechaPedido.Value.ToString("yyyy-MM-dd"), "cac:FechaPedido", "FechaPedido", "C")
                    End If

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>Agrega datos del vehiculo a la factura</summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Vehiculo"
        Try
            With writer
                ' A null Vehiculo list writes nothing, and an empty list also writes nothing
                ' because the loop never runs. Each ENVehiculo gets its own full UBLExtension
                ' wrapper, so two vehicles produce two sibling extensions, each with one
                ' sac:Vehicle.
                If comprobante.Vehiculo Is Nothing Then
                Else
                    For Each objVehiculo As ENVehiculo In comprobante.Vehiculo
                        '--------------------INICIO NODO sac:AdditionalInformationVehicle---------------------------------
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationVehicle")
                        ' The order of the calls below fixes the order of the children inside
                        ' sac:Vehicle. Moving a call changes the layout of the produced document.
                        .WriteStartElement("sac:Vehicle")

                        ' Serie, Motor, Color, Combustible, Carroceria, Traccion and Transmision
                        ' are passed to p_WriteElementString with no presence check of their own.
                        Call p_WriteElementString(writer, objVehiculo.Serie, "cbc:Serie", "Seriem", "C")

                        ' For numeric fields, zero or less means absent. An AnioModelo of 0 writes
                        ' no cbc:YearModel, while any positive year writes it.
                        If objVehiculo.AnioModelo > 0 Then
                            Call p_WriteElementString(writer, objVehiculo.AnioModelo, "cbc:YearModel", "AnioModelo", "C")
                        End If

                        If objVehiculo.AnioFabricacion > 0 Then
                            Call p_WriteElementString(writer, objVehiculo.AnioFabricacion, "cbc:YearManufacture", "AnioFabricacion", "C")
                        End If

                        Call p_WriteElementString(writer, objVehiculo.Motor, "cbc:Motor", "Motor", "C")

                        Call p_WriteElementString(writer, objVehiculo.Color, "cbc:Color", "Color", "C")

                        Call p_WriteElementString(writer, objVehiculo.Combustible, "cbc:Fuel", "Combustible", "C")

                        Call p_WriteElementString(writer, objVehiculo.Carroceria, "cbc:BodyPart", "Carroceria", "C")

                        ' The same greater-than-zero rule applies to Cilindros, Cilindrada,
                        ' Ruedas, Ejes, Ancho, largo, DistribucionEjes, Alto, Puertas, Peso and
                        ' Kilometro. For example, Ejes = 0 omits cbc:NumberAxle and Ejes = 2
                        ' writes it.
                        If objVehiculo.Cilindros > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Cilindros, "cbc:Cylinder", "Cilindros", "C")
                        End If


                        If objVehiculo.Cilindrada > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Cilindrada, "cbc:Displacement", "Cilindrada", "C")
                        End If


                        Call p_WriteElementString(writer, objVehiculo.Traccion, "cbc:Wheel", "Traccion", "C")

                        Call p_WriteElementString(writer, objVehiculo.Transmision, "cbc:Broadcast", "Transmision", "C")

                        If objVehiculo.Ruedas > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Ruedas, "cbc:WheelModel", "Ruedas", "C")
                        End If


                        ' PotenciaHP and PotenciaKW are not gated, unlike the numeric fields
                        ' guarded by a greater-than-zero test.
                        Call p_WriteElementString(writer, objVehiculo.PotenciaHP, "cbc:MotorPowerHP", "PotenciaHP", "C")

                        Call p_WriteElementString(writer, objVehiculo.PotenciaKW, "cbc:MotorPowerKW", "PotenciaKW", "C")

                        If objVehiculo.Ejes > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Ejes, "cbc:NumberAxle", "Ejes", "C")
                        End If


                        Call p_WriteElementString(writer, objVehiculo.TipoNeumatico, "cbc:TireType", "TipoNeumatico", "C")

                        If objVehiculo.Ancho > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Ancho, "cbc:Width", "Ancho", "C")
                        End If


                        If objVehiculo.largo > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.largo, "cbc:Long", "largo", "C")
                        End If


                        If objVehiculo.DistribucionEjes > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.DistribucionEjes, "cbc:DistributionAxle", "DistribucionEjes", "C")
                        End If

                        If objVehiculo.Alto > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Alto, "cbc:High", "Alto", "C")
                        End If


                        If objVehiculo.Puertas > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Puertas, "cbc:Door", "Puertas", "C")
                        End If


                        Call p_WriteElementString(writer, objVehiculo.Categoria, "cbc:Category", "Categorias", "C")

                        If objVehiculo.Peso > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Peso, "cbc:weight", "Peso", "C")
                        End If


                        ' Clase, CargaUtil, PesoBruto, Pasajeros, Asiento and Aro are also passed
                        ' on with no check.
                        Call p_WriteElementString(writer, objVehiculo.Clase, "cbc:Class", "Clase", "C")

                        Call p_WriteElementString(writer, objVehiculo.CargaUtil, "cbc:Payload", "CargaUtil", "C")

                        Call p_WriteElementString(writer, objVehiculo.PesoBruto, "cbc:GrossWeight", "PesoBruto", "C")

                        Call p_WriteElementString(writer, objVehiculo.Pasajeros, "cbc:Passengers", "Pasajeros", "C")

                        Call p_WriteElementString(writer, objVehiculo.Asiento, "cbc:Seats", "Asiento", "C")

                        Call p_WriteElementString(writer, objVehiculo.Aro, "cbc:rim", "Aro", "C")

                        ' MedidaLlantas is the only vehicle field sent through
                        ' p_WriteElementStringNulo. The arguments are in the same order as for
                        ' p_WriteElementString.
                        Call p_WriteElementStringNulo(writer, objVehiculo.MedidaLlantas, "cbc:RimSize", "MedidaLlantas", "C")

                        ' From Placa to the end of the vehicle, every string field is written only
                        ' when p_ValidaNuloVacio_Cadena passes for it.
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Placa) Then
                            Call p_WriteElementString(writer, objVehiculo.Placa, "cbc:Plate", "Placa", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Modelo) Then
                            Call p_WriteElementString(writer, objVehiculo.Modelo, "cbc:Model", "Modelo", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Marca) Then
                            Call p_WriteElementString(writer, objVehiculo.Marca, "cbc:BrandName", "Marca", "C")
                        End If

                        If objVehiculo.Kilometro > 0.00 Then
                            Call p_WriteElementString(writer, objVehiculo.Kilometro, "cbc:Kilometres", "Kilometro", "C")
                        End If


                        If p_ValidaNuloVacio_Cadena(objVehiculo.NroOrdenTrabajo) Then
                            Call p_WriteElementString(writer, objVehiculo.NroOrdenTrabajo, "cbc:workorder", "NroOrdenTrabajo", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Zona) Then
                            Call p_WriteElementString(writer, objVehiculo.Zona, "cbc:zone", "Zona", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.NroPedido) Then
                            Call p_WriteElementString(writer, objVehiculo.NroPedido, "cbc:ordernumber", "NroPedido", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Version) Then
                            Call p_WriteElementString(writer, objVehiculo.Version, "cbc:Version", "Version", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(objVehiculo.FormulaRodante) Then
                            Call p_WriteElementString(writer, objVehiculo.FormulaRodante, "cbc:Formulates", "FormulaRodante", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.PotenciaMotor) Then
                            Call p_WriteElementString(writer, objVehiculo.PotenciaMotor, "cbc:EnginePower", "PotenciaMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Asegurado) Then
                            Call p_WriteElementString(writer, objVehiculo.Asegurado, "cbc:Insured", "Asegurado", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Siniestro) Then
                            Call p_WriteElementString(writer, objVehiculo.Siniestro, "cbc:Accident", "siniestro", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Poliza) Then
                            Call p_WriteElementString(writer, objVehiculo.Poliza, "cbc:Policy", "poliza", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Propietario) Then
                            Call p_WriteElementString(writer, objVehiculo.Propietario, "cbc:Owner", "propietario", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.ModeloMotor) Then
                            Call p_WriteElementString(writer, objVehiculo.ModeloMotor, "cbc:MotorModel", "ModeloMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.SerieMotor) Then
                            Call p_WriteElementString(writer, objVehiculo.SerieMotor, "cbc:MotorSerie", "SerieMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.Vin) Then
                            Call p_WriteElementString(writer, objVehiculo.Vin, "cbc:Vin", "Vin", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(objVehiculo.CentroCarga) Then
                            Call p_WriteElementString(writer, objVehiculo.CentroCarga, "cbc:LoadCenter", "CentroCarga", "C")
                        End If

                        ' These four ends close Vehicle, AdditionalInformationVehicle,
                        ' ExtensionContent and UBLExtension. They run on every iteration, so each
                        ' vehicle's block is complete before the next one starts.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    Next
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    Private Sub p_Genera_AgenteCarga(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AgenteCarga"
        Try
            With writer
                ' A null or empty AgenteCarga list writes nothing. A list with at least one entry
                ' always writes the three outer wrappers, whatever the entry contains.
                If comprobante.AgenteCarga IsNot Nothing AndAlso comprobante.AgenteCarga.Count > 0 Then
                    '--------------------INICIO NODO cac:SellerSupplierParty---------------------------------
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:SellerSupplierParty")
                    ' Only the first agent is used; any further entries in the list are ignored.
                    Dim ogAgentecarga As ENAgenteCarga = comprobante.AgenteCarga(0)
                    ' In VB a string compared with "" treats Nothing as equal to "", so null
                    ' properties count as empty here. cac:Party opens when any of these nine
                    ' fields has text. If all nine are empty, the output is the wrappers around an
                    ' empty cac:SellerSupplierParty.
                    If ogAgentecarga.Ubigeo <> "" Or
                       ogAgentecarga.Calle <> "" Or
                       ogAgentecarga.Urbanizacion <> "" Or
                       ogAgentecarga.Provincia <> "" Or
                       ogAgentecarga.Departamento <> "" Or
                       ogAgentecarga.Distrito <> "" Or
                       ogAgentecarga.CodPais <> "" Or
                       ogAgentecarga.NombreComercial <> "" Or
                       ogAgentecarga.Telefono <> "" Then
                        .WriteStartElement("cac:Party")
                        ' cac:PostalAddress opens when any of the seven address fields has text.
                        ' NombreComercial and Telefono alone do not open it.
                        If ogAgentecarga.Ubigeo <> "" Or
                           ogAgentecarga.Calle <> "" Or
                           ogAgentecarga.Urbanizacion <> "" Or
                           ogAgentecarga.Provincia <> "" Or
                           ogAgentecarga.Departamento <> "" Or
                           ogAgentecarga.Distrito <> "" Or
                           ogAgentecarga.CodPais <> "" Then
                            .WriteStartElement("cac:PostalAddress")
                            ' Once the address opens, all six address leaves are passed on
                            ' unconditionally. An agent with only Calle set still hands empty
                            ' Ubigeo, Urbanizacion and the other values to p_WriteElementString.
                            Call p_WriteElementString(writer, ogAgentecarga.Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")
                            Call p_WriteElementString(writer, ogAgentecarga.Calle, "cbc:StreetName", "Direccion completa", "C")
                            Call p_WriteElementString(writer, ogAgentecarga.Urbanizacion, "cbc:CitySubdivisionName", "Urbanización", "C")
                            Call p_WriteElementString(writer, ogAgentecarga.Provincia, "cbc:CityName", "Provincia", "C")
                            Call p_WriteElementString(writer, ogAgentecarga.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                            Call p_WriteElementString(writer, ogAgentecarga.Distrito, "cbc:District", "Distrito", "C")
                            ' cac:Country is added only when CodPais has text, even though CodPais
                            ' also counted toward opening the address.
                            If ogAgentecarga.CodPais <> "" Then
                                .WriteStartElement("cac:Country")
                                Call p_WriteElementString(writer, ogAgentecarga.CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If
                        If ogAgentecarga.NombreComercial <> "" Then
                            .WriteStartElement("cac:PartyLegalEntity")
                            Call p_WriteElementString(writer, ogAgentecarga.NombreComercial, "cbc:RegistrationName", "Razon social", "C")
                            .WriteEndElement()
                        End If
                        If ogAgentecarga.Telefono <> "" Then
                            .WriteStartElement("cac:Contact")
                            Call p_WriteElementString(writer, ogAgentecarga.Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement()
                        End If
                        ' Closes cac:Party, which is opened only inside this If, so it stays
                        ' balanced when the Party is skipped.
                        .WriteEndElement()
                    End If
                    ' These close SellerSupplierParty, ExtensionContent and UBLExtension. They sit
                    ' outside the Party test because their starts are also outside it.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                End If
            End With

        Catch ex As Exception
            ' Unlike the other groups, this message starts with "|Grupo;" instead of "|Proc;".
            ' Anything that parses these messages sees a different tag for this group.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    Private Sub p_Genera_TipoPlantilla(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer

                ' By De Morgan, the condition "not all four fail, or the glosa passes" means "at
                ' least one of the five fields passes". For example, with only Idioma set the
                ' block holds just cac:Language. With all five failing, nothing is written.
                If Not (p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) = False AndAlso
                   p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) = False AndAlso
                    p_ValidaNuloVacio_Cadena(comprobante.Idioma) = False AndAlso
                    p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) = False) OrElse
                   p_ValidaNuloVacio_Cadena(comprobante.GlosaAgenteRetencion) = True Then

                    '--------------------INICIO NODO cac:AdditionalTemplate---------------------------------
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalTemplate")
                    ' Each of the five leaves is tested again on its own, so only the fields that
                    ' pass appear inside cac:AdditionalTemplate. All of them use the cac: prefix.
                    If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) Then
                        Call p_WriteElementString(writer, comprobante.TipoPlantilla.ToString(), "cac:TipoPlantilla", "TipoPlantilla", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) Then
                        Call p_WriteElementString(writer, comprobante.CodigoLogo, "cac:Logo", "Logo", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.Idioma) Then
                        Call p_WriteElementString(writer, comprobante.Idioma, "cac:Language", "Idioma", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                        Call p_WriteElementString(writer, comprobante.campoAImagenCode128, "cac:campoAImagenCode128", "Imagen128", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.GlosaAgenteRetencion) Then
                        Call p_WriteElementString(writer, comprobante.GlosaAgenteRetencion, "cac:Retencion", "GlosaAgenteRetencion", "C")
                    End If

                    ' These close AdditionalTemplate, ExtensionContent and UBLExtension, matching
                    ' the three starts inside the same If.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    '--------------------FIN NODO cac:AdditionalTemplate------------------------------------
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "Metodos_DE_Grupos_TOTALES"
#End Region

End Class
