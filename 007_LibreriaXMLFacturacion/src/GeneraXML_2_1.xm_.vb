' Writes the optional ext:UBLExtension blocks of an invoice XML document from an ENComprobante,
' with one private Sub per block, each writing through the XmlTextWriter the caller passes in.
' Every Sub that emits anything opens ext:UBLExtension and ext:ExtensionContent, writes one
' evdaria tree (supervisor, order request, vehicles, cargo agent or template settings), and closes
' every element it opened, so the writer ends at the depth where it started. Because the Subs
' share one writer, the order in which the caller runs them is the order of the blocks in the
' output. The shared _strGrupo field records which Sub is running, so any failure is rethrown with
' that Sub's name in the message.
Imports System.Xml
Partial Public Class GeneraXML_2_1
    Private log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GeneraXML_2_1))
    ''' <summary>
    ''' Set at the start of each Sub and read only in that Sub's Catch, so the error message names
    ''' the block that failed. Because the field is shared by the whole partial class, it holds the
    ''' name of whichever Sub last began.
    ''' </summary>
    Private _strGrupo As String = ""

    ''' <summary>
    ''' Always writes an ext:UBLExtension holding an empty ext:ExtensionContent, whatever the
    ''' comprobante contains, so callers get this slot in the output unconditionally.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_BloqueFirma"
        Try
            'otro uBLExtensions
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                ' The two WriteEndElement calls must match the two starts; a missing one would
                ' leave the writer one level too deep for the next block.
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Only the original message text is carried into the new exception, behind a
            ' "|Proc;name Motivo;" prefix that callers can split on the semicolons.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Emits a supervisor block when the comprobante has a Supervisor and at least one of its name
    ''' or phone passes p_ValidaNuloVacio_Cadena. Each child is then written only if its own check
    ''' passes. For example, a name with no phone gives an AdditionalInformationSupervisor that
    ''' holds only evdaria:Name.
    ''' </summary>
    Private Sub p_Genera_AdditionalInformationSupervisor(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationSupervisor"
        Try
            If comprobante.Supervisor IsNot Nothing Then
                ' Or evaluates both checks, and either one alone is enough to open the wrapper.
                ' The inner checks repeat the same tests, so a wrapper is never opened without at
                ' least one child.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                    'otro uBLExtensions
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationSupervisor")
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Supervisor.Nombre, "evdaria:Name", "Nombre", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Supervisor.Telefono, "evdaria:Telephone", "Telefono", "C")
                        End If
                        ' These three ends close AdditionalInformationSupervisor, ExtensionContent
                        ' and UBLExtension, in that order.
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
    ''' <summary>
    ''' Emits the order request block when there is an order number or a FechaPedido. Each of the
    ''' two children is written only if its own value is present.
    ''' </summary>
    Private Sub p_Genera_AdditionalInformationRequest(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationRequest"
        Try
            ' FechaPedido is tested with IsNot Nothing, so it is a nullable value. A date alone,
            ' with no order number, still opens the block.
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Or comprobante.FechaPedido IsNot Nothing Then
                'otro uBLExtensions
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationRequest")
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Then
                        ModUtil.p_WriteElementString(writer, comprobante.NrodePedido, "evdaria:NroPedido", "NrodePedido", "C")
                    End If
                    If comprobante.FechaPedido IsNot Nothing Then
                        ' The date is written as a four-digit year, two-digit month and two-digit
                        ' day joined by hyphens, with no time part. .Value is read only after the
                        ' Nothing check above.
                        ModUtil.p_WriteElementString(writer, comprobante.FechaPedido.Value.ToString("yyyy-MM-dd"), "evdaria:FechaPedido", "FechaPedido", "C")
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
    ''' <summary>
    ''' Writes one separate ext:UBLExtension per ENVehiculo in comprobante.Vehiculo, each four
    ''' levels deep: UBLExtension, ExtensionContent, AdditionalInformationVehicle, Vehicle. A
    ''' Nothing or empty list writes nothing.
    ''' </summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Vehiculo"
        Dim objwriter As XmlTextWriter
        Try
            ' objwriter refers to the same writer instance as writer. Wrapper elements are started
            ' through objwriter and children are written through writer, and the nesting still
            ' lines up because both names point to one object.
            objwriter = writer
            If comprobante.Vehiculo IsNot Nothing Then
                For Each obj As ENVehiculo In comprobante.Vehiculo
                    objwriter.WriteStartElement("ext:UBLExtension")
                    objwriter.WriteStartElement("ext:ExtensionContent")
                    objwriter.WriteStartElement("evdaria:AdditionalInformationVehicle")
                    objwriter.WriteStartElement("evdaria:Vehicle")
                    ' Serie, and later Motor, Color, Combustible, Carroceria, Traccion,
                    ' Transmision, PotenciaHP, PotenciaKW, TipoNeumatico, Categoria, Clase,
                    ' CargaUtil, PesoBruto, Pasajeros, Asiento and Aro, are passed to
                    ' p_WriteElementString with no presence test. What happens to empty values is
                    ' left to that helper.
                    ModUtil.p_WriteElementString(writer, obj.Serie, "evdaria:Serie", "Seriem", "C")
                    ' Numeric fields are written only when greater than zero, so zero or negative
                    ' values drop the element. For example, AnioModelo 0 omits YearModel, while
                    ' Cilindros 4 writes Cylinder with 4.
                    If obj.AnioModelo > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.AnioModelo, "evdaria:YearModel", "AnioModelo", "C")
                    End If
                    If obj.AnioFabricacion > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.AnioFabricacion, "evdaria:YearManufacture", "AnioFabricacion", "C")
                    End If
                    ModUtil.p_WriteElementString(writer, obj.Motor, "evdaria:Motor", "Motor", "C")
                    ModUtil.p_WriteElementString(writer, obj.Color, "evdaria:Color", "Color", "C")
                    ModUtil.p_WriteElementString(writer, obj.Combustible, "evdaria:Fuel", "Combustible", "C")
                    ModUtil.p_WriteElementString(writer, obj.Carroceria, "evdaria:BodyPart", "Carroceria", "C")
                    If obj.Cilindros > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Cilindros, "evdaria:Cylinder", "Cilindros", "C")
                    End If
                    If obj.Cilindrada > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Cilindrada, "evdaria:Displacement", "Cilindrada", "C")
                    End If
                    ModUtil.p_WriteElementString(writer, obj.Traccion, "evdaria:Wheel", "Traccion", "C")
                    ModUtil.p_WriteElementString(writer, obj.Transmision, "evdaria:Broadcast", "Transmision", "C")
                    If obj.Ruedas > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Ruedas, "evdaria:WheelModel", "Ruedas", "C")
                    End If
                    ModUtil.p_WriteElementString(writer, obj.PotenciaHP, "evdaria:MotorPowerHP", "PotenciaHP", "C")
                    ModUtil.p_WriteElementString(writer, obj.PotenciaKW, "evdaria:MotorPowerKW", "PotenciaKW", "C")
                    If obj.Ejes > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Ejes, "evdaria:NumberAxle", "Ejes", "C")
                    End If
                    ModUtil.p_WriteElementString(writer, obj.TipoNeumatico, "evdaria:TireType", "TipoNeumatico", "C")
                    If obj.Ancho > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Ancho, "evdaria:Width", "Ancho", "C")
                    End If
                    If obj.largo > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.largo, "evdaria:Long", "largo", "C")
                    End If
                    If obj.DistribucionEjes > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.DistribucionEjes, "evdaria:DistributionAxle", "DistribucionEjes", "C")
                    End If
                    If obj.Alto > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Alto, "evdaria:High", "Alto", "C")
                    End If
                    If obj.Puertas > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Puertas, "evdaria:Door", "Puertas", "C")
                    End If
                    ModUtil.p_WriteElementString(writer, obj.Categoria, "evdaria:Category", "Categorias", "C")
                    If obj.Peso > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Peso, "evdaria:weight", "Peso", "C")
                    End If
                    ModUtil.p_WriteElementString(writer, obj.Clase, "evdaria:Class", "Clase", "C")
                    ModUtil.p_WriteElementString(writer, obj.CargaUtil, "evdaria:Payload", "CargaUtil", "C")
                    ModUtil.p_WriteElementString(writer, obj.PesoBruto, "evdaria:GrossWeight", "PesoBruto", "C")
                    ModUtil.p_WriteElementString(writer, obj.Pasajeros, "evdaria:Passengers", "Pasajeros", "C")
                    ModUtil.p_WriteElementString(writer, obj.Asiento, "evdaria:Seats", "Asiento", "C")
                    ModUtil.p_WriteElementString(writer, obj.Aro, "evdaria:rim", "Aro", "C")
                    ' MedidaLlantas goes through p_WriteElementStringNulo instead of the helper
                    ' used for the other fields.
                    ModUtil.p_WriteElementStringNulo(writer, obj.MedidaLlantas, "evdaria:RimSize", "MedidaLlantas", "C")
                    ' From here on, every string field is written only if it passes
                    ' p_ValidaNuloVacio_Cadena, and Kilometro only if it is greater than zero.
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Placa) Then
                        ModUtil.p_WriteElementString(writer, obj.Placa, "evdaria:Plate", "Placa", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Modelo) Then
                        ModUtil.p_WriteElementString(writer, obj.Modelo, "evdaria:Model", "Modelo", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Marca) Then
                        ModUtil.p_WriteElementString(writer, obj.Marca, "evdaria:BrandName", "Marca", "C")
                    End If
                    If obj.Kilometro > 0 Then
                        ModUtil.p_WriteElementString(writer, obj.Kilometro, "evdaria:Kilometres", "Kilometro", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.NroOrdenTrabajo) Then
                        ModUtil.p_WriteElementString(writer, obj.NroOrdenTrabajo, "evdaria:workorder", "NroOrdenTrabajo", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Zona) Then
                        ModUtil.p_WriteElementString(writer, obj.Zona, "evdaria:zone", "Zona", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.NroPedido) Then
                        ModUtil.p_WriteElementString(writer, obj.NroPedido, "evdaria:ordernumber", "NroPedido", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Version) Then
                        ModUtil.p_WriteElementString(writer, obj.Version, "evdaria:Version", "Version", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.FormulaRodante) Then
                        ModUtil.p_WriteElementString(writer, obj.FormulaRodante, "evdaria:Formulates", "FormulaRodante", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.PotenciaMotor) Then
                        ModUtil.p_WriteElementString(writer, obj.PotenciaMotor, "evdaria:EnginePower", "PotenciaMotor", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Asegurado) Then
                        ModUtil.p_WriteElementString(writer, obj.Asegurado, "evdaria:Insured", "Asegurado", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Siniestro) Then
                        ModUtil.p_WriteElementString(writer, obj.Siniestro, "evdaria:Accident", "siniestro", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Poliza) Then
                        ModUtil.p_WriteElementString(writer, obj.Poliza, "evdaria:Policy", "poliza", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Propietario) Then
                        ModUtil.p_WriteElementString(writer, obj.Propietario, "evdaria:Owner", "propietario", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.ModeloMotor) Then
                        ModUtil.p_WriteElementString(writer, obj.ModeloMotor, "evdaria:MotorModel", "ModeloMotor", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.SerieMotor) Then
                        ModUtil.p_WriteElementString(writer, obj.SerieMotor, "evdaria:MotorSerie", "SerieMotor", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.Vin) Then
                        ModUtil.p_WriteElementString(writer, obj.Vin, "evdaria:Vin", "Vin", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(obj.CentroCarga) Then
                        ModUtil.p_WriteElementString(writer, obj.CentroCarga, "evdaria:LoadCenter", "CentroCarga", "C")
                    End If

                    ' These four ends close Vehicle, AdditionalInformationVehicle,
                    ' ExtensionContent and UBLExtension, so each pass of the loop produces one
                    ' complete, closed extension.
                    objwriter.WriteEndElement()
                    objwriter.WriteEndElement()
                    objwriter.WriteEndElement()
                    objwriter.WriteEndElement()
                Next
            End If
            objwriter = Nothing
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Uses only the first ENAgenteCarga in the list. When the list has at least one item, the
    ''' UBLExtension, ExtensionContent and SellerSupplierParty wrappers are written even if every
    ''' field of that item is empty.
    ''' </summary>
    Private Sub p_Genera_AgenteCarga(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AgenteCarga"
        Try
            With writer
                If comprobante.AgenteCarga IsNot Nothing Then
                    If comprobante.AgenteCarga.Count > 0 Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        'AgenteCarga
                        .WriteStartElement("evdaria:SellerSupplierParty")
                        ' Any later items in AgenteCarga are ignored.
                        Dim obj As ENAgenteCarga = comprobante.AgenteCarga(0)
                        ' In VB, comparing a Nothing string with "" counts as equal, so null
                        ' fields are treated like empty ones here. Party is opened only if at
                        ' least one of the nine fields has text.
                        If obj.Ubigeo <> "" Or obj.Calle <> "" Or obj.Urbanizacion <> "" Or obj.Provincia <> "" _
                                Or obj.Departamento <> "" Or obj.Distrito <> "" Or obj.CodPais <> "" _
                                Or obj.NombreComercial <> "" Or obj.Telefono <> "" Then

                            .WriteStartElement("evdaria:Party")
                            ' PostalAddress depends only on the seven address fields. For example,
                            ' if only Telefono is set, Party contains just Contact/Telephone.
                            If obj.Ubigeo <> "" Or obj.Calle <> "" Or obj.Urbanizacion <> "" Or obj.Provincia <> "" _
                                Or obj.Departamento <> "" Or obj.Distrito <> "" Or obj.CodPais <> "" Then
                                .WriteStartElement("evdaria:PostalAddress")
                                ' Once PostalAddress is open, all six address parts are written
                                ' without their own tests. Only the country wrapper below depends
                                ' on its value.
                                ModUtil.p_WriteElementString(writer, obj.Ubigeo, "evdaria:ID", "Codigo Ubigeo", "C")
                                ModUtil.p_WriteElementString(writer, obj.Calle, "evdaria:StreetName", "Direccion completa", "C")
                                ModUtil.p_WriteElementString(writer, obj.Urbanizacion, "evdaria:CitySubdivisionName", "Urbanización", "C")
                                ModUtil.p_WriteElementString(writer, obj.Provincia, "evdaria:CityName", "Provincia", "C")
                                ModUtil.p_WriteElementString(writer, obj.Departamento, "evdaria:CountrySubentity", "Departamento", "C")
                                ModUtil.p_WriteElementString(writer, obj.Distrito, "evdaria:District", "Distrito", "C")
                                ' The country wrapper uses the cac prefix, while its child uses
                                ' evdaria.
                                If obj.CodPais <> "" Then
                                    .WriteStartElement("cac:Country")
                                    ModUtil.p_WriteElementString(writer, obj.CodPais, "evdaria:IdentificationCode", "Codigo de Pais", "C")
                                    .WriteEndElement()
                                End If
                                ' Closes PostalAddress, which keeps the optional PartyLegalEntity
                                ' and Contact elements as siblings under Party.
                                .WriteEndElement()
                            End If

                            If obj.NombreComercial <> "" Then
                                ' As with the country, the wrapper uses the cac prefix and its
                                ' child uses evdaria.
                                .WriteStartElement("cac:PartyLegalEntity")
                                ModUtil.p_WriteElementString(writer, obj.NombreComercial, "evdaria:RegistrationName", "Razon social", "C")
                                .WriteEndElement()
                            End If

                            If obj.Telefono <> "" Then
                                .WriteStartElement("evdaria:Contact")
                                ModUtil.p_WriteElementString(writer, obj.Telefono, "evdaria:Telephone", "Telefono", "C")
                                .WriteEndElement()
                            End If
                            ' Closes Party. It is inside the same If that opened it, so start and
                            ' end stay paired.
                            .WriteEndElement()
                        End If
                        ' These three ends close SellerSupplierParty, ExtensionContent and
                        ' UBLExtension, and run whether or not Party was written.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            ' Unlike the other Subs, this message begins with "|Grupo;" rather than "|Proc;".
            ' Anything that parses the prefix sees a different tag for this block.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Emits an AdditionalTemplate block when any of five presentation fields (template type, logo
    ''' code, language, Code 128 field or retention text) passes p_ValidaNuloVacio_Cadena. The
    ''' children are written only for the fields that pass.
    ''' </summary>
    Private Sub p_Genera_TipoPlantilla(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer
                ' Tipo de Plantilla
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Idioma) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) _
                    OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.GlosaAgenteRetencion) Then
                    'otro uBLExtensions
                    .WriteStartElement("ext:UBLExtension")
                    ' OrElse stops at the first field that passes, and one passing field is enough
                    ' to open the three wrappers.
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalTemplate")
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) Then
                        ' Each child is guarded by the same test used in the opening condition, so
                        ' only populated fields appear. For example, just Idioma set gives an
                        ' AdditionalTemplate with only evdaria:Language.
                        ModUtil.p_WriteElementString(writer, comprobante.TipoPlantilla.ToString, "evdaria:TipoPlantilla", "TipoPlantilla", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) Then
                        ModUtil.p_WriteElementString(writer, comprobante.CodigoLogo, "evdaria:Logo", "Logo", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Idioma) Then
                        ModUtil.p_WriteElementString(writer, comprobante.Idioma, "evdaria:Language", "Idioma", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                        ' The element name is written exactly as evdaria:campoAImagenCode128,
                        ' matching the property name rather than following the English names used
                        ' by the other children.
                        ModUtil.p_WriteElementString(writer, comprobante.campoAImagenCode128, "evdaria:campoAImagenCode128", "Imagen128", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.GlosaAgenteRetencion) Then
                        ModUtil.p_WriteElementString(writer, comprobante.GlosaAgenteRetencion, "evdaria:Retencion", "GlosaAgenteRetencion", "C")
                    End If
                    ' These three ends close AdditionalTemplate, ExtensionContent and
                    ' UBLExtension, so the caller's writer is back at the depth it had before the
                    ' call.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            ' As in the other Subs, the rethrown exception keeps only the original message,
            ' prefixed with this Sub's name from _strGrupo.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
End Class
