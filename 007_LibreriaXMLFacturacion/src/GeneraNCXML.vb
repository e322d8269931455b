' Writes optional UBL extension blocks from an ENComprobante into an XmlTextWriter: an empty
' extension, one block per vehicle, a block of free-text lines, one block per branch, a template
' block and a document-alias block. Each private Sub takes the shared writer and the comprobante,
' then opens and closes its own ext:UBLExtension / ext:ExtensionContent pair, so the element
' nesting is balanced when it returns. Values go out through the p_WriteElementString,
' p_WriteElementStringNulo and p_WriteCData helpers, and the p_ValidaNuloVacio_Cadena and
' p_ValidaNuloVacio checks decide which values are written. Each method stores its own name in
' _strGrupo on entry. Any failure is rethrown as a new Exception whose pipe-delimited message
' names that method.
Imports log4net
Imports System.Xml


Partial Public Class GeneraNCXML

    ''' <summary>
    ''' log4net logger keyed to this class's type.
    ''' </summary>
    Private log As ILog = LogManager.GetLogger(GetType(GeneraNCXML))

    ''' <summary>
    ''' Name of the generator method entered most recently, set on entry to each method and copied
    ''' into the rethrown error text. It is instance state, so one GeneraNCXML should not build two
    ''' documents at the same time.
    ''' </summary>
    Dim _strGrupo As String = ""

    ''' <summary>
    ''' Writes an ext:UBLExtension that holds an empty ext:ExtensionContent, which the inline
    ''' comments mark as the signature extension. The comprobante argument is not read, so the
    ''' output is the same for every document.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_BloqueFirma"

        Try
            With writer
                'Inicio Extencion Firma
                .WriteStartElement("ext:UBLExtension")
                ' Opened and closed at once, which leaves ExtensionContent with no children.
                .WriteStartElement("ext:ExtensionContent")
                .WriteEndElement()
                .WriteEndElement()
                'Fin Extension Firma
            End With

        Catch ex As Exception
            ' Wraps the failure as "|Proc;<method> Motivo;<original message>". For example, a
            ' failure with message X becomes "|Proc;p_Genera_BloqueFirma Motivo;X". Only the
            ' message text is carried over into the new exception.
            Throw New Exception(String.Concat(New String() {"|Proc;", Me._strGrupo, " Motivo;", ex.Message}))
        End Try
    End Sub

#Region "VEHICULOS NUEVOS"

    ''' <summary>
    ''' Writes one complete extension per entry in comprobante.Vehiculo, each nested as UBLExtension
    ''' &gt; ExtensionContent &gt; sac:AdditionalInformationVehicle &gt; sac:Vehicle. When Vehiculo
    ''' is Nothing or empty, no output is written.
    ''' </summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Vehiculo"

        Try
            With writer
                ' Guards the For Each, which would throw on a Nothing collection.
                If Not comprobante.Vehiculo Is Nothing Then
                    For Each eVehiculo As ENVehiculo In comprobante.Vehiculo
                        'Inicio Extencion de Vehiculo
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationVehicle")
                        .WriteStartElement("sac:Vehicle")

                        ' Each call passes the value, the XML element name, a field label and the
                        ' "C" flag. Serie and the other plain string fields below have no guard
                        ' here, so they reach the helper on every pass.
                        p_WriteElementString(writer, eVehiculo.Serie, "cbc:Serie", "Seriem", "C")
                        ' Numeric fields are written only when greater than zero, so zero or a
                        ' negative value leaves the element out. For example, Ejes = 2 writes
                        ' cbc:NumberAxle, and Ejes = 0 writes nothing for it.
                        If (eVehiculo.AnioModelo > 0) Then
                            p_WriteElementString(writer, eVehiculo.AnioModelo, "cbc:YearModel", "AnioModelo", "C")
                        End If
                        If (eVehiculo.AnioFabricacion > 0) Then
                            p_WriteElementString(writer, eVehiculo.AnioFabricacion, "cbc:YearManufacture", "AnioFabricacion", "C")
                        End If
                        p_WriteElementString(writer, eVehiculo.Motor, "cbc:Motor", "Motor", "C")
                        p_WriteElementString(writer, eVehiculo.Color, "cbc:Color", "Color", "C")
                        p_WriteElementString(writer, eVehiculo.Combustible, "cbc:Fuel", "Combustible", "C")
                        p_WriteElementString(writer, eVehiculo.Carroceria, "cbc:BodyPart", "Carroceria", "C")
                        If (eVehiculo.Cilindros > 0) Then
                            p_WriteElementString(writer, eVehiculo.Cilindros, "cbc:Cylinder", "Cilindros", "C")
                        End If
                        If (eVehiculo.Cilindrada > 0) Then
                            p_WriteElementString(writer, eVehiculo.Cilindrada, "cbc:Displacement", "Cilindrada", "C")
                        End If
                        p_WriteElementString(writer, eVehiculo.Traccion, "cbc:Wheel", "Traccion", "C")
                        p_WriteElementString(writer, eVehiculo.Transmision, "cbc:Broadcast", "Transmision", "C")
                        If (eVehiculo.Ruedas > 0) Then
                            p_WriteElementString(writer, eVehiculo.Ruedas, "cbc:WheelModel", "Ruedas", "C")
                        End If
                        p_WriteElementString(writer, eVehiculo.PotenciaHP, "cbc:MotorPowerHP", "PotenciaHP", "C")
                        p_WriteElementString(writer, eVehiculo.PotenciaKW, "cbc:MotorPowerKW", "PotenciaKW", "C")
                        If (eVehiculo.Ejes > 0) Then
                            p_WriteElementString(writer, eVehiculo.Ejes, "cbc:NumberAxle", "Ejes", "C")
                        End If
                        p_WriteElementString(writer, eVehiculo.TipoNeumatico, "cbc:TireType", "TipoNeumatico", "C")
                        If (eVehiculo.Ancho > 0) Then
                            p_WriteElementString(writer, eVehiculo.Ancho, "cbc:Width", "Ancho", "C")
                        End If
                        If (eVehiculo.largo > 0) Then
                            p_WriteElementString(writer, eVehiculo.largo, "cbc:Long", "largo", "C")
                        End If
                        If (eVehiculo.DistribucionEjes > 0) Then
                            p_WriteElementString(writer, eVehiculo.DistribucionEjes, "cbc:DistributionAxle", "DistribucionEjes", "C")
                        End If
                        If (eVehiculo.Alto > 0) Then
                            p_WriteElementString(writer, eVehiculo.Alto, "cbc:High", "Alto", "C")
                        End If
                        If (eVehiculo.Puertas > 0) Then
                            p_WriteElementString(writer, eVehiculo.Puertas, "cbc:Door", "Puertas", "C")
                        End If
                        p_WriteElementString(writer, eVehiculo.Categoria, "cbc:Category", "Categorias", "C")
                        If (eVehiculo.Peso > 0) Then
                            p_WriteElementString(writer, eVehiculo.Peso, "cbc:weight", "Peso", "C")
                        End If
                        p_WriteElementString(writer, eVehiculo.Clase, "cbc:Class", "Clase", "C")
                        p_WriteElementString(writer, eVehiculo.CargaUtil, "cbc:Payload", "CargaUtil", "C")
                        p_WriteElementString(writer, eVehiculo.PesoBruto, "cbc:GrossWeight", "PesoBruto", "C")
                        p_WriteElementString(writer, eVehiculo.Pasajeros, "cbc:Passengers", "Pasajeros", "C")
                        p_WriteElementString(writer, eVehiculo.Asiento, "cbc:Seats", "Asiento", "C")
                        p_WriteElementString(writer, eVehiculo.Aro, "cbc:rim", "Aro", "C")
                        ' MedidaLlantas is the only field here sent through
                        ' p_WriteElementStringNulo instead of p_WriteElementString.
                        p_WriteElementStringNulo(writer, eVehiculo.MedidaLlantas, "cbc:RimSize", "MedidaLlantas", "C")
                        ' From here on, most string fields are written only when
                        ' p_ValidaNuloVacio_Cadena returns True for them.
                        If p_ValidaNuloVacio_Cadena(eVehiculo.Placa) Then
                            p_WriteElementString(writer, eVehiculo.Placa, "cbc:Plate", "Placa", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.Modelo) Then
                            p_WriteElementString(writer, eVehiculo.Modelo, "cbc:Model", "Modelo", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.Marca) Then
                            p_WriteElementString(writer, eVehiculo.Marca, "cbc:BrandName", "Marca", "C")
                        End If
                        If (eVehiculo.Kilometro > 0) Then
                            p_WriteElementString(writer, eVehiculo.Kilometro, "cbc:Kilometres", "Kilometro", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.NroOrdenTrabajo) Then
                            p_WriteElementString(writer, eVehiculo.NroOrdenTrabajo, "cbc:workorder", "NroOrdenTrabajo", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.Zona) Then
                            p_WriteElementString(writer, eVehiculo.Zona, "cbc:zone", "Zona", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.NroPedido) Then
                            p_WriteElementString(writer, eVehiculo.NroPedido, "cbc:ordernumber", "NroPedido", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.Version) Then
                            p_WriteElementString(writer, eVehiculo.Version, "cbc:Version", "Version", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.FormulaRodante) Then
                            p_WriteElementString(writer, eVehiculo.FormulaRodante, "cbc:Formulates", "FormulaRodante", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.PotenciaMotor) Then
                            p_WriteElementString(writer, eVehiculo.PotenciaMotor, "cbc:EnginePower", "PotenciaMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.ModeloMotor) Then
                            p_WriteElementString(writer, eVehiculo.ModeloMotor, "cbc:MotorModel", "ModeloMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.SerieMotor) Then
                            p_WriteElementString(writer, eVehiculo.SerieMotor, "cbc:MotorSerie", "SerieMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.Vin) Then
                            p_WriteElementString(writer, eVehiculo.Vin, "cbc:Vin", "Vin", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(eVehiculo.CentroCarga) Then
                            p_WriteElementString(writer, eVehiculo.CentroCarga, "cbc:LoadCenter", "CentroCarga", "C")
                        End If


                        ' Four closes, matching the four opens at the top of the loop in reverse
                        ' order: Vehicle, AdditionalInformationVehicle, ExtensionContent,
                        ' UBLExtension. Every optional element above must be fully closed inside
                        ' its helper for this count to stay right.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()


                        'Fin Extension de Vehiculo
                    Next

                End If

            End With
        Catch ex As Exception
            ' Same error wrapping as the other generators, tagged with p_Genera_Vehiculo.
            Throw New Exception(String.Concat(New String() {"|Proc;", Me._strGrupo, " Motivo;", ex.Message}))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Writes a single sac:FreeText extension that gathers the text lines of every ENTexto entry
    ''' that has content. Each line goes into its own cbc:FreeText1 to cbc:FreeText15 element.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        'Adicion de CDATA al valor del nodo texto
        Me._strGrupo = "p_Genera_Texto"
        ' Starts True, meaning "nothing to write". It becomes False only when the filtered list
        ' below has at least one entry.
        Dim flg As Boolean = True
        Try
            With writer
                ' A Nothing collection or a zero count skips the whole block, so no empty FreeText
                ' wrapper is produced.
                If Not comprobante.Texto Is Nothing Then
                    If comprobante.Texto.Count > 0 Then

                        ' The new list is replaced by the query result on the next line.
                        Dim ListaTexto As New List(Of ENTexto)
                        ' Keeps only entries where p_ValidaNuloVacio returns True for at least one
                        ' of the fifteen text fields. Entries where all fifteen fail are dropped
                        ' before any output.
                        ListaTexto = (From eTexto As ENTexto In comprobante.Texto
                                      Where p_ValidaNuloVacio(eTexto.Texto1) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto2) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto3) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto4) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto5) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto6) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto7) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto8) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto9) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto10) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto11) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto12) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto13) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto14) = True OrElse _
                                            p_ValidaNuloVacio(eTexto.Texto15) = True).ToList


                        If ListaTexto.Count > 0 Then
                            flg = False
                        End If

                        ' Opens the wrapper only once, outside the loop, so every kept entry
                        ' writes into the same sac:FreeText. For example, two kept entries that
                        ' both set Texto1 produce two sibling cbc:FreeText1 elements.
                        If flg = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            'Inicio Extencion adicionales
                            .WriteStartElement("sac:FreeText")

                            For Each eTexto As ENTexto In ListaTexto
                                ' The filter above used p_ValidaNuloVacio, but each line here is
                                ' gated by p_ValidaNuloVacio_Cadena. Each cbc:FreeTextN element is
                                ' opened and closed around its CDATA, so a skipped field leaves no
                                ' empty element.
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto1) Then
                                    .WriteStartElement("cbc:FreeText1")
                                    p_WriteCData(writer, eTexto.Texto1, "Texto_libre_1", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto2) Then
                                    .WriteStartElement("cbc:FreeText2")
                                    p_WriteCData(writer, eTexto.Texto2, "Texto_libre_2", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto3) Then
                                    .WriteStartElement("cbc:FreeText3")
                                    p_WriteCData(writer, eTexto.Texto3, "Texto_libre_3", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto4) Then
                                    .WriteStartElement("cbc:FreeText4")
                                    p_WriteCData(writer, eTexto.Texto4, "Texto_libre_4", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto5) Then
                                    .WriteStartElement("cbc:FreeText5")
                                    p_WriteCData(writer, eTexto.Texto5, "Texto_libre_5", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto6) Then
                                    .WriteStartElement("cbc:FreeText6")
                                    p_WriteCData(writer, eTexto.Texto6, "Texto_libre_6", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto7) Then
                                    .WriteStartElement("cbc:FreeText7")
                                    p_WriteCData(writer, eTexto.Texto7, "Texto_libre_7", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto8) Then
                                    .WriteStartElement("cbc:FreeText8")
                                    p_WriteCData(writer, eTexto.Texto8, "Texto_libre_8", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto9) Then
                                    .WriteStartElement("cbc:FreeText9")
                                    p_WriteCData(writer, eTexto.Texto9, "Texto_libre_9", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto10) Then
                                    .WriteStartElement("cbc:FreeText10")
                                    p_WriteCData(writer, eTexto.Texto10, "Texto_libre_10", "C")
                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(eTexto.Texto11) Then
                                    .WriteStartElement("cbc:FreeText11")
                                    p_WriteCData(writer, eTexto.Texto11, "Texto_libre_11", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto12) Then
                                    .WriteStartElement("cbc:FreeText12")
                                    p_WriteCData(writer, eTexto.Texto12, "Texto_libre_12", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto13) Then
                                    .WriteStartElement("cbc:FreeText13")
                                    p_WriteCData(writer, eTexto.Texto13, "Texto_libre_13", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto14) Then
                                    .WriteStartElement("cbc:FreeText14")
                                    p_WriteCData(writer, eTexto.Texto14, "Texto_libre_14", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto15) Then
                                    .WriteStartElement("cbc:FreeText15")
                                    p_WriteCData(writer, eTexto.Texto15, "Texto_libre_15", "C")
                                    .WriteEndElement()
                                End If


                            Next
                            ' Closes FreeText, ExtensionContent and UBLExtension, the three
                            ' elements opened before the loop.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                            'Fin Extencion adicionales
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' Same error wrapping, tagged with p_Genera_Texto.
            Throw New Exception(String.Concat(New String() {"|Proc;", Me._strGrupo, " Motivo;", ex.Message}))
        End Try
    End Sub

    ''' <summary>
    ''' Writes one sac:branch extension for each ENSucursal, but only when at least one branch in
    ''' the list has content in one of its seven fields.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Me._strGrupo = "p_Genera_Sucursal"
        Try
            With writer
                Dim flg As Boolean = False
                If Not comprobante.Sucursal Is Nothing Then
                    If comprobante.Sucursal.Count > 0 Then

                        ' Pre-scan that stops at the first branch with content. Or evaluates all
                        ' seven checks for a branch before the If decides.
                        For Each eSucursal As ENSucursal In comprobante.Sucursal
                            If p_ValidaNuloVacio_Cadena(eSucursal.Direccion) Or p_ValidaNuloVacio_Cadena(eSucursal.Distrito) Or p_ValidaNuloVacio_Cadena(eSucursal.Provincia) Or p_ValidaNuloVacio_Cadena(eSucursal.Departamento) Or p_ValidaNuloVacio_Cadena(eSucursal.Telefono) Or p_ValidaNuloVacio_Cadena(eSucursal.Nombre) Or _
                            p_ValidaNuloVacio_Cadena(eSucursal.Fax) Then
                                flg = True
                                Exit For
                            End If
                        Next

                        ' Once any branch passes, every branch in the list is written, including
                        ' branches whose own fields are all empty. For example, with branches A
                        ' (Direccion set) and B (all fields Nothing), two sac:branch blocks are
                        ' emitted and B's block has no child elements.
                        If flg = True Then
                            For Each eSucursal As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                'Inicio Extencion adicionales
                                .WriteStartElement("sac:branch")
                                ' These six fields are passed on whenever they are not Nothing, so
                                ' an empty string still reaches p_WriteElementString. Fax alone is
                                ' gated by p_ValidaNuloVacio_Cadena.
                                If Not eSucursal.Direccion Is Nothing Then
                                    p_WriteElementString(writer, eSucursal.Direccion, "cbc:address", "Direccion", "C")
                                End If
                                If Not eSucursal.Distrito Is Nothing Then
                                    p_WriteElementString(writer, eSucursal.Distrito, "cbc:district", "Distrito", "C")
                                End If
                                If Not eSucursal.Provincia Is Nothing Then
                                    p_WriteElementString(writer, eSucursal.Provincia, "cbc:province", "Provincia", "C")
                                End If
                                If Not eSucursal.Departamento Is Nothing Then
                                    p_WriteElementString(writer, eSucursal.Departamento, "cbc:department", "Departamento", "C")
                                End If
                                If Not eSucursal.Telefono Is Nothing Then
                                    p_WriteElementString(writer, eSucursal.Telefono, "cbc:phone", "Telefono", "C")
                                End If
                                If Not eSucursal.Nombre Is Nothing Then
                                    p_WriteElementString(writer, eSucursal.Nombre, "cbc:Branchname", "Nombre", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(eSucursal.Fax) Then
                                    p_WriteElementString(writer, eSucursal.Fax, "cbc:fax", "Fax", "C")
                                End If
                                ' Closes branch, ExtensionContent and UBLExtension for this branch
                                ' before the next one is opened.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                                'Fin Extencion adicionales
                            Next
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' The message here begins with "|Grupo;" instead of the "|Proc;" used by the other
            ' methods, followed by the same method name and reason.
            Throw New Exception(String.Concat(New String() {"|Grupo;", Me._strGrupo, " Motivo;", ex.Message}))
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cac:AdditionalTemplate extension carrying the template type, logo code, language
    ''' and Code128 field of the comprobante.
    ''' </summary>
    Private Sub p_Genera_TipoPlantilla(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Me._strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer
                ' The wrapper is opened only if at least one of the four fields passes the check.
                ' OrElse stops at the first one that does.
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) OrElse p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) OrElse p_ValidaNuloVacio_Cadena(comprobante.Idioma) OrElse p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    'Inicio Extencion adicionales
                    .WriteStartElement("cac:AdditionalTemplate")
                    ' Each field is checked again, so only the fields that pass appear. For
                    ' example, with only Idioma set, the block contains just cac:Language.
                    If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) Then
                        p_WriteElementString(writer, comprobante.TipoPlantilla.ToString, "cac:TipoPlantilla", "TipoPlantilla", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) Then
                        p_WriteElementString(writer, comprobante.CodigoLogo, "cac:Logo", "Logo", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.Idioma) Then
                        p_WriteElementString(writer, comprobante.Idioma, "cac:Language", "Idioma", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                        p_WriteElementString(writer, comprobante.campoAImagenCode128, "cac:campoAImagenCode128", "Imagen128", "C")
                    End If
                    ' Closes AdditionalTemplate, ExtensionContent and UBLExtension, the three
                    ' opened above.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    'Fin Extencion adicionales
                End If
            End With
        Catch ex As Exception
            ' Same error wrapping, tagged with p_Genera_TipoPlantilla.
            Throw New Exception(String.Concat(New String() {"|Proc;", Me._strGrupo, " Motivo;", ex.Message}))
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cac:DocumentAlias extension with the alias, the client's internal identifier and
    ''' the business-case codes. Unlike the other generators, the wrapper has no outer condition, so
    ''' the three enclosing elements are written even when none of the children pass their checks.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Me._strGrupo = "p_Genera_AliasCliente"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("cac:DocumentAlias")
                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) Then
                    ' These calls pass a lowercase "c" as the last argument, where the other
                    ' methods pass "C".
                    p_WriteElementString(writer, comprobante.ComprobanteAlias, "cac:Alias", "Alias", "c")
                End If

                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) Then
                    p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "cac:IdentificadorInterno", "IdcomprobanteCliente", "c")
                End If
                ' CasoNegocio is checked for Nothing first because its CodigoAfectacion and
                ' CodigoCaso properties are read next. When it is Nothing, both codes are left
                ' out.
                If comprobante.CasoNegocio IsNot Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "cac:CodigoAfectacion", "CodigoAfectacion", "c")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "cac:CodigoCaso", "CodigoCaso", "c")
                    End If
                End If

                ' Closes DocumentAlias, ExtensionContent and UBLExtension in that order.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Same error wrapping, tagged with p_Genera_AliasCliente.
            Throw New Exception(String.Concat(New String() {"|Proc;", Me._strGrupo, " Motivo;", ex.Message}))
        End Try
    End Sub

End Class
