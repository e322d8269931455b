' Writes optional extension blocks for an electronic document's XML through a shared
' XmlTextWriter. Each block is an ext:UBLExtension holding an ext:ExtensionContent and usually one
' evdaria-prefixed element, built from the ENComprobante data. Each method opens its elements,
' writes children through helper routines such as p_WriteElementString and p_WriteCData, and
' closes exactly as many elements as it opened, so the writer ends at the depth where it started.
' The methods share only the writer and the _strGrupo field, and the caller decides in which order
' the blocks appear. Failures are rethrown as a new exception whose message names the method that
' failed.
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Xml
Imports log4net

Partial Public Class GeneraNCXML_2_1
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(GeneraNCXML_2_1))
    ''' <summary>
    ''' Shared by every method on the instance: each method assigns its own name on entry and its
    ''' catch block reads it back. The value in an error message is whatever was last assigned on
    ''' this instance.
    ''' </summary>
    Dim _strGrupo As String = ""

    ''' <summary>
    ''' Writes one UBLExtension with an empty ExtensionContent every time it is called, whatever the
    ''' document holds.
    ''' </summary>
    Private Sub p_Genera_BloqueFirma(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_BloqueFirma"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                ' Nothing is written between the start and end of ExtensionContent, so
                ' XmlTextWriter closes it as a self-closing tag. The second call then closes
                ' UBLExtension.
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Only the original Message is kept, joined to "|Proc;" and the method name. The
            ' original exception is not attached as InnerException, so its type and stack trace
            ' are lost to the caller.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one vehicle-information extension per entry in comprobante.Vehiculo. Numeric fields
    ''' are left out when they are not above zero, and most text fields near the end are left out
    ''' when p_ValidaNuloVacio_Cadena rejects them.
    ''' </summary>
    Private Sub p_Genera_Vehiculo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Vehiculo"
        Try
            With writer
                ' A Nothing collection writes no output at all. An empty collection also writes
                ' nothing, because the loop body never runs.
                If Not comprobante.Vehiculo Is Nothing Then
                    ' Each vehicle gets its own sibling UBLExtension rather than sharing a
                    ' wrapper. Two vehicles therefore produce two complete extension blocks, one
                    ' after the other.
                    For Each vehiculo As ENVehiculo In comprobante.Vehiculo
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationVehicle")
                        .WriteStartElement("evdaria:Vehicle")
                        ' Serie and the other unguarded fields are always passed to
                        ' p_WriteElementString. Whether an empty or Nothing value still produces
                        ' an element depends on that helper.
                        p_WriteElementString(writer, vehiculo.Serie, "evdaria:Serie", "Seriem", "C")
                        ' A value of zero is treated as absent. For example, Cilindros = 4 writes
                        ' evdaria:Cylinder, while Cilindros = 0 writes no element.
                        If vehiculo.AnioModelo > 0 Then p_WriteElementString(writer, vehiculo.AnioModelo, "evdaria:YearModel", "AnioModelo", "C")
                        If vehiculo.AnioFabricacion > 0 Then p_WriteElementString(writer, vehiculo.AnioFabricacion, "evdaria:YearManufacture", "AnioFabricacion", "C")
                        p_WriteElementString(writer, vehiculo.Motor, "evdaria:Motor", "Motor", "C")
                        p_WriteElementString(writer, vehiculo.Color, "evdaria:Color", "Color", "C")
                        p_WriteElementString(writer, vehiculo.Combustible, "evdaria:Fuel", "Combustible", "C")
                        p_WriteElementString(writer, vehiculo.Carroceria, "evdaria:BodyPart", "Carroceria", "C")
                        If vehiculo.Cilindros > 0.0 Then p_WriteElementString(writer, vehiculo.Cilindros, "evdaria:Cylinder", "Cilindros", "C")
                        If vehiculo.Cilindrada > 0.0 Then p_WriteElementString(writer, vehiculo.Cilindrada, "evdaria:Displacement", "Cilindrada", "C")
                        p_WriteElementString(writer, vehiculo.Traccion, "evdaria:Wheel", "Traccion", "C")
                        p_WriteElementString(writer, vehiculo.Transmision, "evdaria:Broadcast", "Transmision", "C")
                        If vehiculo.Ruedas > 0.0 Then p_WriteElementString(writer, vehiculo.Ruedas, "evdaria:WheelModel", "Ruedas", "C")
                        p_WriteElementString(writer, vehiculo.PotenciaHP, "evdaria:MotorPowerHP", "PotenciaHP", "C")
                        p_WriteElementString(writer, vehiculo.PotenciaKW, "evdaria:MotorPowerKW", "PotenciaKW", "C")
                        If vehiculo.Ejes > 0.0 Then p_WriteElementString(writer, vehiculo.Ejes, "evdaria:NumberAxle", "Ejes", "C")
                        p_WriteElementString(writer, vehiculo.TipoNeumatico, "evdaria:TireType", "TipoNeumatico", "C")
                        If vehiculo.Ancho > 0.0 Then p_WriteElementString(writer, vehiculo.Ancho, "evdaria:Width", "Ancho", "C")
                        If vehiculo.largo > 0.0 Then p_WriteElementString(writer, vehiculo.largo, "evdaria:Long", "largo", "C")
                        If vehiculo.DistribucionEjes > 0.0 Then p_WriteElementString(writer, vehiculo.DistribucionEjes, "evdaria:DistributionAxle", "DistribucionEjes", "C")
                        If vehiculo.Alto > 0.0 Then p_WriteElementString(writer, vehiculo.Alto, "evdaria:High", "Alto", "C")
                        If vehiculo.Puertas > 0.0 Then p_WriteElementString(writer, vehiculo.Puertas, "evdaria:Door", "Puertas", "C")
                        p_WriteElementString(writer, vehiculo.Categoria, "evdaria:Category", "Categorias", "C")
                        If vehiculo.Peso > 0.0 Then p_WriteElementString(writer, vehiculo.Peso, "evdaria:weight", "Peso", "C")
                        p_WriteElementString(writer, vehiculo.Clase, "evdaria:Class", "Clase", "C")
                        p_WriteElementString(writer, vehiculo.CargaUtil, "evdaria:Payload", "CargaUtil", "C")
                        p_WriteElementString(writer, vehiculo.PesoBruto, "evdaria:GrossWeight", "PesoBruto", "C")
                        p_WriteElementString(writer, vehiculo.Pasajeros, "evdaria:Passengers", "Pasajeros", "C")
                        p_WriteElementString(writer, vehiculo.Asiento, "evdaria:Seats", "Asiento", "C")
                        p_WriteElementString(writer, vehiculo.Aro, "evdaria:rim", "Aro", "C")
                        ' MedidaLlantas is the only field in this block that goes through
                        ' p_WriteElementStringNulo instead of p_WriteElementString.
                        p_WriteElementStringNulo(writer, vehiculo.MedidaLlantas, "evdaria:RimSize", "MedidaLlantas", "C")
                        ' From here on, each text field is written only when
                        ' p_ValidaNuloVacio_Cadena accepts it, so a rejected value yields no
                        ' element instead of an empty one.
                        If p_ValidaNuloVacio_Cadena(vehiculo.Placa) Then p_WriteElementString(writer, vehiculo.Placa, "evdaria:Plate", "Placa", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.Modelo) Then p_WriteElementString(writer, vehiculo.Modelo, "evdaria:Model", "Modelo", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.Marca) Then p_WriteElementString(writer, vehiculo.Marca, "evdaria:BrandName", "Marca", "C")
                        If vehiculo.Kilometro > 0.0 Then p_WriteElementString(writer, vehiculo.Kilometro, "evdaria:Kilometres", "Kilometro", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.NroOrdenTrabajo) Then p_WriteElementString(writer, vehiculo.NroOrdenTrabajo, "evdaria:workorder", "NroOrdenTrabajo", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.Zona) Then p_WriteElementString(writer, vehiculo.Zona, "evdaria:zone", "Zona", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.NroPedido) Then p_WriteElementString(writer, vehiculo.NroPedido, "evdaria:ordernumber", "NroPedido", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.Version) Then p_WriteElementString(writer, vehiculo.Version, "evdaria:Version", "Version", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.FormulaRodante) Then p_WriteElementString(writer, vehiculo.FormulaRodante, "evdaria:Formulates", "FormulaRodante", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.PotenciaMotor) Then p_WriteElementString(writer, vehiculo.PotenciaMotor, "evdaria:EnginePower", "PotenciaMotor", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.ModeloMotor) Then p_WriteElementString(writer, vehiculo.ModeloMotor, "evdaria:MotorModel", "ModeloMotor", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.SerieMotor) Then p_WriteElementString(writer, vehiculo.SerieMotor, "evdaria:MotorSerie", "SerieMotor", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.Vin) Then p_WriteElementString(writer, vehiculo.Vin, "evdaria:Vin", "Vin", "C")
                        If p_ValidaNuloVacio_Cadena(vehiculo.CentroCarga) Then p_WriteElementString(writer, vehiculo.CentroCarga, "evdaria:LoadCenter", "CentroCarga", "C")
                        ' The four closes match the four starts in reverse: Vehicle,
                        ' AdditionalInformationVehicle, ExtensionContent, then UBLExtension.
                        ' Dropping one would nest the next vehicle's block inside this one.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    Next
                End If
            End With
        Catch ex As Exception
            ' Same wrapping as the other methods: the message carries "|Proc;" and the method
            ' name, and only the original Message survives.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the ENTexto entries that have at least one usable field and writes them all under a
    ''' single FreeText wrapper. Each of the fifteen fields becomes its own FreeTextN element.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Texto"
        ' Starts as True, meaning there is nothing to write. It becomes False only when the filter
        ' keeps at least one entry, and only then is the wrapper opened.
        Dim blleliminar As Boolean = True

        Try
            With writer
                If Not comprobante.Texto Is Nothing Then
                    ' An empty list is skipped in the same way as a Nothing one, so no empty
                    ' FreeText block is written.
                    If comprobante.Texto.Count > 0 Then
                        Dim lstTextos As New List(Of ENTexto)
                        ' An entry is kept when any of Texto1 to Texto9 passes p_ValidaNuloVacio,
                        ' or when any of Texto10 to Texto15 does. An entry with no such field is
                        ' dropped and never written. For example, an entry with only Texto12 set
                        ' is kept, and one with Texto3 and Texto12 set keeps both.
                        lstTextos = (From eTexto As ENTexto In comprobante.Texto _
                                    Where Not (p_ValidaNuloVacio(eTexto.Texto1) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto2) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto3) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto4) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto5) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto6) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto7) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto8) = False _
                                    AndAlso p_ValidaNuloVacio(eTexto.Texto9) = False) _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto10) = True _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto11) = True _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto12) = True _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto13) = True _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto14) = True _
                                    OrElse p_ValidaNuloVacio(eTexto.Texto15) = True).ToList

                        ' If the filter drops every entry, blleliminar stays True and no output is
                        ' produced.
                        If lstTextos.Count > 0 Then
                            blleliminar = False
                        End If

                        If Not blleliminar Then
                            ' Unlike vehicles and branches, all kept entries share one
                            ' UBLExtension and one FreeText element. For example, three kept
                            ' entries place their FreeTextN children in list order inside the same
                            ' FreeText, so an element such as FreeText1 can appear more than once.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:FreeText")
                            For Each eTexto As ENTexto In lstTextos
                                ' Inside the loop, each field is tested again with
                                ' p_ValidaNuloVacio_Cadena, a different helper from the
                                ' p_ValidaNuloVacio used in the filter. Which elements are written
                                ' follows this second test.
                                If p_ValidaNuloVacio_Cadena(eTexto.Texto1) Then
                                    .WriteStartElement("evdaria:FreeText1")
                                    ' The start and end tags are written around the helper call,
                                    ' so p_WriteCData runs inside the open FreeTextN element.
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
                            ' Closes FreeText, ExtensionContent and UBLExtension, in that order.
                            ' These are the three elements opened before the loop.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' Same wrapping as the other methods, tagged "|Proc;" with the method name.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one branch extension per ENSucursal, but only when at least one branch in the list
    ''' has data. The check runs first, then the writing pass.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Sucursal"
        Dim haySucursalConDatos As Boolean = False

        Try
            With writer
                If Not comprobante.Sucursal Is Nothing Then
                    If comprobante.Sucursal.Count > 0 Then
                        ' This first pass writes nothing. It stops at the first branch where any
                        ' of the seven fields passes p_ValidaNuloVacio_Cadena.
                        For Each Sucursal As ENSucursal In comprobante.Sucursal
                            If p_ValidaNuloVacio_Cadena(Sucursal.Direccion) _
                                Or p_ValidaNuloVacio_Cadena(Sucursal.Distrito) _
                                Or p_ValidaNuloVacio_Cadena(Sucursal.Provincia) _
                                Or p_ValidaNuloVacio_Cadena(Sucursal.Departamento) _
                                Or p_ValidaNuloVacio_Cadena(Sucursal.Telefono) _
                                Or p_ValidaNuloVacio_Cadena(Sucursal.Nombre) _
                                Or p_ValidaNuloVacio_Cadena(Sucursal.Fax) Then
                                haySucursalConDatos = True
                                Exit For
                            End If
                        Next
                        If haySucursalConDatos Then
                            ' Once any branch has data, every branch in the list is written,
                            ' including those without data. For example, if the first branch has
                            ' only Nombre and the second has all fields Nothing, both are written,
                            ' and the second becomes an empty evdaria:branch.
                            For Each Sucursal As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:branch")
                                ' Direccion, Distrito, Provincia, Departamento, Telefono and
                                ' Nombre are tested only against Nothing, so an empty string is
                                ' still passed to the writer. Fax alone must pass
                                ' p_ValidaNuloVacio_Cadena.
                                If Not Sucursal.Direccion Is Nothing Then p_WriteElementString(writer, Sucursal.Direccion, "evdaria:address", "Direccion", "C")
                                If Not Sucursal.Distrito Is Nothing Then p_WriteElementString(writer, Sucursal.Distrito, "evdaria:district", "Distrito", "C")
                                If Not Sucursal.Provincia Is Nothing Then p_WriteElementString(writer, Sucursal.Provincia, "evdaria:province", "Provincia", "C")
                                If Not Sucursal.Departamento Is Nothing Then p_WriteElementString(writer, Sucursal.Departamento, "evdaria:department", "Departamento", "C")
                                If Not Sucursal.Telefono Is Nothing Then p_WriteElementString(writer, Sucursal.Telefono, "evdaria:phone", "Telefono", "C")
                                If Not Sucursal.Nombre Is Nothing Then p_WriteElementString(writer, Sucursal.Nombre, "evdaria:Branchname", "Nombre", "C")
                                If p_ValidaNuloVacio_Cadena(Sucursal.Fax) Then p_WriteElementString(writer, Sucursal.Fax, "evdaria:fax", "Fax", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            Next
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' This message starts with "|Grupo;", while the other methods here use "|Proc;". Code
            ' that splits these messages sees a different tag for this method.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the AdditionalTemplate extension when any of TipoPlantilla, CodigoLogo, Idioma or
    ''' campoAImagenCode128 passes p_ValidaNuloVacio_Cadena. Each child element is then written only
    ''' for the fields that pass.
    ''' </summary>
    Private Sub p_Genera_TipoPlantilla(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer
                ' The negated AND of three negations is equivalent to "any of the first three
                ' passes", and campoAImagenCode128 is OR'ed onto it. For example, if only Idioma
                ' is set, the block is written with just evdaria:Language. If all four fail,
                ' nothing is written.
                If Not (Not p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) AndAlso Not p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) AndAlso Not p_ValidaNuloVacio_Cadena(comprobante.Idioma)) OrElse p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalTemplate")
                    If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) Then p_WriteElementString(writer, comprobante.TipoPlantilla.ToString, "evdaria:TipoPlantilla", "TipoPlantilla", "C")
                    If p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) Then p_WriteElementString(writer, comprobante.CodigoLogo, "evdaria:Logo", "Logo", "C")
                    If p_ValidaNuloVacio_Cadena(comprobante.Idioma) Then p_WriteElementString(writer, comprobante.Idioma, "evdaria:Language", "Idioma", "C")
                    ' The value of campoAImagenCode128 goes into an element of the same name,
                    ' labelled "Imagen128" for the helper.
                    If p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) Then p_WriteElementString(writer, comprobante.campoAImagenCode128, "evdaria:campoAImagenCode128", "Imagen128", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Always writes the DocumentAlias extension, even when every field is rejected. In that case
    ''' DocumentAlias is closed as an empty element.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_AliasCliente"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:DocumentAlias")
                ' The last argument here is a lowercase "c", while the other methods pass an
                ' uppercase "C". What this changes depends on how p_WriteElementString handles
                ' that argument.
                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) Then p_WriteElementString(writer, comprobante.ComprobanteAlias, "evdaria:Alias", "Alias", "c")
                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) Then p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "evdaria:IdentificadorInterno", "IdcomprobanteCliente", "c")
                ' Checking CasoNegocio for Nothing first keeps the property reads on the next
                ' lines from failing when there is no business case. In that case its two elements
                ' are simply omitted.
                If Not comprobante.CasoNegocio Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) Then p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "evdaria:CodigoAfectacion", "CodigoAfectacion", "c")
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) Then p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "evdaria:CodigoCaso", "CodigoCaso", "c")
                End If
                ' Closes DocumentAlias, ExtensionContent and UBLExtension. These closes run on
                ' every path, matching the three starts that are also unconditional.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Same wrapping as the other methods, tagged "|Proc;" with the method name.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
End Class
