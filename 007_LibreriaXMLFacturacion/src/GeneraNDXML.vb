' Writes a set of ext:UBLExtension blocks from an ENComprobante onto an XmlTextWriter that the
' caller supplies: an empty signature-named block, vehicle details, free texts, branch data,
' template settings and a document alias. Each routine closes every element it opens, so the
' writer returns to the depth it was handed in at, and the order in which the caller runs the
' routines sets the order of the extensions. Values are written through the class's shared
' helpers: p_WriteElementString, p_WriteElementStringNulo, p_WriteCData and the p_ValidaNuloVacio
' checks. Every routine stores its own name in _strGrupo on entry, and its catch block uses that
' name in the message of the new exception it throws.
Option Explicit On

Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports Libreria.XML.Resources
Imports System.Runtime.InteropServices

Partial Public Class GeneraNDXML

    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GeneraNDXML))

    ''' <summary>
    ''' Name of the routine now running. Each p_Genera_ routine sets this before its Try block so
    ''' that its catch block can report which routine failed. Because it is one instance field, it
    ''' holds whichever name was assigned last.
    ''' </summary>
    Dim _strGrupo As String = ""

    ''' <summary>
    ''' Writes one ext:UBLExtension that holds an empty ext:ExtensionContent. No condition is
    ''' checked, so this pair of elements is written on every call.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        Me._strGrupo = "p_Genera_BloqueFirma"

        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteEndElement()
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' Only the message text is carried into the new exception, for example
            ' "|Proc;p_Genera_BloqueFirma Motivo;<original message>". The original exception is
            ' not attached as the inner exception.
            Throw New System.Exception("|Proc;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Writes one
    ''' ext:UBLExtension/ext:ExtensionContent/sac:AdditionalInformationVehicle/sac:Vehicle block for
    ''' each vehicle. The order of the calls below fixes the order of the child elements in the
    ''' output.
    ''' </summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Me._strGrupo = "p_Genera_Vehiculo"
        Try
            With writer
                ' A Vehicle list that is Nothing writes nothing. An empty list runs the loop zero
                ' times, so it also writes nothing.
                If comprobante.Vehiculo IsNot Nothing Then
                    For Each d In comprobante.Vehiculo
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationVehicle")
                        .WriteStartElement("sac:Vehicle")

                        ' Serie, Motor, Color, Combustible and Carroceria, along with the other
                        ' string fields called without a guard, are handed to p_WriteElementString
                        ' on every pass. Any omission is left to that helper.
                        p_WriteElementString(writer, d.Serie, "cbc:Serie", "Seriem", "C")
                        ' Numeric fields are written only when they are greater than zero. For
                        ' example, AnioModelo = 0 or a negative value leaves out cbc:YearModel,
                        ' while AnioModelo = 2015 writes it.
                        If d.AnioModelo > 0 Then
                            p_WriteElementString(writer, d.AnioModelo, "cbc:YearModel", "AnioModelo", "C")
                        End If
                        If d.AnioFabricacion > 0 Then
                            p_WriteElementString(writer, d.AnioFabricacion, "cbc:YearManufacture", "AnioFabricacion", "C")
                        End If
                        p_WriteElementString(writer, d.Motor, "cbc:Motor", "Motor", "C")
                        p_WriteElementString(writer, d.Color, "cbc:Color", "Color", "C")
                        p_WriteElementString(writer, d.Combustible, "cbc:Fuel", "Combustible", "C")
                        p_WriteElementString(writer, d.Carroceria, "cbc:BodyPart", "Carroceria", "C")
                        If d.Cilindros > 0 Then
                            p_WriteElementString(writer, d.Cilindros, "cbc:Cylinder", "Cilindros", "C")
                        End If
                        If d.Cilindrada > 0 Then
                            p_WriteElementString(writer, d.Cilindrada, "cbc:Displacement", "Cilindrada", "C")
                        End If
                        p_WriteElementString(writer, d.Traccion, "cbc:Wheel", "Traccion", "C")
                        p_WriteElementString(writer, d.Transmision, "cbc:Broadcast", "Transmision", "C")
                        If d.Ruedas > 0 Then
                            p_WriteElementString(writer, d.Ruedas, "cbc:WheelModel", "Ruedas", "C")
                        End If
                        ' PotenciaHP and PotenciaKW have no greater-than-zero guard, unlike
                        ' Cilindros or Ruedas, so they reach the helper even when they are zero.
                        p_WriteElementString(writer, d.PotenciaHP, "cbc:MotorPowerHP", "PotenciaHP", "C")
                        p_WriteElementString(writer, d.PotenciaKW, "cbc:MotorPowerKW", "PotenciaKW", "C")
                        If d.Ejes > 0 Then
                            p_WriteElementString(writer, d.Ejes, "cbc:NumberAxle", "Ejes", "C")
                        End If
                        p_WriteElementString(writer, d.TipoNeumatico, "cbc:TireType", "TipoNeumatico", "C")
                        If d.Ancho > 0 Then
                            p_WriteElementString(writer, d.Ancho, "cbc:Width", "Ancho", "C")
                        End If
                        If d.largo > 0 Then
                            p_WriteElementString(writer, d.largo, "cbc:Long", "largo", "C")
                        End If
                        If d.DistribucionEjes > 0 Then
                            p_WriteElementString(writer, d.DistribucionEjes, "cbc:DistributionAxle", "DistribucionEjes", "C")
                        End If
                        If d.Alto > 0 Then
                            p_WriteElementString(writer, d.Alto, "cbc:High", "Alto", "C")
                        End If
                        If d.Puertas > 0 Then
                            p_WriteElementString(writer, d.Puertas, "cbc:Door", "Puertas", "C")
                        End If
                        p_WriteElementString(writer, d.Categoria, "cbc:Category", "Categorias", "C")
                        If d.Peso > 0 Then
                            p_WriteElementString(writer, d.Peso, "cbc:weight", "Peso", "C")
                        End If
                        p_WriteElementString(writer, d.Clase, "cbc:Class", "Clase", "C")
                        p_WriteElementString(writer, d.CargaUtil, "cbc:Payload", "CargaUtil", "C")
                        p_WriteElementString(writer, d.PesoBruto, "cbc:GrossWeight", "PesoBruto", "C")
                        p_WriteElementString(writer, d.Pasajeros, "cbc:Passengers", "Pasajeros", "C")
                        p_WriteElementString(writer, d.Asiento, "cbc:Seats", "Asiento", "C")
                        p_WriteElementString(writer, d.Aro, "cbc:rim", "Aro", "C")
                        ' MedidaLlantas alone goes through p_WriteElementStringNulo instead of
                        ' p_WriteElementString.
                        p_WriteElementStringNulo(writer, d.MedidaLlantas, "cbc:RimSize", "MedidaLlantas", "C")
                        ' From here on, the string fields are written only when
                        ' p_ValidaNuloVacio_Cadena accepts them. Kilometro is the exception,
                        ' because it uses the numeric greater-than-zero rule.
                        If p_ValidaNuloVacio_Cadena(d.Placa) Then p_WriteElementString(writer, d.Placa, "cbc:Plate", "Placa", "C")
                        If p_ValidaNuloVacio_Cadena(d.Modelo) Then p_WriteElementString(writer, d.Modelo, "cbc:Model", "Modelo", "C")
                        If p_ValidaNuloVacio_Cadena(d.Marca) Then p_WriteElementString(writer, d.Marca, "cbc:BrandName", "Marca", "C")
                        If d.Kilometro > 0 Then p_WriteElementString(writer, d.Kilometro, "cbc:Kilometres", "Kilometro", "C")
                        If p_ValidaNuloVacio_Cadena(d.NroOrdenTrabajo) Then p_WriteElementString(writer, d.NroOrdenTrabajo, "cbc:workorder", "NroOrdenTrabajo", "C")
                        If p_ValidaNuloVacio_Cadena(d.Zona) Then p_WriteElementString(writer, d.Zona, "cbc:zone", "Zona", "C")
                        If p_ValidaNuloVacio_Cadena(d.NroPedido) Then p_WriteElementString(writer, d.NroPedido, "cbc:ordernumber", "NroPedido", "C")
                        If p_ValidaNuloVacio_Cadena(d.Version) Then
                            p_WriteElementString(writer, d.Version, "cbc:Version", "Version", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(d.FormulaRodante) Then
                            p_WriteElementString(writer, d.FormulaRodante, "cbc:Formulates", "FormulaRodante", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(d.PotenciaMotor) Then
                            p_WriteElementString(writer, d.PotenciaMotor, "cbc:EnginePower", "PotenciaMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(d.ModeloMotor) Then
                            p_WriteElementString(writer, d.ModeloMotor, "cbc:MotorModel", "ModeloMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(d.SerieMotor) Then
                            p_WriteElementString(writer, d.SerieMotor, "cbc:MotorSerie", "SerieMotor", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(d.CentroCarga) Then
                            p_WriteElementString(writer, d.CentroCarga, "cbc:LoadCenter", "CentroCarga", "C")
                        End If
                        ' Closes sac:Vehicle, sac:AdditionalInformationVehicle,
                        ' ext:ExtensionContent and ext:UBLExtension in that order, matching the
                        ' four opening elements above.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    Next
                End If
            End With

        Catch ex As Exception
            ' The message has the same "|Proc;<routine> Motivo;<original message>" form as the
            ' other routines.
            Throw New System.Exception("|Proc;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers the ENTexto entries that have at least one usable text and writes them all inside a
    ''' single sac:FreeText extension. Nothing is written when no entry qualifies.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        Me._strGrupo = "p_Genera_Texto"
        ' Stays True unless the filtered list has at least one entry. It alone decides whether the
        ' wrapper elements are opened.
        Dim sinTextos As Boolean = True
        Try

            With writer

                If comprobante.Texto IsNot Nothing Then
                    ' This check keeps an empty list from running the filter. A list that is
                    ' Nothing is already stopped by the check above.
                    If comprobante.Texto.Count > 0 Then
                        Dim ListaTextoCopia As New List(Of ENTexto)
                        ' Keeps an entry when p_ValidaNuloVacio accepts at least one of Texto1
                        ' to Texto15. Not(Not a AndAlso ... AndAlso Not i) equals a OrElse ...
                        ' OrElse i.
                        ListaTextoCopia = comprobante.Texto.Where(Function(eTexto) Not (Not p_ValidaNuloVacio(eTexto.Texto1) _
                                    AndAlso Not p_ValidaNuloVacio(eTexto.Texto2) AndAlso Not p_ValidaNuloVacio(eTexto.Texto3) _
                                    AndAlso Not p_ValidaNuloVacio(eTexto.Texto4) AndAlso Not p_ValidaNuloVacio(eTexto.Texto5) _
                                    AndAlso Not p_ValidaNuloVacio(eTexto.Texto6) AndAlso Not p_ValidaNuloVacio(eTexto.Texto7) _
                                    AndAlso Not p_ValidaNuloVacio(eTexto.Texto8) AndAlso Not p_ValidaNuloVacio(eTexto.Texto9)) _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto10) OrElse p_ValidaNuloVacio(eTexto.Texto11) _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto12) OrElse p_ValidaNuloVacio(eTexto.Texto13) _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto14) OrElse p_ValidaNuloVacio(eTexto.Texto15)).ToList

                        ' For example, three entries of which only one has a non-empty Texto4 give
                        ' ListaTextoCopia.Count = 1, so sinTextos becomes False.
                        If ListaTextoCopia.Count > 0 Then
                            sinTextos = False
                        End If

                        If sinTextos = False Then
                            ' The wrapper is opened once for all the kept entries. For example,
                            ' two entries that each have Texto1 produce two cbc:FreeText1 elements
                            ' inside the same sac:FreeText.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:FreeText")

                            For Each eTexto In ListaTextoCopia
                                ' The filter above uses p_ValidaNuloVacio, while each write here
                                ' is gated by p_ValidaNuloVacio_Cadena. So whether an entry is
                                ' kept and whether a given field is written are decided by
                                ' different helpers.
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto1) Then
                                    .WriteStartElement("cbc:FreeText1")
                                    ' The text goes out through p_WriteCData inside the
                                    ' cbc:FreeTextN element, together with a matching
                                    ' Texto_libre_N label and "C". The same pattern repeats for
                                    ' fields 2 to 15.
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
                            ' Closes sac:FreeText, ext:ExtensionContent and ext:UBLExtension.
                            ' These are opened only inside the same sinTextos = False branch, so
                            ' every open element gets its close.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                End If

            End With

        Catch ex As Exception
            Throw New System.Exception("|Proc;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one sac:branch extension for each ENSucursal, but only when at least one branch has
    ''' some field that p_ValidaNuloVacio_Cadena accepts.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        Me._strGrupo = "p_Genera_Sucursal"
        Try
            With writer
                ' Set by the first pass below. It guards the second pass, which does the writing.
                Dim haySucursalConDatos As Boolean = False
                If comprobante.Sucursal IsNot Nothing Then
                    If comprobante.Sucursal.Count > 0 Then

                        ' The non-short-circuit Or evaluates all seven checks for a branch, and
                        ' the loop stops at the first branch that has any data.
                        For Each eSucursal As ENSucursal In comprobante.Sucursal
                            If (p_ValidaNuloVacio_Cadena(eSucursal.Direccion) Or p_ValidaNuloVacio_Cadena(eSucursal.Distrito) _
                                Or p_ValidaNuloVacio_Cadena(eSucursal.Provincia) Or p_ValidaNuloVacio_Cadena(eSucursal.Departamento) _
                                Or p_ValidaNuloVacio_Cadena(eSucursal.Telefono) Or p_ValidaNuloVacio_Cadena(eSucursal.Nombre) _
                                Or p_ValidaNuloVacio_Cadena(eSucursal.Fax)) Then

                                haySucursalConDatos = True
                                Exit For
                            End If
                        Next

                        If haySucursalConDatos Then
                            ' Once any branch has data, every branch is written, including
                            ' branches with no data. For example, two branches where only the
                            ' first has a Nombre produce two extensions, and the second
                            ' extension's sac:branch holds only the elements whose fields are not
                            ' Nothing.
                            For Each eSucursal As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:branch")

                                ' Direccion through Nombre are tested only against Nothing, so an
                                ' empty string still reaches p_WriteElementString. Fax, further
                                ' down, uses p_ValidaNuloVacio_Cadena instead.
                                If eSucursal.Direccion IsNot Nothing Then
                                    p_WriteElementString(writer, eSucursal.Direccion, "cbc:address", "Direccion", "C")
                                End If

                                If eSucursal.Distrito IsNot Nothing Then
                                    p_WriteElementString(writer, eSucursal.Distrito, "cbc:district", "Distrito", "C")
                                End If

                                If eSucursal.Provincia IsNot Nothing Then
                                    p_WriteElementString(writer, eSucursal.Provincia, "cbc:province", "Provincia", "C")
                                End If

                                If eSucursal.Departamento IsNot Nothing Then
                                    p_WriteElementString(writer, eSucursal.Departamento, "cbc:department", "Departamento", "C")
                                End If

                                If eSucursal.Telefono IsNot Nothing Then
                                    p_WriteElementString(writer, eSucursal.Telefono, "cbc:phone", "Telefono", "C")
                                End If

                                If eSucursal.Nombre IsNot Nothing Then
                                    p_WriteElementString(writer, eSucursal.Nombre, "cbc:Branchname", "Nombre", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(eSucursal.Fax) Then
                                    p_WriteElementString(writer, eSucursal.Fax, "cbc:fax", "Fax", "C")
                                End If

                                ' Closes sac:branch, ext:ExtensionContent and ext:UBLExtension for
                                ' this branch before the next branch opens its own set.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            Next

                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            ' This routine's message starts with "|Grupo;" while the other routines use "|Proc;".
            ' Code that parses these messages needs to accept both prefixes.
            Throw New System.Exception("|Grupo;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a cac:AdditionalTemplate extension holding whichever of TipoPlantilla, CodigoLogo,
    ''' Idioma and campoAImagenCode128 are accepted by p_ValidaNuloVacio_Cadena.
    ''' </summary>
    Private Sub p_Genera_TipoPlantilla(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Me._strGrupo = "p_Genera_TipoPlantilla"

        Try
            With writer
                ' OrElse stops at the first accepted field. The wrapper is written only when at
                ' least one of the four fields is accepted, so an all-empty template writes
                ' nothing.
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) OrElse p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) _
                    OrElse p_ValidaNuloVacio_Cadena(comprobante.Idioma) OrElse p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalTemplate")

                    ' Each field is checked again, so only the accepted fields appear, always in
                    ' the order TipoPlantilla, Logo, Language, campoAImagenCode128.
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

                    ' Closes cac:AdditionalTemplate, then ext:ExtensionContent and
                    ' ext:UBLExtension.
                    .WriteEndElement()

                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With

        Catch ex As Exception
            Throw New System.Exception("|Proc;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a cac:DocumentAlias extension with the alias, the client's internal identifier and
    ''' the CasoNegocio codes. Unlike the other optional blocks, its wrapper is written on every
    ''' call.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Me._strGrupo = "p_Genera_AliasCliente"

        Try
            With writer
                ' No condition guards these elements, so a document with no alias, no identifier
                ' and no CasoNegocio still gets an empty cac:DocumentAlias.
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("cac:DocumentAlias")

                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) Then
                    ' This routine passes a lowercase "c" as the last argument, while the other
                    ' routines pass "C".
                    p_WriteElementString(writer, comprobante.ComprobanteAlias, "cac:Alias", "Alias", "c")
                End If


                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) Then
                    p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "cac:IdentificadorInterno", "IdcomprobanteCliente", "c")
                End If


                ' When CasoNegocio is Nothing, both CodigoAfectacion and CodigoCaso are left out.
                ' Otherwise each one is written only when p_ValidaNuloVacio_Cadena accepts it.
                If comprobante.CasoNegocio IsNot Nothing Then

                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "cac:CodigoAfectacion", "CodigoAfectacion", "c")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "cac:CodigoCaso", "CodigoCaso", "c")
                    End If

                End If

                ' Closes cac:DocumentAlias, ext:ExtensionContent and ext:UBLExtension, which were
                ' opened unconditionally above.
                .WriteEndElement()

                .WriteEndElement()
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' The message has the "|Proc;" form and carries only the routine name and the original
            ' message text.
            Throw New System.Exception("|Proc;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try


    End Sub

End Class
