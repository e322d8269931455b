' Writes the lodging and notification sections of a voucher's XML through a shared XmlTextWriter,
' as two private steps of the partial class GeneraXML_2_1. Each method records its own name in the
' shared field _strGrupo before working, so that a failure is rethrown with that name in its
' message. Each method skips its section when the source object is Nothing. Lodging data becomes a
' flat run of AdditionalProperty pairs keyed by fixed codes 4000 to 4009. Notification data
' becomes one nested Notification element built from the first notification item.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class GeneraXML_2_1


    ''' <summary>
    ''' Procedimiento que genera el comprobante de hospedaje
    ''' </summary>
    ''' <param name="writer">Se envia el objeto writer</param>
    ''' <param name="comprobante">Se envia el objeto Comrpobante</param>
    ''' <remarks>Genera la estructura de comprobante de hospedaje</remarks>
    Private Sub p_Genera_DatosComprobante_Hospedaje(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Set first so that any exception below is reported under this method's name; the field is
        ' shared, so the next method to run overwrites it.
        _strGrupo = "p_Genera_DatosComprobante_Hospedaje"

        Try
            ' No lodging data means nothing is written, not even an empty element, and no error is
            ' raised.
            If comprobante.Hospedaje Is Nothing Then
                Exit Sub
            End If

            With writer
                ' Each property is an ID/Value pair inside its own AdditionalProperty element, and
                ' is written only when its field is set. A Nothing string compares equal to "" in
                ' Visual Basic, so Nothing is skipped too.
                If comprobante.Hospedaje.PaisPasaporte <> "" Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4000", "evdaria:ID", "CodigoPaisPasaporte", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisPasaporte, "evdaria:Value", "ValorPaisPasaporte", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.PaisResidencia <> "" Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4001", "evdaria:ID", "CodigoPaisResidencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisResidencia, "evdaria:Value", "ValorPaisResidencia", "M")
                    .WriteEndElement()
                End If
                ' An unset Date field holds the type's default, the first day of year 1, so this
                ' comparison skips dates that were never assigned; either day/month order parses
                ' this literal to that same value.
                If comprobante.Hospedaje.FechaIngresoPais <> CDate("01/01/0001") Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4002", "evdaria:ID", "CodigoFechaIngresoPais", "M")
                    ' The "yyyy-MM-dd" pattern gives a four-digit year and two-digit month and day
                    ' joined by hyphens, whatever the current culture's date format.
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd"), "evdaria:Value", "ValorFechaIngresoPais", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.FechaIngresoHospedaje <> CDate("01/01/0001") Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4003", "evdaria:ID", "CodigoFechaIngresoHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd"), "evdaria:Value", "ValorFechaIngresoHospedaje", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.FechaSalidaHospedaje <> CDate("01/01/0001") Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4004", "evdaria:ID", "CodigoFechaSalidaHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd"), "evdaria:Value", "ValorFechaSalidaHospedaje", "M")
                    .WriteEndElement()
                End If
                ' Zero or negative stays are left out; a stay of 3 is written as the text "3"
                ' under code 4005.
                If comprobante.Hospedaje.DiasPermanencia > 0 Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4005", "evdaria:ID", "CodigoDiasPermanencia", "M")
                    p_WriteElementString(writer, CStr(comprobante.Hospedaje.DiasPermanencia), "evdaria:Value", "ValorDiasPermanencia", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.FechaConsumo <> CDate("01/01/0001") Then
                    .WriteStartElement("evdaria:AdditionalProperty")
                    p_WriteElementString(writer, "4006", "evdaria:ID", "CodigoFechaConsumo", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd"), "evdaria:Value", "FechaConsumo", "M")
                    .WriteEndElement()
                End If
                ' Tour-package fields (codes 4007 to 4009) are only looked at when the package
                ' object exists, and each is still written only when it is not empty.
                If Not comprobante.Hospedaje.PaqueteTuristico Is Nothing Then
                    If comprobante.Hospedaje.PaqueteTuristico.NombreApellido <> "" Then
                        .WriteStartElement("evdaria:AdditionalProperty")
                        p_WriteElementString(writer, "4007", "evdaria:ID", "CodigoNombreApellido", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NombreApellido, "evdaria:Value", "NombreApellido", "M")
                        .WriteEndElement()
                    End If
                    If comprobante.Hospedaje.PaqueteTuristico.TipoDocumento <> "" Then
                        .WriteStartElement("evdaria:AdditionalProperty")
                        p_WriteElementString(writer, "4008", "evdaria:ID", "CodigoTipoDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.TipoDocumento, "evdaria:Value", "TipoDocumento", "M")
                        .WriteEndElement()
                    End If
                    If comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento <> "" Then
                        .WriteStartElement("evdaria:AdditionalProperty")
                        p_WriteElementString(writer, "4009", "evdaria:ID", "CodigoNumeroDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento, "evdaria:Value", "NumeroDocumento", "M")
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            ' Callers get a new exception whose message joins this group name and the original
            ' message; the original exception is not attached as an inner exception.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Procedimiento que genera los datos de notificacion
    ''' </summary>
    ''' <param name="writer">Se envia el objeto writer</param>
    ''' <param name="comprobante">Se envia el objeto Comprobante</param>
    ''' <remarks>Genera los datos referente a la notificacion</remarks>
    Private Sub p_Genera_DatosNotificacion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Recorded for the error message built in the Catch block below.
        _strGrupo = "p_Genera_DatosNotificacion"
        Try
            If Not comprobante.Notificacion Is Nothing Then
                ' Only item 0 is used; any further notifications in the list are ignored.
                If comprobante.Notificacion.Count >= 1 Then
                    Dim objNotificacion As ENNotificacion = comprobante.Notificacion.Item(0)
                    ' Notification is opened only if at least one field has text. This test
                    ' includes NombreComercial while the PostalAddress test below does not, so a
                    ' trade name alone yields a Notification holding only PartyLegalEntity.
                    If objNotificacion.Ubigeo <> "" Or objNotificacion.Calle <> "" Or objNotificacion.Urbanizacion <> "" Or objNotificacion.Provincia <> "" Or objNotificacion.Departamento <> "" Or objNotificacion.Distrito <> "" Or objNotificacion.CodPais <> "" Or objNotificacion.NombreComercial <> "" Or objNotificacion.Telefono <> "" Then
                        With writer
                            .WriteStartElement("evdaria:Notification")
                            If objNotificacion.Ubigeo <> "" Or objNotificacion.Calle <> "" Or objNotificacion.Urbanizacion <> "" Or objNotificacion.Provincia <> "" Or objNotificacion.Departamento <> "" Or objNotificacion.Distrito <> "" Or objNotificacion.CodPais <> "" Or objNotificacion.Telefono <> "" Then
                                .WriteStartElement("evdaria:PostalAddress")
                                ' Ubigeo, street, province, department and district are passed to
                                ' the helper even when empty, unlike urbanization, country code
                                ' and telephone, which are guarded.
                                p_WriteElementString(writer, objNotificacion.Ubigeo, "evdaria:ID", "Codigo Ubigeo", "C")
                                p_WriteElementString(writer, objNotificacion.Calle, "evdaria:StreetName", "Direccion completa", "C")
                                ' The urbanization text goes out as CDATA inside its own element,
                                ' which must be opened and closed here around the helper call.
                                If p_ValidaNuloVacio_Cadena(objNotificacion.Urbanizacion) Then
                                    .WriteStartElement("evdaria:CitySubdivisionName")
                                    p_WriteCData(writer, objNotificacion.Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement()
                                End If
                                p_WriteElementString(writer, objNotificacion.Provincia, "evdaria:CityName", "Provincia", "C")
                                p_WriteElementString(writer, objNotificacion.Departamento, "evdaria:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, objNotificacion.Distrito, "evdaria:District", "Distrito", "C")
                                ' Country code and telephone are written only when
                                ' p_ValidaNuloVacio_Cadena returns True for them.
                                If p_ValidaNuloVacio_Cadena(objNotificacion.CodPais) Then p_WriteElementString(writer, objNotificacion.CodPais, "evdaria:IdentificationCode", "Codigo de Pais", "C")
                                If p_ValidaNuloVacio_Cadena(objNotificacion.Telefono) Then p_WriteElementString(writer, objNotificacion.Telefono, "evdaria:Telephone", "Telefono", "C")
                                ' Closes PostalAddress; the writer closes elements in reverse
                                ' order of opening, so this must come before the PartyLegalEntity
                                ' block.
                                .WriteEndElement()
                            End If
                            ' The trade name is wrapped in CDATA inside RegistrationName, itself
                            ' inside PartyLegalEntity, so the two closes below end
                            ' RegistrationName first and PartyLegalEntity second.
                            If p_ValidaNuloVacio_Cadena(objNotificacion.NombreComercial) Then
                                .WriteStartElement("evdaria:PartyLegalEntity")
                                .WriteStartElement("evdaria:RegistrationName")
                                p_WriteCData(writer, objNotificacion.NombreComercial, "NombreComercial", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            ' Closes Notification, leaving the writer at the depth it had on
                            ' entry.
                            .WriteEndElement()
                        End With
                    End If
                End If
            End If
        Catch ex As Exception
            ' This method prefixes its message with "|Proc;" where the lodging method uses
            ' "|Grupo;", so any code that parses these messages must accept both forms.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

End Class
