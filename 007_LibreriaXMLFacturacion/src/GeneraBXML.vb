' Writes optional UBL extension blocks of an electronic document into an XmlTextWriter, each
' filled from an ENComprobante: an empty extension content element, supervisor data, order data,
' vehicle details, free text rows and branch data. Every method wraps its payload in
' ext:UBLExtension and ext:ExtensionContent and, on success, closes exactly the elements it
' opened, which leaves the writer at the depth it had on entry. This lets callers run the methods
' one after another on the same writer. Each method first stores its own name in the shared
' _strGrupo field, and its Catch rethrows a new Exception whose message is labelled with that
' name. Element values go through p_WriteElementString, p_WriteElementStringNulo and p_WriteCData,
' and presence checks go through ModUtil helpers.
Imports System.Xml
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Security.Cryptography.X509Certificates
Imports ProyPruebaFirma_v1._2

Partial Public Class GeneraBXML
    ''' <summary>
    ''' log4net logger keyed by the GeneraBXML type.
    ''' </summary>
    Private log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GeneraBXML))

    ''' <summary>
    ''' Name of the block being written. Each method overwrites it on entry and reads it back in its
    ''' Catch, so at any moment it holds the name of whichever method was entered last on this
    ''' instance.
    ''' </summary>
    Private _strGrupo As String = ""


#Region "PRIVATE"


    ''' <summary>
    ''' Always emits one UBLExtension whose ExtensionContent is left empty; nothing is read from
    ''' comprobante, so calling this method adds the block whatever the document holds.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Assigned before the Try so that the Catch below always finds this method's name in the
        ' shared field.
        _strGrupo = "p_Genera_BloqueFirma"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")

                ' With no content written in between, XmlTextWriter closes ExtensionContent as a
                ' self-closing tag rather than as a start and end tag pair.
                .WriteEndElement()

                .WriteEndElement()

            End With
        Catch ex As Exception
            ' The new exception carries only the caught message, prefixed with '|Proc;' and the
            ' method name, as in '|Proc;p_Genera_BloqueFirma Motivo;' followed by that message.
            ' The caught exception is not attached as the inner exception.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cac:AdditionalInformationSupervisor block only when Supervisor is not Nothing and
    ''' at least one of Nombre or Telefono passes p_ValidaNuloVacio_Cadena. Otherwise nothing at all
    ''' is written, not even the UBLExtension wrapper.
    ''' </summary>
    Private Sub p_Genera_AdditionalInformationSupervisor(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationSupervisor"
        Try
            If comprobante.Supervisor IsNot Nothing Then
                ' The same two checks are repeated for each field below. With only Telefono
                ' passing, the block holds cbc:Telephone and no cbc:Name.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalInformationSupervisor")

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Then
                            p_WriteElementString(writer, comprobante.Supervisor.Nombre, "cbc:Name", "Nombre", "C")

                        End If

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                            p_WriteElementString(writer, comprobante.Supervisor.Telefono, "cbc:Telephone", "Telefono", "C")

                        End If

                        ' Closes AdditionalInformationSupervisor, ExtensionContent and
                        ' UBLExtension in that order, mirroring the three opens. Dropping one
                        ' would leave the next block the caller writes nested inside this one.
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
    ''' Emits cac:AdditionalInformationRequest when NrodePedido passes the string check or
    ''' FechaPedido has a value. Each child is guarded by the same condition that can trigger the
    ''' block, so the block never comes out empty.
    ''' </summary>
    Private Sub p_Genera_AdditionalInformationRequest(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationRequest"
        Try
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Or comprobante.FechaPedido.HasValue Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalInformationRequest")

                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Then
                        p_WriteElementString(writer, comprobante.NrodePedido, "cac:NroPedido", "NrodePedido", "C")
                    End If
                    If comprobante.FechaPedido.HasValue Then
                        ' Renders the date as a four-digit year, two-digit month and two-digit day
                        ' joined by dashes. Any time-of-day part of FechaPedido is left out of the
                        ' output.
                        p_WriteElementString(writer, comprobante.FechaPedido.Value.ToString("yyyy-MM-dd"), "cac:FechaPedido", "FechaPedido", "C")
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
    ''' Writes one complete UBLExtension per entry in comprobante.Vehiculo, so three vehicles yield
    ''' three sibling extensions. Nothing or an empty list writes nothing. The child elements come
    ''' out in the order the calls appear below.
    ''' </summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Vehiculo"
        Try
            With writer
                If comprobante.Vehiculo IsNot Nothing Then
                    For Each eVeh As ENVehiculo In comprobante.Vehiculo
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationVehicle")
                        .WriteStartElement("sac:Vehicle")
                        ' Serie and the other text fields that have no If are written for every
                        ' vehicle, whatever their value. How an empty or Nothing value appears in
                        ' the output depends on p_WriteElementString.
                        p_WriteElementString(writer, eVeh.Serie, "cbc:Serie", "Seriem", "C")
                        ' Numeric fields are written only when greater than zero. A year, count or
                        ' size of 0, or a negative one, leaves the element out instead of writing
                        ' the number.
                        If eVeh.AnioModelo > 0 Then p_WriteElementString(writer, eVeh.AnioModelo, "cbc:YearModel", "AnioModelo", "C")
                        If eVeh.AnioFabricacion > 0 Then p_WriteElementString(writer, eVeh.AnioFabricacion, "cbc:YearManufacture", "AnioFabricacion", "C")
                        p_WriteElementString(writer, eVeh.Motor, "cbc:Motor", "Motor", "C")
                        p_WriteElementString(writer, eVeh.Color, "cbc:Color", "Color", "C")
                        p_WriteElementString(writer, eVeh.Combustible, "cbc:Fuel", "Combustible", "C")
                        p_WriteElementString(writer, eVeh.Carroceria, "cbc:BodyPart", "Carroceria", "C")
                        If eVeh.Cilindros > 0 Then p_WriteElementString(writer, eVeh.Cilindros, "cbc:Cylinder", "Cilindros", "C")
                        If eVeh.Cilindrada > 0 Then p_WriteElementString(writer, eVeh.Cilindrada, "cbc:Displacement", "Cilindrada", "C")
                        p_WriteElementString(writer, eVeh.Traccion, "cbc:Wheel", "Traccion", "C")
                        p_WriteElementString(writer, eVeh.Transmision, "cbc:Broadcast", "Transmision", "C")
                        If eVeh.Ruedas > 0 Then p_WriteElementString(writer, eVeh.Ruedas, "cbc:WheelModel", "Ruedas", "C")
                        p_WriteElementString(writer, eVeh.PotenciaHP, "cbc:MotorPowerHP", "PotenciaHP", "C")
                        p_WriteElementString(writer, eVeh.PotenciaKW, "cbc:MotorPowerKW", "PotenciaKW", "C")
                        If eVeh.Ejes > 0 Then p_WriteElementString(writer, eVeh.Ejes, "cbc:NumberAxle", "Ejes", "C")
                        p_WriteElementString(writer, eVeh.TipoNeumatico, "cbc:TireType", "TipoNeumatico", "C")
                        If eVeh.Ancho > 0 Then p_WriteElementString(writer, eVeh.Ancho, "cbc:Width", "Ancho", "C")
                        If eVeh.largo > 0 Then p_WriteElementString(writer, eVeh.largo, "cbc:Long", "largo", "C")
                        If eVeh.DistribucionEjes > 0 Then p_WriteElementString(writer, eVeh.DistribucionEjes, "cbc:DistributionAxle", "DistribucionEjes", "C")
                        If eVeh.Alto > 0 Then p_WriteElementString(writer, eVeh.Alto, "cbc:High", "Alto", "C")
                        If eVeh.Puertas > 0 Then p_WriteElementString(writer, eVeh.Puertas, "cbc:Door", "Puertas", "C")
                        p_WriteElementString(writer, eVeh.Categoria, "cbc:Category", "Categorias", "C")
                        If eVeh.Peso > 0 Then p_WriteElementString(writer, eVeh.Peso, "cbc:weight", "Peso", "C")
                        p_WriteElementString(writer, eVeh.Clase, "cbc:Class", "Clase", "C")
                        p_WriteElementString(writer, eVeh.CargaUtil, "cbc:Payload", "CargaUtil", "C")
                        p_WriteElementString(writer, eVeh.PesoBruto, "cbc:GrossWeight", "PesoBruto", "C")
                        p_WriteElementString(writer, eVeh.Pasajeros, "cbc:Passengers", "Pasajeros", "C")
                        p_WriteElementString(writer, eVeh.Asiento, "cbc:Seats", "Asiento", "C")
                        p_WriteElementString(writer, eVeh.Aro, "cbc:rim", "Aro", "C")
                        ' MedidaLlantas goes through p_WriteElementStringNulo instead of
                        ' p_WriteElementString; it is the only field of this block handled that
                        ' way.
                        p_WriteElementStringNulo(writer, eVeh.MedidaLlantas, "cbc:RimSize", "MedidaLlantas", "C")
                        ' From Placa onward, each text field is written only when it passes
                        ' p_ValidaNuloVacio_Cadena, unlike the unconditional text fields above.
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Placa) Then
                            p_WriteElementString(writer, eVeh.Placa, "cbc:Plate", "Placa", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Modelo) Then
                            p_WriteElementString(writer, eVeh.Modelo, "cbc:Model", "Modelo", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Marca) Then
                            p_WriteElementString(writer, eVeh.Marca, "cbc:BrandName", "Marca", "C")
                        End If
                        If eVeh.Kilometro > 0 Then p_WriteElementString(writer, eVeh.Kilometro, "cbc:Kilometres", "Kilometro", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.NroOrdenTrabajo) Then p_WriteElementString(writer, eVeh.NroOrdenTrabajo, "cbc:workorder", "NroOrdenTrabajo", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Zona) Then p_WriteElementString(writer, eVeh.Zona, "cbc:zone", "Zona", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.NroPedido) Then p_WriteElementString(writer, eVeh.NroPedido, "cbc:ordernumber", "NroPedido", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Version) Then p_WriteElementString(writer, eVeh.Version, "cbc:Version", "Version", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.FormulaRodante) Then p_WriteElementString(writer, eVeh.FormulaRodante, "cbc:Formulates", "FormulaRodante", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.PotenciaMotor) Then p_WriteElementString(writer, eVeh.PotenciaMotor, "cbc:EnginePower", "PotenciaMotor", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Asegurado) Then p_WriteElementString(writer, eVeh.Asegurado, "cbc:Insured", "Asegurado", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Siniestro) Then p_WriteElementString(writer, eVeh.Siniestro, "cbc:Accident", "siniestro", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Poliza) Then p_WriteElementString(writer, eVeh.Poliza, "cbc:Policy", "poliza", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Propietario) Then p_WriteElementString(writer, eVeh.Propietario, "cbc:Owner", "propietario", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.ModeloMotor) Then p_WriteElementString(writer, eVeh.ModeloMotor, "cbc:MotorModel", "ModeloMotor", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.SerieMotor) Then p_WriteElementString(writer, eVeh.SerieMotor, "cbc:MotorSerie", "SerieMotor", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.Vin) Then p_WriteElementString(writer, eVeh.Vin, "cbc:Vin", "Vin", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVeh.CentroCarga) Then p_WriteElementString(writer, eVeh.CentroCarga, "cbc:LoadCenter", "CentroCarga", "C")
                        ' The four closes match the four opens in reverse: Vehicle,
                        ' AdditionalInformationVehicle, ExtensionContent and UBLExtension. They
                        ' must stay inside the loop so each vehicle gets its own closed extension.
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

    ''' <summary>
    ''' Writes at most one sac:FreeText block, which holds the free text values of every kept row.
    ''' Each value is written as a cbc:FreeText1 to cbc:FreeText15 element with CDATA content.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Texto"

        ' True here means there is no block to write. The flag turns False only when the filter
        ' below keeps at least one row; a Texto list that is Nothing or empty leaves it True.
        Dim bFlag As Boolean = True
        Try
            With writer
                If comprobante.Texto IsNot Nothing Then
                    If comprobante.Texto.Count > 0 Then

                        Dim lTexto = New List(Of ENTexto)()
                        ' The filter looks at Texto1 through Texto15. A row with none of them
                        ' filled is dropped here.
                        lTexto = (From eTexto As ENTexto In comprobante.Texto
                                      Where ModUtil.p_ValidaNuloVacio(eTexto.Texto1) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto2) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto3) _
                                            OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto4) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto5) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto6) _
                                            OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto7) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto8) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto9) _
                                            OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto10) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto11) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto12) _
                                            OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto13) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto14) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Texto15)
                                  Select eTexto).ToList

                        If lTexto.Count > 0 Then
                            bFlag = False
                        End If

                        If Not bFlag Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:FreeText")

                            ' Rows are not wrapped separately. For example, two kept rows, the
                            ' first with Texto1 and Texto3 and the second with Texto2, give
                            ' FreeText1, FreeText3 and FreeText2 side by side inside one
                            ' sac:FreeText, with no marker between the rows.
                            For Each eText As ENTexto In lTexto
                                ' Each field is checked here with p_ValidaNuloVacio_Cadena, a
                                ' different helper from the p_ValidaNuloVacio used by the filter.
                                ' A row kept by the filter therefore adds only the fields that
                                ' also pass this check, and possibly none.
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto1) Then
                                    .WriteStartElement("cbc:FreeText1")
                                    ' p_WriteCData writes the value as the content of the element
                                    ' opened just above. Each start, CDATA and end call must stay
                                    ' together so the element closes around its own text.
                                    p_WriteCData(writer, eText.Texto1, "Texto_libre_1", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto2) Then
                                    .WriteStartElement("cbc:FreeText2")
                                    p_WriteCData(writer, eText.Texto2, "Texto_libre_2", "C")
                                    .WriteEndElement()
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto3) Then
                                    .WriteStartElement("cbc:FreeText3")
                                    p_WriteCData(writer, eText.Texto3, "Texto_libre_3", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto4) Then
                                    .WriteStartElement("cbc:FreeText4")
                                    p_WriteCData(writer, eText.Texto4, "Texto_libre_4", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto5) Then
                                    .WriteStartElement("cbc:FreeText5")
                                    p_WriteCData(writer, eText.Texto5, "Texto_libre_5", "C")
                                    .WriteEndElement()
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto6) Then
                                    .WriteStartElement("cbc:FreeText6")
                                    p_WriteCData(writer, eText.Texto6, "Texto_libre_6", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto7) Then
                                    .WriteStartElement("cbc:FreeText7")
                                    p_WriteCData(writer, eText.Texto7, "Texto_libre_7", "C")
                                    .WriteEndElement()
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto8) Then
                                    .WriteStartElement("cbc:FreeText8")
                                    p_WriteCData(writer, eText.Texto8, "Texto_libre_8", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto9) Then
                                    .WriteStartElement("cbc:FreeText9")
                                    p_WriteCData(writer, eText.Texto9, "Texto_libre_9", "C")
                                    .WriteEndElement()
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto10) Then
                                    .WriteStartElement("cbc:FreeText10")
                                    p_WriteCData(writer, eText.Texto10, "Texto_libre_10", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto11) Then
                                    .WriteStartElement("cbc:FreeText11")
                                    p_WriteCData(writer, eText.Texto11, "Texto_libre_11", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto12) Then
                                    .WriteStartElement("cbc:FreeText12")
                                    p_WriteCData(writer, eText.Texto12, "Texto_libre_12", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto13) Then
                                    .WriteStartElement("cbc:FreeText13")
                                    p_WriteCData(writer, eText.Texto13, "Texto_libre_13", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto14) Then
                                    .WriteStartElement("cbc:FreeText14")
                                    p_WriteCData(writer, eText.Texto14, "Texto_libre_14", "C")
                                    .WriteEndElement()
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eText.Texto15) Then
                                    .WriteStartElement("cbc:FreeText15")
                                    p_WriteCData(writer, eText.Texto15, "Texto_libre_15", "C")
                                    .WriteEndElement()
                                End If
                            Next
                            ' Closes sac:FreeText, ExtensionContent and UBLExtension only after
                            ' every kept row has been written, which keeps all rows inside the
                            ' single block.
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

    ''' <summary>
    ''' Writes branch data in two passes. The first pass scans for any branch with at least one of
    ''' seven fields passing the string check. Only if one is found does the second pass write a
    ''' sac:branch extension for every branch in the list.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Sucursal"
        Dim bFlag As Boolean = False
        Try
            With writer
                If comprobante.Sucursal IsNot Nothing Then
                    If comprobante.Sucursal.Count > 0 Then
                        For Each eSucursal As ENSucursal In comprobante.Sucursal
                            ' Or evaluates all seven checks for each branch. Exit For ends the
                            ' scan at the first branch that qualifies, so later branches are not
                            ' checked.
                            If ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Direccion) Or ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Distrito) Or
                                ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Provincia) Or ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Departamento) Or
                                ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Telefono) Or ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Nombre) Or ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Fax) Then
                                bFlag = True
                                Exit For
                            End If
                        Next
                        If bFlag Then
                            ' Once any branch qualifies, all of them are written. Take two
                            ' branches, the first with only Direccion and the second with every
                            ' field Nothing. Two extensions come out, and the second sac:branch is
                            ' empty.
                            For Each eSucursal As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:branch")
                                ' These six fields are tested only for IsNot Nothing, so an empty
                                ' string is still written as an element. Fax alone goes through
                                ' p_ValidaNuloVacio_Cadena and is skipped when it fails that
                                ' check.
                                If eSucursal.Direccion IsNot Nothing Then p_WriteElementString(writer, eSucursal.Direccion, "cbc:address", "Direccion", "C")
                                If eSucursal.Distrito IsNot Nothing Then p_WriteElementString(writer, eSucursal.Distrito, "cbc:district", "Distrito", "C")
                                If eSucursal.Provincia IsNot Nothing Then p_WriteElementString(writer, eSucursal.Provincia, "cbc:province", "Provincia", "C")
                                If eSucursal.Departamento IsNot Nothing Then p_WriteElementString(writer, eSucursal.Departamento, "cbc:department", "Departamento", "C")
                                If eSucursal.Telefono IsNot Nothing Then p_WriteElementString(writer, eSucursal.Telefono, "cbc:phone", "Telefono", "C")
                                If eSucursal.Nombre IsNot Nothing Then p_WriteElementString(writer, eSucursal.Nombre, "cbc:Branchname", "Nombre", "C")
                                If ModUtil.p_ValidaNuloVacio_Cadena(eSucursal.Fax) Then p_WriteElementString(writer, eSucursal.Fax, "cbc:fax", "Fax", "C")

                                ' The three closes mirror the opens for sac:branch,
                                ' ExtensionContent and UBLExtension, so each branch ends as a
                                ' self-contained sibling extension.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()

                            Next
                        End If
                    End If


                End If
            End With
        Catch ex As Exception
            ' Unlike the other methods, this one prefixes the message with '|Grupo;' instead of
            ' '|Proc;'. Code that parses these messages has to accept both prefixes.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region


End Class
