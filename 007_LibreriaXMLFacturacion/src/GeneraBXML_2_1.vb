' Builds optional UBL extension blocks from an ENComprobante and writes them straight into a
' caller-supplied XmlTextWriter: a signature placeholder, supervisor details, order request data,
' one block per vehicle, a combined free-text block and one block per branch. Each Private Sub
' opens ext:UBLExtension, then ext:ExtensionContent, then usually its own evdaria element. It
' writes child values through helpers such as p_WriteElementString and p_WriteCData, then closes
' as many elements as it opened, so the writer ends at the depth where it started. The subs share
' the _strGrupo field and set it first, so a caught exception is rethrown naming the sub that
' failed. The blocks appear in the output in the order the caller invokes these subs.
Imports System.Xml
Imports System.Security.Cryptography
Imports log4net
Imports log4net.Config


Partial Public Class GeneraBXML_2_1
    Dim log As ILog = LogManager.GetLogger(GetType(GeneraBXML_2_1))
    ''' <summary>
    ''' Holds the name of the sub now running and is overwritten at the top of each sub. The Catch
    ''' blocks splice it into the rethrown message, giving text such as "|Proc;p_Genera_Vehiculo
    ''' Motivo;" followed by the original message.
    ''' </summary>
    Dim _strGrupo As String = ""

#Region "Bloque de Firma"
    ''' <summary>
    '''  Bloque de Firma. XML para guardar firma digital
    ''' </summary>
    ''' <param name="writer">Variable XML Writer</param>
    ''' <param name="comprobante">Objeto Comprobante</param>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' Set before the Try so that the Catch below can report this sub's name.
        _strGrupo = "p_Genera_BloqueFirma"

        Try
            With writer
                ' Nothing is written between the start and end of ext:ExtensionContent, so
                ' XmlTextWriter emits it as an empty self-closing element inside ext:UBLExtension.
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteEndElement()
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' Only ex.Message is copied into the new exception, and the caught exception is not
            ' passed as its inner exception.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

#End Region

#Region "LEYENDA INFORMATIVA DEL SUPERVISOR"
    Private Sub p_Genera_AdditionalInformationSupervisor(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_AdditionalInformationSupervisor"

        Try
            ' Nothing is written when Supervisor is Nothing, or when neither Nombre nor Telefono
            ' passes p_ValidaNuloVacio_Cadena. Or evaluates both checks, unlike OrElse.
            If comprobante.Supervisor IsNot Nothing Then
                If p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) _
                Or p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationSupervisor")

                        ' Each child is tested again, so with Nombre filled and Telefono empty the
                        ' block holds only evdaria:Name.
                        If p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Nombre) Then p_WriteElementString(writer, comprobante.Supervisor.Nombre, "evdaria:Name", "Nombre", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Supervisor.Telefono) Then p_WriteElementString(writer, comprobante.Supervisor.Telefono, "evdaria:Telephone", "Telefono", "C")
                        ' These three closes match the three starts above, in reverse order:
                        ' evdaria:AdditionalInformationSupervisor, then ext:ExtensionContent, then
                        ' ext:UBLExtension.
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
#End Region

#Region "LEYENDA ADDITIONAL INFORMATION PEDIDO"
    Private Sub p_Genera_AdditionalInformationRequest(ByRef writer As XmlTextWriter, _
                                                        ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdditionalInformationRequest"
        Try
            ' The block appears when there is an order number or the nullable FechaPedido has a
            ' value. Either field alone is enough, and only the fields that are present are
            ' written inside.
            If p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Or _
              comprobante.FechaPedido.HasValue Then

                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationRequest")

                    If p_ValidaNuloVacio_Cadena(comprobante.NrodePedido) Then p_WriteElementString(writer, comprobante.NrodePedido, "evdaria:NroPedido", "NrodePedido", "C")
                    ' The date is written as a four-digit year, two-digit month and two-digit day
                    ' joined by hyphens, with no time part.
                    If comprobante.FechaPedido.HasValue Then p_WriteElementString(writer, comprobante.FechaPedido.Value.ToString("yyyy-MM-dd"), "evdaria:FechaPedido", "FechaPedido", "C")

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub
#End Region


#Region "Propiedades agregados Versión 1.6"

    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Vehiculo"

        Try

            With writer
                ' A Nothing or empty Vehiculo list writes nothing. Otherwise every vehicle gets
                ' its own complete UBLExtension block rather than sharing one, so three vehicles
                ' produce three sibling blocks.
                If comprobante.Vehiculo IsNot Nothing Then
                    For Each regi As ENVehiculo In comprobante.Vehiculo
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationVehicle")
                        .WriteStartElement("evdaria:Vehicle")

                        ' Fields with no guard, such as Serie, Motor and Color, are passed to
                        ' p_WriteElementString whatever their content. Whether an empty value
                        ' still yields an element is therefore decided by that helper.
                        p_WriteElementString(writer, regi.Serie, "evdaria:Serie", "Seriem", "C")
                        ' Numeric fields are written only when greater than zero, so zero or
                        ' negative values are dropped. For example, Puertas = 4 with Ancho = 0
                        ' yields evdaria:Door containing "4" and no evdaria:Width.
                        If regi.AnioModelo > 0 Then p_WriteElementString(writer, CStr(regi.AnioModelo), "evdaria:YearModel", "AnioModelo", "C")
                        If regi.AnioFabricacion > 0 Then p_WriteElementString(writer, CStr(regi.AnioFabricacion), "evdaria:YearManufacture", "AnioFabricacion", "C")
                        p_WriteElementString(writer, regi.Motor, "evdaria:Motor", "Motor", "C")
                        p_WriteElementString(writer, regi.Color, "evdaria:Color", "Color", "C")
                        p_WriteElementString(writer, regi.Combustible, "evdaria:Fuel", "Combustible", "C")
                        p_WriteElementString(writer, regi.Carroceria, "evdaria:BodyPart", "Carroceria", "C")
                        If regi.Cilindros > 0.0 Then p_WriteElementString(writer, CStr(regi.Cilindros), "evdaria:Cylinder", "Cilindros", "C")
                        If regi.Cilindrada > 0.0 Then p_WriteElementString(writer, CStr(regi.Cilindrada), "evdaria:Displacement", "Cilindrada", "C")
                        p_WriteElementString(writer, regi.Traccion, "evdaria:Wheel", "Traccion", "C")
                        p_WriteElementString(writer, regi.Transmision, "evdaria:Broadcast", "Transmision", "C")

                        If regi.Ruedas > 0.0 Then p_WriteElementString(writer, CStr(regi.Ruedas), "evdaria:WheelModel", "Ruedas", "C")
                        p_WriteElementString(writer, regi.PotenciaHP, "evdaria:MotorPowerHP", "PotenciaHP", "C")
                        p_WriteElementString(writer, regi.PotenciaKW, "evdaria:MotorPowerKW", "PotenciaKW", "C")
                        If regi.Ejes > 0.0 Then p_WriteElementString(writer, CStr(regi.Ejes), "evdaria:NumberAxle", "Ejes", "C")

                        p_WriteElementString(writer, regi.TipoNeumatico, "evdaria:TireType", "TipoNeumatico", "C")
                        If regi.Ancho > 0.0 Then p_WriteElementString(writer, CStr(regi.Ancho), "evdaria:Width", "Ancho", "C")
                        If regi.largo > 0.0 Then p_WriteElementString(writer, CStr(regi.largo), "evdaria:Long", "largo", "C")
                        If regi.DistribucionEjes > 0.0 Then p_WriteElementString(writer, CStr(regi.DistribucionEjes), "evdaria:DistributionAxle", "DistribucionEjes", "C")
                        If regi.Alto > 0.0 Then p_WriteElementString(writer, CStr(regi.Alto), "evdaria:High", "Alto", "C")
                        If regi.Puertas > 0.0 Then p_WriteElementString(writer, CStr(regi.Puertas), "evdaria:Door", "Puertas", "C")

                        p_WriteElementString(writer, regi.Categoria, "evdaria:Category", "Categorias", "C")
                        If regi.Peso > 0.0 Then p_WriteElementString(writer, CStr(regi.Peso), "evdaria:weight", "Peso", "C")
                        p_WriteElementString(writer, regi.Clase, "evdaria:Class", "Clase", "C")
                        p_WriteElementString(writer, regi.CargaUtil, "evdaria:Payload", "CargaUtil", "C")
                        p_WriteElementString(writer, regi.PesoBruto, "evdaria:GrossWeight", "PesoBruto", "C")
                        p_WriteElementString(writer, regi.Pasajeros, "evdaria:Passengers", "Pasajeros", "C")
                        p_WriteElementString(writer, regi.Asiento, "evdaria:Seats", "Asiento", "C")
                        p_WriteElementString(writer, regi.Aro, "evdaria:rim", "Aro", "C")
                        ' MedidaLlantas is the only field here that goes through
                        ' p_WriteElementStringNulo instead of p_WriteElementString.
                        p_WriteElementStringNulo(writer, regi.MedidaLlantas, "evdaria:RimSize", "MedidaLlantas", "C")

                        ' From here on, string fields are written only when
                        ' p_ValidaNuloVacio_Cadena accepts them, so blank values produce no
                        ' element at all.
                        If p_ValidaNuloVacio_Cadena(regi.Placa) Then p_WriteElementString(writer, regi.Placa, "evdaria:Plate", "Placa", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Modelo) Then p_WriteElementString(writer, regi.Modelo, "evdaria:Model", "Modelo", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Marca) Then p_WriteElementString(writer, regi.Marca, "evdaria:BrandName", "Marca", "C")
                        If regi.Kilometro > 0.0 Then p_WriteElementString(writer, CStr(regi.Kilometro), "evdaria:Kilometres", "Kilometro", "C")
                        If p_ValidaNuloVacio_Cadena(regi.NroOrdenTrabajo) Then p_WriteElementString(writer, regi.NroOrdenTrabajo, "evdaria:workorder", "NroOrdenTrabajo", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Zona) Then p_WriteElementString(writer, regi.Zona, "evdaria:zone", "Zona", "C")
                        If p_ValidaNuloVacio_Cadena(regi.NroPedido) Then p_WriteElementString(writer, regi.NroPedido, "evdaria:ordernumber", "NroPedido", "C")

                        If p_ValidaNuloVacio_Cadena(regi.Version) Then p_WriteElementString(writer, regi.Version, "evdaria:Version", "Version", "C")
                        If p_ValidaNuloVacio_Cadena(regi.FormulaRodante) Then p_WriteElementString(writer, regi.FormulaRodante, "evdaria:Formulates", "FormulaRodante", "C")
                        If p_ValidaNuloVacio_Cadena(regi.PotenciaMotor) Then p_WriteElementString(writer, regi.PotenciaMotor, "evdaria:EnginePower", "PotenciaMotor", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Asegurado) Then p_WriteElementString(writer, regi.Asegurado, "evdaria:Insured", "Asegurado", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Siniestro) Then p_WriteElementString(writer, regi.Siniestro, "evdaria:Accident", "siniestro", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Poliza) Then p_WriteElementString(writer, regi.Poliza, "evdaria:Policy", "poliza", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Propietario) Then p_WriteElementString(writer, regi.Propietario, "evdaria:Owner", "propietario", "C")
                        If p_ValidaNuloVacio_Cadena(regi.ModeloMotor) Then p_WriteElementString(writer, regi.ModeloMotor, "evdaria:MotorModel", "ModeloMotor", "C")
                        If p_ValidaNuloVacio_Cadena(regi.SerieMotor) Then p_WriteElementString(writer, regi.SerieMotor, "evdaria:MotorSerie", "SerieMotor", "C")
                        If p_ValidaNuloVacio_Cadena(regi.Vin) Then p_WriteElementString(writer, regi.Vin, "evdaria:Vin", "Vin", "C")

                        If p_ValidaNuloVacio_Cadena(regi.CentroCarga) Then p_WriteElementString(writer, regi.CentroCarga, "evdaria:LoadCenter", "CentroCarga", "C")

                        ' Four closes match the four starts: evdaria:Vehicle,
                        ' evdaria:AdditionalInformationVehicle, ext:ExtensionContent and
                        ' ext:UBLExtension. The block is written for every vehicle, even one whose
                        ' fields were all skipped.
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

    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Texto"
        ' Stays True unless the filter keeps at least one item, and no XML is written while it is
        ' True.
        Dim lbtextoVacio As Boolean = True

        Try
            With writer
                ' A Nothing or empty Texto list leaves the writer untouched.
                If comprobante.Texto IsNot Nothing Then
                    If comprobante.Texto.Count > 0 Then
                        ' An item is kept when any of Texto1 to Texto15 passes p_ValidaNuloVacio.
                        ' An item with no value in any of those fields is dropped before writing.
                        Dim Ltexto As New List(Of ENTexto)

                        'Elimina Objetos cuales objetusu
                        Ltexto = (From eTexto As ENTexto In comprobante.Texto
                                     Where Not (Not p_ValidaNuloVacio(eTexto.Texto1) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto2) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto3) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto4) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto5) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto6) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto7) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto8) _
                                     AndAlso Not p_ValidaNuloVacio(eTexto.Texto9)) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto10) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto11) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto12) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto13) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto14) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto15)
                                     Select eTexto).ToList
                        'Si la lista no existe objetos o existe pero sus propiedades son vacias, lbtextoVacio=True
                        If Ltexto.Count > 0 Then lbtextoVacio = False

                        ' All kept items share a single FreeText wrapper. The filter uses
                        ' p_ValidaNuloVacio, but each field below is tested with
                        ' p_ValidaNuloVacio_Cadena, so the latter decides which FreeTextN elements
                        ' actually appear.
                        If (lbtextoVacio = False) Then

                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:FreeText")
                            ' Items are written in list order, and each adds its FreeTextN
                            ' children under the same evdaria:FreeText, so element names can
                            ' repeat. If item one holds Texto1 and Texto3 and item two holds
                            ' Texto2, the output order is FreeText1, FreeText3, FreeText2.
                            For Each eText As ENTexto In Ltexto
                                ' In a single-line If, every colon-separated statement after Then
                                ' is conditional. The start tag, the CDATA text and the end tag
                                ' are therefore all skipped together when the field fails the
                                ' check.
                                If p_ValidaNuloVacio_Cadena(eText.Texto1) Then .WriteStartElement("evdaria:FreeText1") : p_WriteCData(writer, eText.Texto1, "Texto_libre_1", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto2) Then .WriteStartElement("evdaria:FreeText2") : p_WriteCData(writer, eText.Texto2, "Texto_libre_2", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto3) Then .WriteStartElement("evdaria:FreeText3") : p_WriteCData(writer, eText.Texto3, "Texto_libre_3", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto4) Then .WriteStartElement("evdaria:FreeText4") : p_WriteCData(writer, eText.Texto4, "Texto_libre_4", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto5) Then .WriteStartElement("evdaria:FreeText5") : p_WriteCData(writer, eText.Texto5, "Texto_libre_5", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto6) Then .WriteStartElement("evdaria:FreeText6") : p_WriteCData(writer, eText.Texto6, "Texto_libre_6", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto7) Then .WriteStartElement("evdaria:FreeText7") : p_WriteCData(writer, eText.Texto7, "Texto_libre_7", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto8) Then .WriteStartElement("evdaria:FreeText8") : p_WriteCData(writer, eText.Texto8, "Texto_libre_8", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto9) Then .WriteStartElement("evdaria:FreeText9") : p_WriteCData(writer, eText.Texto9, "Texto_libre_9", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto10) Then .WriteStartElement("evdaria:FreeText10") : p_WriteCData(writer, eText.Texto10, "Texto_libre_10", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto11) Then .WriteStartElement("evdaria:FreeText11") : p_WriteCData(writer, eText.Texto11, "Texto_libre_11", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto12) Then .WriteStartElement("evdaria:FreeText12") : p_WriteCData(writer, eText.Texto12, "Texto_libre_12", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto13) Then .WriteStartElement("evdaria:FreeText13") : p_WriteCData(writer, eText.Texto13, "Texto_libre_13", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto14) Then .WriteStartElement("evdaria:FreeText14") : p_WriteCData(writer, eText.Texto14, "Texto_libre_14", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(eText.Texto15) Then .WriteStartElement("evdaria:FreeText15") : p_WriteCData(writer, eText.Texto15, "Texto_libre_15", "C") : .WriteEndElement()
                            Next
                            .WriteEndElement() 'Fin evdaria:FreeText 
                            .WriteEndElement() 'Extension Content                    
                            .WriteEndElement() 'Fin ext:UBLExtension

                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Sucursal"
        Try
            'Determina existe nodo sucusal válido
            Dim lbexisteNodo As Boolean = False
            With writer
                ' A Nothing or empty Sucursal list writes nothing.
                If comprobante.Sucursal IsNot Nothing Then
                    If comprobante.Sucursal.Count > 0 Then
                        ' This first pass only looks for any branch with at least one usable field
                        ' among the seven checked, and it stops at the first match.
                        For Each reg As ENSucursal In comprobante.Sucursal
                            If p_ValidaNuloVacio_Cadena(reg.Direccion) _
                            Or p_ValidaNuloVacio_Cadena(reg.Distrito) _
                            Or p_ValidaNuloVacio_Cadena(reg.Provincia) _
                            Or p_ValidaNuloVacio_Cadena(reg.Departamento) _
                            Or p_ValidaNuloVacio_Cadena(reg.Telefono) _
                            Or p_ValidaNuloVacio_Cadena(reg.Nombre) _
                            Or p_ValidaNuloVacio_Cadena(reg.Fax) Then
                                lbexisteNodo = True
                                Exit For
                            End If
                        Next
                        If lbexisteNodo Then
                            ' Once one branch qualifies, every branch in the list gets its own
                            ' block, including branches whose fields are all empty. With two
                            ' branches where only the second has a Telefono, both are written and
                            ' the first yields an empty evdaria:branch.
                            For Each reg As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:branch")
                                ' The six fields from Direccion to Nombre are guarded only against
                                ' Nothing, so an empty string still reaches p_WriteElementString.
                                ' Only Fax gets the full p_ValidaNuloVacio_Cadena check.
                                If reg.Direccion IsNot Nothing Then p_WriteElementString(writer, reg.Direccion, "evdaria:address", "Direccion", "C")
                                If reg.Distrito IsNot Nothing Then p_WriteElementString(writer, reg.Distrito, "evdaria:district", "Distrito", "C")
                                If reg.Provincia IsNot Nothing Then p_WriteElementString(writer, reg.Provincia, "evdaria:province", "Provincia", "C")
                                If reg.Departamento IsNot Nothing Then p_WriteElementString(writer, reg.Departamento, "evdaria:department", "Departamento", "C")
                                If reg.Telefono IsNot Nothing Then p_WriteElementString(writer, reg.Telefono, "evdaria:phone", "Telefono", "C")
                                If reg.Nombre IsNot Nothing Then p_WriteElementString(writer, reg.Nombre, "evdaria:Branchname", "Nombre", "C")
                                If p_ValidaNuloVacio_Cadena(reg.Fax) Then p_WriteElementString(writer, reg.Fax, "evdaria:fax", "Fax", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            Next
                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            ' This sub prefixes its rethrown message with "|Grupo;" where the other subs use
            ' "|Proc;", so code that parses these messages sees a different tag here.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region


End Class
