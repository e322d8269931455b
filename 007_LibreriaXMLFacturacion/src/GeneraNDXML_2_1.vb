' Writes custom evdaria extension blocks into a UBL XML document through a shared XmlTextWriter:
' vehicle data, free print texts, branch data, template settings, document alias codes and an
' extension with no content. Each private Sub takes the writer and an ENComprobante. It opens
' ext:UBLExtension, ext:ExtensionContent and one evdaria element, writes child elements through
' the ModUtil helpers, and then closes the same three levels. This leaves the writer at the depth
' where it started, so the next section becomes a sibling. Most sections first check whether there
' is anything to write and emit nothing otherwise. Each method stores its name in _strGrupo and
' rethrows any failure as a new Exception whose message carries that name and the original
' message.
Imports Libreria.XML.Facturacion.ModUtil

Partial Public Class GeneraNDXML_2_1

    ''' <summary>
    ''' Logger obtained in the constructor for this class type; the shown methods report failures by
    ''' throwing rather than by logging.
    ''' </summary>
    Dim log As log4net.ILog
    ''' <summary>
    ''' Name of the section being written. Each method sets it at its start, and it is read only
    ''' when building the rethrown error message. As per-instance state, it holds the name of the
    ''' last method entered on this object.
    ''' </summary>
    Dim _strGrupo As String

    ''' <summary>
    ''' Gets the logger for this class and clears the section name, so a message built before any
    ''' section runs carries an empty name.
    ''' </summary>
    Public Sub New()
        log = log4net.LogManager.GetLogger(GetType(GeneraNDXML_2_1))
        _strGrupo = ""
    End Sub

#Region "EXTENSION - BLOQUE DE FIRMA"
    ''' <summary>
    ''' Writes one ext:UBLExtension whose ext:ExtensionContent has no children. The comprobante
    ''' argument is never read, so the output is identical for every document.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_BloqueFirma"
        Try

            With writer

                .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteEndElement()
                .WriteEndElement()

            End With

        Catch ex As Exception
            ' Builds a message of the form "|Proc;<method> Motivo;<original message>"; only the
            ' message text of the caught exception is carried into the new one.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "4.-EXTENSION - INFORMACION ADICIONAL DEL VEHICULO"
    ''' <summary>
    ''' Writes one complete extension per ENVehiculo, so three vehicles give three sibling
    ''' ext:UBLExtension elements, each holding one evdaria:Vehicle. A Nothing list and an empty
    ''' list both write nothing.
    ''' </summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Vehiculo"
        Try

            With writer

                If comprobante.Vehiculo IsNot Nothing Then

                    For Each item As ENVehiculo In comprobante.Vehiculo

                        ' Each pass opens four levels here and closes the same four after the last
                        ' field, so every vehicle ends at the depth where the loop started.
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationVehicle")

                        .WriteStartElement("evdaria:Vehicle")

                        ' Serie, Motor, Color, Combustible, Carroceria and the other fields
                        ' without a guard go to p_WriteElementString whatever their value; that
                        ' helper decides what an empty value produces.
                        p_WriteElementString(writer, item.Serie, "evdaria:Serie", "Seriem", "C")

                        ' Numeric fields are written only when strictly positive. For example,
                        ' AnioModelo 0 or -3 leaves out evdaria:YearModel, while 5 writes it.
                        If item.AnioModelo > 0 Then
                            p_WriteElementString(writer, item.AnioModelo, "evdaria:YearModel", "AnioModelo", "C")
                        End If

                        ' Applies the same positive-only rule as a negated test: AnioFabricacion 0
                        ' or -1 is skipped, and 1 or more is written.
                        If Not item.AnioFabricacion <= 0 Then
                            p_WriteElementString(writer, item.AnioFabricacion, "evdaria:YearManufacture", "AnioFabricacion", "C")
                        End If
                        p_WriteElementString(writer, item.Motor, "evdaria:Motor", "Motor", "C")
                        p_WriteElementString(writer, item.Color, "evdaria:Color", "Color", "C")
                        p_WriteElementString(writer, item.Combustible, "evdaria:Fuel", "Combustible", "C")
                        p_WriteElementString(writer, item.Carroceria, "evdaria:BodyPart", "Carroceria", "C")

                        If item.Cilindros > 0 Then
                            p_WriteElementString(writer, item.Cilindros, "evdaria:Cylinder", "Cilindros", "C")
                        End If

                        If item.Cilindrada > 0 Then
                            p_WriteElementString(writer, item.Cilindrada, "evdaria:Displacement", "Cilindrada", "C")
                        End If

                        p_WriteElementString(writer, item.Traccion, "evdaria:Wheel", "Traccion", "C")

                        p_WriteElementString(writer, item.Transmision, "evdaria:Broadcast", "Transmision", "C")

                        If item.Ruedas > 0 Then
                            p_WriteElementString(writer, item.Ruedas, "evdaria:WheelModel", "Ruedas", "C")
                        End If

                        ' PotenciaHP and PotenciaKW are passed on with no positive check, unlike
                        ' Cilindros, Ejes or Peso.
                        p_WriteElementString(writer, item.PotenciaHP, "evdaria:MotorPowerHP", "PotenciaHP", "C")
                        p_WriteElementString(writer, item.PotenciaKW, "evdaria:MotorPowerKW", "PotenciaKW", "C")

                        If item.Ejes > 0 Then
                            p_WriteElementString(writer, item.Ejes, "evdaria:NumberAxle", "Ejes", "C")
                        End If

                        p_WriteElementString(writer, item.TipoNeumatico, "evdaria:TireType", "TipoNeumatico", "C")

                        If item.Ancho > 0 Then
                            p_WriteElementString(writer, item.Ancho, "evdaria:Width", "Ancho", "C")
                        End If

                        If item.largo > 0 Then
                            p_WriteElementString(writer, item.largo, "evdaria:Long", "largo", "C")
                        End If

                        If item.DistribucionEjes > 0 Then
                            p_WriteElementString(writer, item.DistribucionEjes, "evdaria:DistributionAxle", "DistribucionEjes", "C")
                        End If

                        If item.Alto > 0 Then
                            p_WriteElementString(writer, item.Alto, "evdaria:High", "Alto", "C")
                        End If

                        If item.Puertas > 0 Then
                            p_WriteElementString(writer, item.Puertas, "evdaria:Door", "Puertas", "C")
                        End If

                        p_WriteElementString(writer, item.Categoria, "evdaria:Category", "Categorias", "C")

                        If item.Peso > 0 Then
                            p_WriteElementString(writer, item.Peso, "evdaria:weight", "Peso", "C")
                        End If

                        p_WriteElementString(writer, item.Clase, "evdaria:Class", "Clase", "C")
                        p_WriteElementString(writer, item.CargaUtil, "evdaria:Payload", "CargaUtil", "C")
                        p_WriteElementString(writer, item.PesoBruto, "evdaria:GrossWeight", "PesoBruto", "C")
                        p_WriteElementString(writer, item.Pasajeros, "evdaria:Passengers", "Pasajeros", "C")
                        p_WriteElementString(writer, item.Asiento, "evdaria:Seats", "Asiento", "C")
                        p_WriteElementString(writer, item.Aro, "evdaria:rim", "Aro", "C")
                        ' This is the only vehicle field sent to p_WriteElementStringNulo instead
                        ' of p_WriteElementString.
                        p_WriteElementStringNulo(writer, item.MedidaLlantas, "evdaria:RimSize", "MedidaLlantas", "C")

                        ' From Placa onward, text fields are emitted only when
                        ' p_ValidaNuloVacio_Cadena accepts them, so each of these elements may be
                        ' absent for a given vehicle.
                        If p_ValidaNuloVacio_Cadena(item.Placa) Then
                            p_WriteElementString(writer, item.Placa, "evdaria:Plate", "Placa", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.Modelo) Then
                            p_WriteElementString(writer, item.Modelo, "evdaria:Model", "Modelo", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.Marca) Then
                            p_WriteElementString(writer, item.Marca, "evdaria:BrandName", "Marca", "C")
                        End If

                        If item.Kilometro > 0 Then
                            p_WriteElementString(writer, item.Kilometro, "evdaria:Kilometres", "Kilometro", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.NroOrdenTrabajo) Then
                            p_WriteElementString(writer, item.NroOrdenTrabajo, "evdaria:workorder", "NroOrdenTrabajo", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.Zona) Then
                            p_WriteElementString(writer, item.Zona, "evdaria:zone", "Zona", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.NroPedido) Then
                            p_WriteElementString(writer, item.NroPedido, "evdaria:ordernumber", "NroPedido", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.Version) Then
                            p_WriteElementString(writer, item.Version, "evdaria:Version", "Version", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.FormulaRodante) Then
                            p_WriteElementString(writer, item.FormulaRodante, "evdaria:Formulates", "FormulaRodante", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.PotenciaMotor) Then
                            p_WriteElementString(writer, item.PotenciaMotor, "evdaria:EnginePower", "PotenciaMotor", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.ModeloMotor) Then
                            p_WriteElementString(writer, item.ModeloMotor, "evdaria:MotorModel", "ModeloMotor", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.SerieMotor) Then
                            p_WriteElementString(writer, item.SerieMotor, "evdaria:MotorSerie", "SerieMotor", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(item.CentroCarga) Then
                            p_WriteElementString(writer, item.CentroCarga, "evdaria:LoadCenter", "CentroCarga", "C")
                        End If

                        ' This closes evdaria:Vehicle. The three calls after it close
                        ' AdditionalInformationVehicle, ExtensionContent and UBLExtension.
                        .WriteEndElement()

                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()

                    Next

                End If

            End With

        Catch ex As Exception
            ' Uses the same error form as the other sections. An exception thrown part-way through
            ' leaves the elements opened for the current vehicle unclosed on the writer.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "5.- EXTENSION - INFORMACION ADICIONAL PARA LA REPRESENTACION IMPRESA"

    ''' <summary>
    ''' Collects the ENTexto entries that have at least one filled field and writes them all into a
    ''' single evdaria:FreeText extension. Each filled field becomes one FreeTextN child, where N
    ''' matches the TextoN property.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Texto"
        ' Stays True unless the filter keeps at least one entry, and it alone decides whether the
        ' FreeText extension is written.
        Dim blnVacio As Boolean = True
        Try

            With writer
                If comprobante.Texto IsNot Nothing Then
                    ' A Nothing list and an empty list both skip the section with no output.
                    If comprobante.Texto.Count > 0 Then

                        ' Example for the filter below: an entry whose only filled field is
                        ' Texto12 fails the grouped test over Texto1 to Texto9, but passes the
                        ' Texto12 check. It is therefore kept and later writes only
                        ' evdaria:FreeText12.
                        Dim lTexto As List(Of ENTexto) = New List(Of ENTexto)

                        ' An entry is kept when any of Texto1 to Texto9 passes
                        ' p_ValidaNuloVacio, or when any of Texto10 to Texto15 passes it.
                        lTexto = comprobante.Texto.Where(Function(eTexto) Not (Not p_ValidaNuloVacio(
                                            eTexto.Texto1) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto2) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto3) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto4) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto5) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto6) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto7) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto8) AndAlso
                                            Not p_ValidaNuloVacio(eTexto.Texto9)) OrElse
                                            p_ValidaNuloVacio(eTexto.Texto10) OrElse
                                            p_ValidaNuloVacio(eTexto.Texto11) OrElse
                                            p_ValidaNuloVacio(eTexto.Texto12) OrElse
                                            p_ValidaNuloVacio(eTexto.Texto13) OrElse
                                            p_ValidaNuloVacio(eTexto.Texto14) OrElse
                                            p_ValidaNuloVacio(eTexto.Texto15)).ToList

                        ' The FreeText extension is written only when at least one entry
                        ' survived the filter, so an all-empty text list adds no empty
                        ' evdaria:FreeText wrapper.
                        If lTexto.Count > 0 Then blnVacio = False

                        If Not blnVacio Then

                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:FreeText")

                            ' All surviving entries share one evdaria:FreeText element. Two
                            ' entries that both fill Texto1 therefore produce two sibling
                            ' FreeText1 elements in the same wrapper.
                            For Each eTexto As ENTexto In lTexto

                                ' Inclusion in lTexto was decided with p_ValidaNuloVacio, while
                                ' each child here is checked with p_ValidaNuloVacio_Cadena. The
                                ' fifteen checks run independently, so an entry writes only its
                                ' accepted fields, always in the order FreeText1 to FreeText15.
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto1) Then
                                    .WriteStartElement("evdaria:FreeText1")

                                    ' Content goes through p_WriteCData rather than
                                    ' p_WriteElementString, with "Texto_libre_1" as the label
                                    ' argument; the same pattern repeats for each numbered field.
                                    p_WriteCData(writer, eTexto.Texto1, "Texto_libre_1", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto2) Then
                                    .WriteStartElement("evdaria:FreeText2")

                                    p_WriteCData(writer, eTexto.Texto2, "Texto_libre_2", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto3) Then
                                    .WriteStartElement("evdaria:FreeText3")

                                    p_WriteCData(writer, eTexto.Texto3, "Texto_libre_3", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto4) Then
                                    .WriteStartElement("evdaria:FreeText4")

                                    p_WriteCData(writer, eTexto.Texto4, "Texto_libre_4", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto5) Then
                                    .WriteStartElement("evdaria:FreeText5")

                                    p_WriteCData(writer, eTexto.Texto5, "Texto_libre_5", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto6) Then
                                    .WriteStartElement("evdaria:FreeText6")

                                    p_WriteCData(writer, eTexto.Texto6, "Texto_libre_6", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto7) Then
                                    .WriteStartElement("evdaria:FreeText7")

                                    p_WriteCData(writer, eTexto.Texto7, "Texto_libre_7", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto8) Then
                                    .WriteStartElement("evdaria:FreeText8")

                                    p_WriteCData(writer, eTexto.Texto8, "Texto_libre_8", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto9) Then
                                    .WriteStartElement("evdaria:FreeText9")

                                    p_WriteCData(writer, eTexto.Texto9, "Texto_libre_9", "C")

                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto10) Then
                                    .WriteStartElement("evdaria:FreeText10")

                                    p_WriteCData(writer, eTexto.Texto10, "Texto_libre_10", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto11) Then
                                    .WriteStartElement("evdaria:FreeText11")

                                    p_WriteCData(writer, eTexto.Texto11, "Texto_libre_11", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto12) Then
                                    .WriteStartElement("evdaria:FreeText12")

                                    p_WriteCData(writer, eTexto.Texto12, "Texto_libre_12", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto13) Then
                                    .WriteStartElement("evdaria:FreeText13")

                                    p_WriteCData(writer, eTexto.Texto13, "Texto_libre_13", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto14) Then
                                    .WriteStartElement("evdaria:FreeText14")

                                    p_WriteCData(writer, eTexto.Texto14, "Texto_libre_14", "C")

                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto15) Then
                                    .WriteStartElement("evdaria:FreeText15")

                                    p_WriteCData(writer, eTexto.Texto15, "Texto_libre_15", "C")

                                    .WriteEndElement()
                                End If

                            Next

                            ' Closes evdaria:FreeText, ext:ExtensionContent and ext:UBLExtension
                            ' once, after all entries, matching the three opens made before the
                            ' loop.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()

                        End If

                    End If
                End If

            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "6.- EXTENSION INFORMACION ADICIONAL DE SUCURSAL"

    ''' <summary>
    ''' Writes one evdaria:branch extension per ENSucursal, but only when at least one branch has at
    ''' least one field accepted by p_ValidaNuloVacio_Cadena.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Sucursal"

        Try

            With writer

                Dim valida_Sucursal As Boolean = False

                ' A Nothing list and an empty list both produce no output.
                If comprobante.Sucursal IsNot Nothing Then
                    If comprobante.Sucursal.Count > 0 Then

                        'VALIDAMOS SI LA SUCURSAL TIENE VALOR S
                        For Each item As ENSucursal In comprobante.Sucursal

                            ' Or, unlike OrElse, evaluates all seven checks for the branch before
                            ' deciding. The first branch that passes ends the scan.
                            If p_ValidaNuloVacio_Cadena(item.Direccion) Or
                            p_ValidaNuloVacio_Cadena(item.Distrito) Or
                            p_ValidaNuloVacio_Cadena(item.Provincia) Or
                            p_ValidaNuloVacio_Cadena(item.Departamento) Or
                            p_ValidaNuloVacio_Cadena(item.Telefono) Or
                            p_ValidaNuloVacio_Cadena(item.Nombre) Or
                            p_ValidaNuloVacio_Cadena(item.Fax) Then

                                valida_Sucursal = True
                                Exit For
                            End If

                        Next

                        ' Once any single branch qualifies, every branch is written, including
                        ' branches with no data. For example, branch A with only Direccion set and
                        ' branch B with every field Nothing give two extensions, and the second
                        ' holds an empty evdaria:branch.
                        If valida_Sucursal Then

                            For Each item As ENSucursal In comprobante.Sucursal

                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:branch")


                                ' These six fields are written whenever they are not Nothing, so
                                ' an empty string still reaches p_WriteElementString. Fax alone
                                ' uses the stricter p_ValidaNuloVacio_Cadena test.
                                If item.Direccion IsNot Nothing Then
                                    p_WriteElementString(writer, item.Direccion, "evdaria:address", "Direccion", "C")
                                End If

                                If item.Distrito IsNot Nothing Then
                                    p_WriteElementString(writer, item.Distrito, "evdaria:district", "Distrito", "C")
                                End If

                                If item.Provincia IsNot Nothing Then
                                    p_WriteElementString(writer, item.Provincia, "evdaria:province", "Provincia", "C")
                                End If

                                If item.Departamento IsNot Nothing Then
                                    p_WriteElementString(writer, item.Departamento, "evdaria:department", "Departamento", "C")
                                End If

                                If item.Telefono IsNot Nothing Then
                                    p_WriteElementString(writer, item.Telefono, "evdaria:phone", "Telefono", "C")
                                End If

                                If item.Nombre IsNot Nothing Then
                                    p_WriteElementString(writer, item.Nombre, "evdaria:Branchname", "Nombre", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(item.Fax) Then
                                    p_WriteElementString(writer, item.Fax, "evdaria:fax", "Fax", "C")
                                End If

                                ' Closes branch, ExtensionContent and UBLExtension for this entry,
                                ' so each branch is a separate sibling extension.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()

                            Next

                        End If
                    End If

                End If


            End With
        Catch ex As Exception
            ' This section starts its message with "|Grupo;" instead of the "|Proc;" used by the
            ' other sections, so anything reading these messages meets both prefixes.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

#Region "9.- EXT.- ÁREA DE DATOS ADICIONALES PARA LA GESTIÓN DE LA PLANTILLA DEL COMPROBANTE DE PAGO."

    ''' <summary>
    ''' Writes evdaria:AdditionalTemplate only when at least one of TipoPlantilla, CodigoLogo,
    ''' Idioma or campoAImagenCode128 passes p_ValidaNuloVacio_Cadena. The same check is then
    ''' repeated for each field, so only accepted fields become children. For example, with only
    ''' Idioma set, the wrapper holds just evdaria:Language.
    ''' </summary>
    Private Sub p_Genera_TipoPlantilla(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer

                If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) OrElse
                     p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) OrElse
                     p_ValidaNuloVacio_Cadena(comprobante.Idioma) OrElse
                     p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalTemplate")
                        If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) Then
                            ' TipoPlantilla is converted with ToString before writing; the other
                            ' three fields are passed as they are.
                            p_WriteElementString(writer, comprobante.TipoPlantilla.ToString, "evdaria:TipoPlantilla", "TipoPlantilla", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) Then
                            p_WriteElementString(writer, comprobante.CodigoLogo, "evdaria:Logo", "Logo", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.Idioma) Then
                            p_WriteElementString(writer, comprobante.Idioma, "evdaria:Language", "Idioma", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                            ' The element name uses the property name campoAImagenCode128, while
                            ' the label argument is "Imagen128".
                            p_WriteElementString(writer, comprobante.campoAImagenCode128, "evdaria:campoAImagenCode128", "Imagen128", "C")
                        End If

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                End If

            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "13. EXT.- ÁREA DE COMPLEMENTOS DEL COMPROBANTE DE PAGO"

    ''' <summary>
    ''' Unlike the other sections, this one always writes its wrapper. When the alias, the
    ''' internal id and both business-case codes are all empty, the result is an empty
    ''' evdaria:DocumentAlias element.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AliasCliente"

        Try

            With writer

                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:DocumentAlias")

                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) Then
                    ' This section passes a lowercase "c" as the last argument, where every other
                    ' section passes "C"; the helper decides how that argument is read.
                    p_WriteElementString(writer, comprobante.ComprobanteAlias, "evdaria:Alias", "Alias", "c")
                End If

                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) Then
                    p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "evdaria:IdentificadorInterno", "IdcomprobanteCliente", "c")
                End If

                ' The Nothing check on CasoNegocio guards the two property reads below. Without
                ' it, a document with no business case would throw, and the error would be
                ' rethrown under this method's name.
                If comprobante.CasoNegocio IsNot Nothing Then

                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) Then

                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "evdaria:CodigoAfectacion", "CodigoAfectacion", "c")

                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) Then

                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "evdaria:CodigoCaso", "CodigoCaso", "c")

                    End If

                End If

                ' These closes run whatever was written above, so the wrapper is always balanced
                ' and the writer returns to its starting depth.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()

            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

End Class
