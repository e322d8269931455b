Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports System.Security.Cryptography
Imports log4net
Imports PRFI.ModeloClases
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security
Imports System.Data
Imports System.Collections


''' <summary>
''' Validates UBL invoice XML files against an XSD, builds the pipe-separated signature summary
''' string from a signed UBL document, and provides helpers for file I/O, zipping and TripleDES
''' string encryption; validation results are carried between methods through the instance fields
''' strErr and bol_ValidacionXml.
''' </summary>
Public Class ValGenProc
    ''' <summary>
    ''' Accumulates messages from the schema validation callback and from caught exceptions;
    ''' fbol_ValidarXML clears it at the start of every call, so calls on one instance must not
    ''' overlap.
    ''' </summary>
    Dim strErr As String
    ''' <summary>
    ''' Pass/fail flag for the current validation run: reset to True before reading, set to False by
    ''' MyvalidationEventHandle or by any caught exception, and returned by fbol_ValidarXML.
    ''' </summary>
    Dim bol_ValidacionXml As Boolean = True
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(Libreria.XML.Facturacion.ValGenProc))

    ''' <summary>
    ''' Joins folder and file name with a backslash and validates that file; any messages collected
    ''' by fbol_ValidarXML come back through the ByRef strError, and any unexpected exception turns
    ''' into a False result.
    ''' </summary>
    Public Function fbol_ValidarEsquemaXML(ByVal rutaTemporalXml As String, ByVal nombreXml As String, ByVal rutaArchivoXsd As String, ByRef strError As String, ByVal validarConEsquema As Boolean, ByVal tipoDocumento As ModGeneral.TipoDocumento, ByVal cValidar As String) As Boolean
        Dim bol_Continuar As Boolean = True
        Try
            If fbol_ValidarXML(rutaTemporalXml & "\" & nombreXml, rutaArchivoXsd, cValidar, strError) = False Then
                bol_Continuar = False
            End If
        Catch ex As Exception
            bol_Continuar = False

        End Try

        Return bol_Continuar
    End Function

    ''' <summary>
    ''' Here rutaTemporalXml is already the full file path; strError is taken by value, so validator
    ''' messages are not returned to the caller, only the Boolean outcome.
    ''' </summary>
    Public Function fbol_ValidarEsquemaXML_Adjunto(ByVal rutaTemporalXml As String, ByVal rutaArchivoXsd As String, ByVal strError As String, ByVal validarConEsquema As Boolean, ByVal tipoDocumento As ModGeneral.TipoDocumento, ByVal cValidar As String, Optional esComprobanteSUNAT As String = "0") As Boolean
        Dim bol_Continuar As Boolean = True
        Try

            ' Validation only runs when esComprobanteSUNAT, trimmed, is exactly "0" (the default);
            ' any other value skips validation and the method returns True.
            If esComprobanteSUNAT.Trim.ToString = "0" Then 'Si no es comprobante SUNAT se valida
                If fbol_ValidarXML(rutaTemporalXml, rutaArchivoXsd, cValidar, strError) = False Then
                    bol_Continuar = False
                End If
            End If

        Catch ex As Exception
            bol_Continuar = False

        End Try

        Return bol_Continuar
    End Function


    ''' <summary>
    ''' Searches the TaxTotal element for a TaxSubtotal/TaxCategory/TaxScheme chain that contains a
    ''' tagId element, and returns the text of the most recent direct child named tagValor seen
    ''' before that match, in document order.
    ''' </summary>
    Private Function RecuperarTotalIGV(ByVal nodo As XmlElement, ByVal tagBuscar As String, ByVal tagCategoria As String, ByVal tagSchema As String, ByVal tagId As String, ByVal tagValor As String) As String
        Dim totalIGV As String = String.Empty

        ' A missing TaxTotal counts as zero tax rather than an error, so the summary still gets a
        ' numeric field.
        If nodo Is Nothing Then
            Return "0"
        Else
            For Each hijo In nodo.ChildNodes
                If TypeOf (hijo) Is XmlElement Then
                    ' tagValor is looked for among the direct children of nodo, not inside the
                    ' TaxSubtotal, so the captured amount is whichever matching element precedes
                    ' the matching subtotal.
                    If CType(hijo, XmlElement).Name.ToString().Equals(tagValor.Trim()) Then
                        totalIGV = CType(hijo, XmlElement).InnerText
                    End If
                    ' Element names are compared with their prefix (for example
                    ' "cac:TaxSubtotal"), so a document that uses other prefixes for the same
                    ' namespaces will not match.
                    If CType(hijo, XmlElement).Name.ToString().Equals(tagBuscar.Trim()) Then

                        For Each categoria In hijo.ChildNodes
                            If TypeOf (categoria) Is XmlElement Then
                                If CType(categoria, XmlElement).Name.ToString().Equals(tagCategoria.Trim()) Then

                                    For Each schema As XmlNode In categoria.ChildNodes
                                        If TypeOf (schema) Is XmlElement Then
                                            If CType(schema, XmlElement).Name.ToString().Equals(tagSchema.Trim()) Then

                                                For Each id In schema.ChildNodes
                                                    If TypeOf (id) Is XmlElement Then

                                                        If CType(id, XmlElement).Name.ToString().Equals(tagId.Trim()) Then
                                                            ' Returns on the first scheme that holds a tagId
                                                            ' child; if no tagValor element came before it, the
                                                            ' result is the empty string that totalIGV started
                                                            ' with.
                                                            Return totalIGV
                                                        End If
                                                    End If
                                                Next

                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next

                    End If
                End If
            Next

        End If
        ' Nothing here means a TaxTotal was present but no scheme with tagId was found; this
        ' differs from the "0" returned for a missing node.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds strFirma and sets valorHash from a signed UBL file, returning 0 on success or a
    ''' nonzero code naming the first missing or invalid piece (1 issuer id, 3/4 ID parts, 7 issue
    ''' date, 8 receiver type, 10 digest, 11 signature value, 12 ID without a hyphen).
    ''' </summary>
    Public Function ObtenerFirma(ByVal archivo As String, ByVal tipoDocumento As ModGeneral.TipoDocumento, ByVal objGeneral As General, ByRef valorHash As String, ByRef strFirma As String) As Integer

        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim xnode As XmlElement
        ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(archivo)
        Dim cadena() As String
        Dim namespaceManager As XmlNamespaceManager
        Dim strBuilder As StringBuilder = New StringBuilder()

        namespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
        ' The ext and ds prefixes registered here are the only ones used by the XPath queries run
        ' against namespaceManager; the cbc and cac lookups in the other branches use
        ' ObtenerXmlNamespaces or element names instead.
        namespaceManager.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        namespaceManager.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        namespaceManager.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

        namespaceManager.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")

        ' The two document types handled first return only the signature value, with valorHash
        ' untouched; every other type gets the full eleven-field summary.
        Select Case tipoDocumento

            ' For this type the summary is just the ds:SignatureValue text with CRLF pairs
            ' removed.
            Case ModGeneral.TipoDocumento.NumeradoNoEmitido
                'Se agrega el sigpad
                Dim xdata As String = LeerArchivo(archivo)

                Dim nodoFirma As XmlNode = xmlDoc.SelectSingleNode("*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent/ds:Signature/ds:SignatureValue", namespaceManager)
                Dim strFirmaValor As String = If(nodoFirma Is Nothing, Nothing, nodoFirma.InnerText)

                ' For a String, "= Nothing" is also true for an empty string, so an empty
                ' SignatureValue element returns 11 just like a missing one.
                If strFirmaValor = Nothing Then
                    Return 11
                Else
                    ' Base64 signature text is often wrapped across lines in the file; removing
                    ' CRLF pairs keeps it on one line inside the pipe-separated string.
                    strFirmaValor = Replace(strFirmaValor, Chr(13) & Chr(10), "")
                    strBuilder.Append(strFirmaValor)
                End If

            ' Same handling as NumeradoNoEmitido: only the single-line signature value is
            ' returned.
            Case ModGeneral.TipoDocumento.ConsolidadoBoletas
                'Se agrega el sigpad
                Dim xdata As String = LeerArchivo(archivo)

                Dim nodoFirma As XmlNode = xmlDoc.SelectSingleNode("*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent/ds:Signature/ds:SignatureValue", namespaceManager)
                Dim strFirmaValor As String = If(nodoFirma Is Nothing, Nothing, nodoFirma.InnerText)

                If strFirmaValor = Nothing Then
                    Return 11
                Else
                    strFirmaValor = Replace(strFirmaValor, Chr(13) & Chr(10), "")
                    strBuilder.Append(strFirmaValor)
                End If

            ' General path: every field is read in turn and checked immediately, so the first
            ' failure decides the return code and strFirma is left unchanged.
            Case Else
                ' Se obtiene el ruc del emisor
                Dim rucEmisor As String = ""
                ' The issuer id is read by XPath for version 2.1 and by a recursive child search
                ' for older versions; the version comes from objGeneral, not from the XML itself.
                If objGeneral.oENComprobante.VersionUbl = "2.1" Then
                    Dim nav As XPath.XPathNavigator = xmlDoc.CreateNavigator()
                    Dim resolver As XmlNamespaceManager = ObtenerXmlNamespaces(nav)
                    rucEmisor = NodeValue(nav.SelectSingleNode("*/cac:AccountingSupplierParty/cac:Party/cac:PartyIdentification/cbc:ID", resolver), String.Empty)
                Else
                    xnode = xmlDoc.DocumentElement.Item("cac:AccountingSupplierParty")
                    rucEmisor = RecuperarValorHijo(xnode, "cbc:CustomerAssignedAccountID")
                End If


                ' Both Nothing and an empty string from the lookups return 1.
                If rucEmisor Is Nothing OrElse rucEmisor.Length <= 0 Then
                    Return 1
                End If

                ' Se obtiene el tipo de documento asi como la serie y correlativo del comprobante
                cadena = xmlDoc.DocumentElement.Item("cbc:ID").InnerText.Split("-"c)
                ' The document ID is split on "-"; "F001-123" gives ["F001","123"] and passes,
                ' while an ID without a hyphen has upper bound 0 and returns 12, and any parts
                ' after the second are ignored.
                If cadena.GetUpperBound(0) < 1 Then
                    Return 12
                End If
                Dim tipoComprobante As String = cadena(0)
                Dim serieCorrelativo As String = cadena(1)

                ' An ID such as "-123" gives an empty first part, which equals Nothing for a VB
                ' String, so this returns 3; "F001-" returns 4 at the next check.
                If tipoComprobante = Nothing Then
                    Return 3
                End If

                If serieCorrelativo = Nothing Then
                    Return 4
                End If
                ' Se obtiene el total valor de ventas

                xnode = xmlDoc.DocumentElement.Item("cac:TaxTotal")
                Dim totalIgv As String = ""
                ' For version 2.0 the tax amount is found by walking element names; otherwise the
                ' XPath loop below is used.
                If objGeneral.oENComprobante.VersionUbl = "2.0" Then
                    totalIgv = RecuperarTotalIGV(xnode, "cac:TaxSubtotal", "cac:TaxCategory", "cac:TaxScheme", "cbc:TaxTypeCode", "cbc:TaxAmount")
                Else
                    Dim nav As XPath.XPathNavigator = xmlDoc.CreateNavigator()
                    Dim resolver As XmlNamespaceManager = ObtenerXmlNamespaces(nav)
                    ' Assigning the Integer 0 makes totalIgv the text "0", which is what goes into
                    ' the summary when no subtotal is named IGV.
                    totalIgv = 0
                    For Each nodoImpTaxExempt As XPath.XPathNavigator In nav.Select("*/cac:TaxTotal/cac:TaxSubtotal", resolver)
                        ' Every TaxSubtotal must have cac:TaxCategory/cac:TaxScheme/cbc:Name,
                        ' since a missing node makes InnerXml throw out of this method; when
                        ' several subtotals are IGV, the last one wins.
                        Dim nombreTributo As String = nodoImpTaxExempt.SelectSingleNode("cac:TaxCategory/cac:TaxScheme/cbc:Name", resolver).InnerXml
                        If nombreTributo = "IGV" Then
                            totalIgv = nodoImpTaxExempt.SelectSingleNode("cbc:TaxAmount", resolver).InnerXml
                        End If
                    Next

                End If


                ' Se obtiene la fecha de emision
                Dim fechaEmision As String = xmlDoc.DocumentElement.Item("cbc:IssueDate").InnerText

                ' IsDate uses the current culture's date parsing, so the same IssueDate text can
                ' pass or fail depending on the machine's regional settings.
                If Not IsDate(fechaEmision) Then
                    Return 7
                End If

                ' Se obtiene el tipo de documento del receptor
                Dim tipoReceptor As String = ""
                ' For version 2.1 the receiver type is the schemeID attribute of the customer's
                ' PartyIdentification/cbc:ID; for older versions it is the text of
                ' cbc:AdditionalAccountID.
                If objGeneral.oENComprobante.VersionUbl = "2.1" Then
                    Dim nav As XPath.XPathNavigator = xmlDoc.CreateNavigator()
                    Dim resolver As XmlNamespaceManager = ObtenerXmlNamespaces(nav)
                    Dim nodoReceptor As XPath.XPathNavigator = nav.SelectSingleNode("*/cac:AccountingCustomerParty/cac:Party/cac:PartyIdentification/cbc:ID", resolver)
                    ' GetAttribute returns an empty string when schemeID is absent, which leads to
                    ' return code 8 below.
                    If nodoReceptor IsNot Nothing Then tipoReceptor = nodoReceptor.GetAttribute("schemeID", "")
                Else
                    xnode = xmlDoc.DocumentElement.Item("cac:AccountingCustomerParty")
                    tipoReceptor = RecuperarValorHijo(xnode, "cbc:AdditionalAccountID")
                End If

                If tipoReceptor = Nothing Then
                    Return 8
                End If

                ' Se obtiene el numero de documento de identidad del receptor

                xnode = xmlDoc.DocumentElement.Item("cac:AccountingCustomerParty")
                ' The receiver number is not checked for emptiness on this path, so an empty value
                ' still produces a summary with an empty field.
                Dim numeroReceptor As String = ""
                If objGeneral.oENComprobante.VersionUbl = "2.1" Then
                    Dim nav As XPath.XPathNavigator = xmlDoc.CreateNavigator()
                    Dim resolver As XmlNamespaceManager = ObtenerXmlNamespaces(nav)
                    numeroReceptor = NodeValue(nav.SelectSingleNode("*/cac:AccountingCustomerParty/cac:Party/cac:PartyIdentification/cbc:ID", resolver), String.Empty)
                Else
                    numeroReceptor = RecuperarValorHijo(xnode, "cbc:CustomerAssignedAccountID")
                End If

                'Se obtine el sigpad
                Dim xdata As String = LeerArchivo(archivo)
                Dim resultadoHash As String
                Dim strFirmaValor As String

                'Se obtine el valor de la firma digesvalue
                Try
                    ' If the Signature path is missing, nodoFirma is Nothing and InnerText throws;
                    ' the Catch turns that into code 11, the same as an empty value.
                    Dim nodoFirma As XmlNode = xmlDoc.SelectSingleNode("*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent/ds:Signature/ds:SignatureValue", namespaceManager)
                    strFirmaValor = nodoFirma.InnerText

                    If strFirmaValor = Nothing Then
                        Return 11
                    Else

                        strFirmaValor = Replace(strFirmaValor, Chr(13) & Chr(10), "")
                    End If
                Catch ex As Exception
                    log.Error(ex.Message, ex)
                    Return 11
                End Try
                Try
                    'recuperar el valor del Hash
                    Dim node As XmlNode = xmlDoc.SelectSingleNode("*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent/ds:Signature/ds:SignedInfo/ds:Reference/ds:DigestValue", namespaceManager)
                    ' A missing DigestValue node throws here and is reported as code 10 by the
                    ' Catch.
                    resultadoHash = node.InnerText
                    ' valorHash is set before the empty check, so the caller receives the digest
                    ' text (possibly empty) even when 10 is returned.
                    valorHash = resultadoHash 'Se obtiene el valorHash
                    If resultadoHash = Nothing Then
                        Return 10
                    End If

                Catch ex As Exception
                    log.Error(ex.Message, ex)
                    Return 10
                End Try

                ' Se obtiene el tipo de documento
                Dim valor As String
                ' The second summary field comes from the caller's object, not from the XML.
                valor = objGeneral.oENComprobante.TipoComprobante
                Dim montoTotal As String
                ' Debit notes keep their payable amount under cac:RequestedMonetaryTotal, while
                ' all other types use cac:LegalMonetaryTotal; RecuperarValorHijo throws if the
                ' chosen element is missing.
                Select Case tipoDocumento
                    Case ModGeneral.TipoDocumento.NotaDebito
                        xnode = xmlDoc.DocumentElement.Item("cac:RequestedMonetaryTotal")
                        montoTotal = RecuperarValorHijo(xnode, "cbc:PayableAmount")
                    Case Else
                        xnode = xmlDoc.DocumentElement.Item("cac:LegalMonetaryTotal")
                        montoTotal = RecuperarValorHijo(xnode, "cbc:PayableAmount")
                End Select

                ' Creamos el SigpadData con los datos obtenidos
                strBuilder.Append(rucEmisor)
                ' Summary layout, always in this order: issuer|type from objGeneral|ID prefix|ID
                ' suffix|IGV|payable amount|issue date|receiver type|receiver
                ' number|digest|signature.
                strBuilder.Append("|")
                strBuilder.Append(valor)
                strBuilder.Append("|")
                strBuilder.Append(tipoComprobante)
                strBuilder.Append("|")
                strBuilder.Append(serieCorrelativo)
                strBuilder.Append("|")
                strBuilder.Append(totalIgv)
                strBuilder.Append("|")
                strBuilder.Append(montoTotal)
                strBuilder.Append("|")
                strBuilder.Append(fechaEmision)
                strBuilder.Append("|")
                strBuilder.Append(tipoReceptor)
                strBuilder.Append("|")
                strBuilder.Append(numeroReceptor)
                strBuilder.Append("|")
                'Se agrega el valor del hash
                strBuilder.Append(resultadoHash)
                strBuilder.Append("|")
                strBuilder.Append(strFirmaValor)

        End Select

        ' strFirma is assigned only on the success path; every early Return leaves the caller's
        ' value as it was.
        strFirma = strBuilder.ToString()
        Return 0

    End Function


    ''' <summary>
    ''' Same summary as ObtenerFirma but driven only by the XML: the UBL version is read from the
    ''' document and the type code comes from objdocumento, with codes 9 for a missing receiver
    ''' number and no check on the receiver type.
    ''' </summary>
    Public Function ObtenerFirma_archivoXML(ByVal archivo As String, ByVal objdocumento As General_Xml, ByRef valorHash As String, ByRef strFirma As String, Optional tblPrefijos As DataTable = Nothing) As Integer
        Dim xmlDoc As New XmlDocument()
        ' When a prefix table is passed, the document is produced by FormatearXML from the file
        ' instead of being loaded directly.
        If tblPrefijos IsNot Nothing Then
            xmlDoc = New FormatearXML().FormatearXML(archivo, tblPrefijos)
        Else
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(archivo)
        End If

        Dim xnode As XmlElement
        Dim cadena() As String
        Dim strBuilder As StringBuilder = New StringBuilder()

        ' One navigator and one namespace manager serve every XPath query below, including the ext
        ' and ds signature paths.
        Dim nav As XPath.XPathNavigator = xmlDoc.CreateNavigator()
        Dim resolver As XmlNamespaceManager = ObtenerXmlNamespaces(nav)


        ' A document without cbc:UBLVersionID is treated as version 2.0.
        Dim versionXml As String = NodeValue(nav.SelectSingleNode("*/cbc:UBLVersionID", resolver), "2.0")
        ' Se obtiene el ruc del emisor
        Dim rucEmisor As String = ""
        ' For 2.1 the issuer id comes from PartyIdentification/cbc:ID; older versions use
        ' cbc:CustomerAssignedAccountID found anywhere under AccountingSupplierParty.
        If versionXml = "2.1" Then
            rucEmisor = NodeValue(nav.SelectSingleNode("*/cac:AccountingSupplierParty/cac:Party/cac:PartyIdentification/cbc:ID", resolver), "")

            ' If PartyIdentification is absent or blank, the issuer id falls back to
            ' PartyTaxScheme/cbc:CompanyID.
            If rucEmisor.Trim.Length = 0 Then
                rucEmisor = NodeValue(nav.SelectSingleNode("*/cac:AccountingSupplierParty/cac:Party/cac:PartyTaxScheme/cbc:CompanyID", resolver), "")

            End If

        Else
            xnode = xmlDoc.DocumentElement.Item("cac:AccountingSupplierParty")
            rucEmisor = RecuperarValorHijo(xnode, "cbc:CustomerAssignedAccountID")
        End If

        ' Both an empty result and Nothing from RecuperarValorHijo return 1.
        If rucEmisor Is Nothing OrElse rucEmisor.Length <= 0 Then
            Return 1
        End If

        ' Se obtiene el tipo de documento asi como la serie y correlativo del comprobante
        cadena = xmlDoc.DocumentElement.Item("cbc:ID").InnerText.Split("-"c)
        Dim tipoComprobante As String = ""
        Dim serieCorrelativo As String = ""
        ' This method requires exactly two parts: "F001-123" passes, while "A-B-C" (upper bound 2)
        ' or an ID without a hyphen returns 12.
        If cadena.GetUpperBound(0) = 1 Then
            tipoComprobante = cadena(0)
            serieCorrelativo = cadena(1)
        Else
            Return 12
        End If

        ' An empty part equals Nothing for a VB String, so "-123" returns 3 and "F001-" returns 4.
        If tipoComprobante = Nothing Then
            Return 3
        End If

        If serieCorrelativo = Nothing Then
            Return 4
        End If
        ' Se obtiene el total valor de ventas
        Dim totalIgv As String = ""
        ' Version 2.0 uses the element-name walk in RecuperarTotalIGV; every other version sums
        ' nothing and simply keeps the last IGV subtotal's amount.
        If versionXml = "2.0" Then
            xnode = xmlDoc.DocumentElement.Item("cac:TaxTotal")
            totalIgv = RecuperarTotalIGV(xnode, "cac:TaxSubtotal", "cac:TaxCategory", "cac:TaxScheme", "cbc:TaxTypeCode", "cbc:TaxAmount")
        Else

            ' Starts as the text "0", which remains if no subtotal's scheme name is exactly "IGV".
            totalIgv = 0
            For Each nodoImpTaxExempt As XPath.XPathNavigator In nav.Select("*/cac:TaxTotal/cac:TaxSubtotal", resolver)
                ' Every TaxSubtotal must carry a scheme Name, since a missing node throws out of
                ' this method.
                Dim nombreTributo As String = nodoImpTaxExempt.SelectSingleNode("cac:TaxCategory/cac:TaxScheme/cbc:Name", resolver).InnerXml
                If nombreTributo = "IGV" Then
                    totalIgv = nodoImpTaxExempt.SelectSingleNode("cbc:TaxAmount", resolver).InnerXml
                End If
            Next

        End If


        ' Se obtiene la fecha de emision
        Dim fechaEmision As String = xmlDoc.DocumentElement.Item("cbc:IssueDate").InnerText

        ' Culture-dependent check through VB IsDate; failure returns 7.
        If Not IsDate(fechaEmision) Then
            Return 7
        End If

        ' Se obtiene el tipo de documento del receptor
        Dim tipoReceptor As String = ""

        ' For 2.1 the receiver type is filled in together with the receiver number below, so
        ' nothing is done here.
        If versionXml = "2.1" Then
        Else
            xnode = xmlDoc.DocumentElement.Item("cac:AccountingCustomerParty")
            tipoReceptor = RecuperarValorHijo(xnode, "cbc:AdditionalAccountID")


        End If


        ' Se obtiene el numero de documento de identidad del receptor
        Dim numeroReceptor As String = ""

        ' For 2.1, PartyIdentification/cbc:ID supplies both number and type (schemeID); when it is
        ' blank, PartyTaxScheme/cbc:CompanyID supplies them instead.
        If versionXml = "2.1" Then
            numeroReceptor = NodeValue(nav.SelectSingleNode("*/cac:AccountingCustomerParty/cac:Party/cac:PartyIdentification/cbc:ID", resolver), "")
            If numeroReceptor.Trim.Length > 0 Then
                ' Re-selecting the node is safe here because a non-empty number means the node
                ' exists.
                tipoReceptor = nav.SelectSingleNode("*/cac:AccountingCustomerParty/cac:Party/cac:PartyIdentification/cbc:ID", resolver).GetAttribute("schemeID", "")
            End If
            ' The fallback type is taken from CompanyID only if PartyIdentification gave no
            ' schemeID.
            If numeroReceptor.Trim.Length = 0 Then
                numeroReceptor = NodeValue(nav.SelectSingleNode("*/cac:AccountingCustomerParty/cac:Party/cac:PartyTaxScheme/cbc:CompanyID", resolver), "")

                If tipoReceptor.Trim.Length = 0 Then
                    Dim nodoReceptor As XPath.XPathNavigator = nav.SelectSingleNode("*/cac:AccountingCustomerParty/cac:Party/cac:PartyTaxScheme/cbc:CompanyID", resolver)
                    If nodoReceptor IsNot Nothing Then tipoReceptor = nodoReceptor.GetAttribute("schemeID", "")
                End If

            End If
            ' Trimming here means a number made only of spaces becomes empty and returns 9 below.
            numeroReceptor = numeroReceptor.Trim
            tipoReceptor = tipoReceptor.Trim
        Else
            xnode = xmlDoc.DocumentElement.Item("cac:AccountingCustomerParty")
            numeroReceptor = RecuperarValorHijo(xnode, "cbc:CustomerAssignedAccountID")


        End If


        ' Empty or Nothing both return 9; an empty receiver type is not rejected by this method.
        If numeroReceptor = Nothing Then
            Return 9
        End If

        Dim xdata As String = xmlDoc.InnerXml

        ' NodeValue turns a missing signature node into an empty string, which equals Nothing and
        ' returns 11 without an exception.
        Dim resultadoFirma As String = NodeValue(nav.SelectSingleNode("*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent/ds:Signature/ds:SignatureValue", resolver), String.Empty)
        If resultadoFirma = Nothing Then
            Return 11
        Else
            ' CRLF pairs are removed so the Base64 signature stays on one line in the
            ' pipe-separated summary.
            resultadoFirma = Replace(resultadoFirma, Chr(13) & Chr(10), "")
        End If

        ' Se obtine el hash del sigla
        Dim resultadoHash As String = NodeValue(nav.SelectSingleNode("*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent/ds:Signature/ds:SignedInfo/ds:Reference/ds:DigestValue", resolver), String.Empty)
        ' valorHash is set before the check, so the caller sees the digest text even when 10 is
        ' returned.
        valorHash = resultadoHash
        If resultadoHash = Nothing Then
            Return 10
        End If

        ' Se obtiene el tipo de documento

        Dim valor As String
        valor = objdocumento.TipoDocumento

        Dim montoTotal As String
        ' Type code "08" reads the amount from cac:RequestedMonetaryTotal, matching the NotaDebito
        ' case in ObtenerFirma; all other codes use cac:LegalMonetaryTotal.
        Select Case objdocumento.TipoDocumento
            Case "08"
                xnode = xmlDoc.DocumentElement.Item("cac:RequestedMonetaryTotal")
                montoTotal = RecuperarValorHijo(xnode, "cbc:PayableAmount")

            Case Else
                xnode = xmlDoc.DocumentElement.Item("cac:LegalMonetaryTotal")
                montoTotal = RecuperarValorHijo(xnode, "cbc:PayableAmount")

        End Select


        ' Creamos el SigpadData con los datos obtenidos
        strBuilder.Append(rucEmisor)
        ' Same eleven-field layout as ObtenerFirma, separated by "|", with the type code from
        ' objdocumento as the second field.
        strBuilder.Append("|")
        strBuilder.Append(valor)
        strBuilder.Append("|")
        strBuilder.Append(tipoComprobante)
        strBuilder.Append("|")
        strBuilder.Append(serieCorrelativo)
        strBuilder.Append("|")
        strBuilder.Append(totalIgv)
        strBuilder.Append("|")
        strBuilder.Append(montoTotal)
        strBuilder.Append("|")
        strBuilder.Append(fechaEmision)
        strBuilder.Append("|")
        strBuilder.Append(tipoReceptor)
        strBuilder.Append("|")
        strBuilder.Append(numeroReceptor)
        strBuilder.Append("|")
        strBuilder.Append(resultadoHash)
        strBuilder.Append("|")
        strBuilder.Append(resultadoFirma)

        ' Only reached when every check passed; early returns leave strFirma unchanged.
        strFirma = strBuilder.ToString()
        Return 0

    End Function

    ''' <summary>
    ''' Depth-first search under nodo for the first element named tagBuscar, prefix included, with
    ''' non-empty text; nodo must not be Nothing, since its ChildNodes is read at once.
    ''' </summary>
    Private Function RecuperarValorHijo(ByVal nodo As XmlElement, ByVal tagBuscar As String) As String
        Dim resultado As String = String.Empty

        ' Only element children are examined; text, comment and whitespace nodes are skipped.
        For Each hijo In nodo.ChildNodes
            If TypeOf (hijo) Is XmlElement Then
                ' A matching element with empty text does not end the search; the walk continues
                ' into its own children and then into later siblings.
                If CType(hijo, XmlElement).Name.ToString().Equals(tagBuscar.Trim()) Then
                    resultado = CType(hijo, XmlElement).InnerText
                End If

                ' resultado stays empty until a non-empty match, so the first non-empty match in
                ' document order is returned.
                If resultado.Length > 0 Then
                    Return resultado
                ElseIf CType(hijo, XmlElement).ChildNodes.Count > 0 Then
                    'Consultamos en los nodos hijos
                    Dim valorHijo As String = RecuperarValorHijo(CType(hijo, XmlElement), tagBuscar)
                    ' Nothing from a subtree means no match there, so the loop moves on to the
                    ' next sibling.
                    If valorHijo IsNot Nothing Then
                        Return valorHijo
                    End If
                End If
            End If
        Next

        ' Nothing means no element with that name and non-empty text exists under nodo; callers
        ' treat this like an empty string.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the text from the last occurrence of the start tag before the first closing tag
    ''' through the end of that closing tag, or Nothing on any error.
    ''' </summary>
    Private Function ObtenerSegmento(ByVal strInfoArchivo As String, ByVal strEtiquetaInicial As String, ByVal strEtiquetaCierre As String) As String
        Try
            Dim intLongituEtiquetaInicial As Integer 'Almacena la longitud de la etiqueta de inicio a buscar
            Dim intLongituEtiquetaCierre As Integer 'Almacena la longitud de la etiqueta de cierre a buscar

            ' Posicion Inicial y final del texto que se va Recortar
            Dim intInicio As Integer = 0
            Dim intFinal As Integer = 0
            Dim strParteTexto As String = "" 'parte del texto para ser Evaluada
            'Obtenemos la longitud de la etiqueta
            intLongituEtiquetaInicial = strEtiquetaInicial.Length
            intLongituEtiquetaCierre = strEtiquetaCierre.Length
            ' Mid is 1-based, so positions run from 1; the last character position is not
            ' examined.
            For i As Integer = 1 To strInfoArchivo.Length - 1
                strParteTexto = Mid(strInfoArchivo, i, intLongituEtiquetaInicial)
                ' intInicio keeps being overwritten, so it ends at the last start tag found before
                ' the loop stops at the first closing tag.
                If strParteTexto = strEtiquetaInicial Then
                    intInicio = i
                End If
                strParteTexto = Mid(strInfoArchivo, i, intLongituEtiquetaCierre)
                ' Exit For stops at the first closing tag; for "<a><b>x</b></a>" with "<b>" and
                ' "</b>", intInicio is 4 and intFinal is 8.
                If strParteTexto = strEtiquetaCierre Then
                    intFinal = i
                    Exit For
                End If
            Next

            ' Length is end of closing tag minus start: (8 + 4) - 4 = 8, giving "<b>x</b>"; if the
            ' start tag was never found, intInicio stays 0 and Mid throws, which the Catch turns
            ' into Nothing.
            Return Mid(strInfoArchivo, intInicio, (intFinal + intLongituEtiquetaCierre) - intInicio)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file as text with StreamReader's default encoding detection; any failure
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Private Function LeerArchivo(ByVal archivo As String) As String
        Try

            Dim FILE_NAME As String = archivo
            Dim strContenido As String

            ' Se lee todo el contenido del fichero XML y se almacena en un string
            Dim objReader As New StreamReader(FILE_NAME)
            ' The reader is closed only on success; if ReadToEnd throws, the Catch returns without
            ' closing it.
            strContenido = objReader.ReadToEnd()
            objReader.Close()

            Return strContenido

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deleting a file that does not exist is not an error; only a failing delete raises.
    ''' </summary>
    Private Sub EliminarArchivoXML(ByVal archivo As String)
        Try
            ' Se comprueba que el archivo exista
            If File.Exists(archivo) Then
                File.Delete(archivo)
            End If

        Catch ex As Exception

            ' The new exception carries no message or inner exception, so callers cannot see the
            ' original cause.
            Throw New Exception()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the given text to rutaArchivo, replacing any existing file, followed by a line
    ''' terminator.
    ''' </summary>
    Private Sub CrearArchivoXML(ByVal rutaArchivo As String, ByVal archivo As String)
        Try

            Dim sw As New StreamWriter(rutaArchivo)
            sw.WriteLine(archivo)
            sw.Flush()
            sw.Dispose()

        Catch ex As Exception

            ' As in EliminarArchivoXML, failures surface as a bare Exception without the original
            ' details.
            Throw New Exception()

        End Try
    End Sub

    ''' <summary>
    ''' Validates a file against one XSD after removing its UBLExtensions block, returning
    ''' bol_ValidacionXml and passing the accumulated messages back through msgError.
    ''' </summary>
    Private Function fbol_ValidarXML(ByVal rutaArchivoXml As String, ByVal rutaArchivoXsd As String, ByVal cValidar As String, ByRef msgError As String) As Boolean
        Dim mycol As XmlSchemaCollection = New XmlSchemaCollection()

        Dim reader As XmlValidatingReader
        Dim linea As Integer = 0
        ' Clearing the shared field here keeps messages from an earlier call on this instance out
        ' of this run's result.
        strErr = String.Empty

        Try
            ' Declaramos el documento a validar
            Dim doc As XmlDocument = New XmlDocument()
            ' No resolver means the load does not fetch external resources referenced by the file.
            doc.XmlResolver = Nothing

            ' Cargamos el documento XML a validar
            doc.Load(rutaArchivoXml)
            'Se quita el tag <ext:UBLExtensions> </ext:UBLExtensions> y <ext:UBLExtension> </ext:UBLExtension> del bloque de signature
            Dim xml As String = doc.InnerXml
            Dim inicioIgn As String = "<ext:UBLExtensions>"
            Dim finIgn As String = "</ext:UBLExtensions>"
            Dim snippet As String

            ' The search is ordinal, case-sensitive and exact, so the whole start tag text must
            ' match.
            Dim inicio As Int32 = xml.IndexOf(inicioIgn)
            ' Only used when the start tag is found; if it has no matching end tag, Substring
            ' fails and the general Catch reports the run as failed.
            Dim fin As Int32 = xml.IndexOf(finIgn) + finIgn.Length

            ' Reassigning InnerXml re-parses the document, so the text left after the removal must
            ' still be well-formed XML.
            If inicio > -1 Then
                snippet = xml.Substring(inicio, fin - inicio)
                doc.InnerXml = xml.Replace(snippet, "")
            End If
            ' The flag is reset only after loading and stripping, so a load error is caught with
            ' the flag set to False.
            bol_ValidacionXml = True

            ' Instanciamos el validador y le pasamos el documento
            reader = New XmlValidatingReader(doc.InnerXml, XmlNodeType.Document, Nothing)
            ' cValidar is the target namespace under which the XSD at rutaArchivoXsd is
            ' registered; it must match the namespace of the document's root element for
            ' validation to apply.
            mycol.Add(cValidar, rutaArchivoXsd)
            reader.Schemas.Add(mycol)
            reader.ValidationType = ValidationType.Schema
            ' Schema errors do not throw; they are reported to MyvalidationEventHandle, which
            ' clears the flag and appends to strErr.
            AddHandler reader.ValidationEventHandler, AddressOf MyvalidationEventHandle

            ' Reading the whole document is what drives validation; linea records the last line
            ' reached, for XmlException messages.
            While reader.Read
                Dim s As String = reader.ReadString()
                linea = reader.LineNumber
            End While
            Dim resultado As String
            resultado = ""
            resultado = resultado & "Validation completed"

        Catch ex As XmlException
            ' Well-formedness errors are recorded with the line number reached before the failure.
            strErr = strErr & "Linea # [" & linea.ToString & "]" & vbCrLf & ex.Message
            If ex.Message.ToString.Trim <> "" Then
                log.Error("Excepcion: XmlException " & rutaArchivoXml.Replace(".xml", "").ToString & " -" & ex.Message, ex)
            End If
            bol_ValidacionXml = False
            msgError = strErr

        Catch ex As System.Xml.Schema.XmlSchemaException

            If ex.Message.ToString.Trim <> "" Then
                log.Error("Excepcion: XmlSchemaException " & rutaArchivoXml.Replace(".xml", "").ToString & " -" & ex.Message, ex)
            End If
            strErr = strErr & ex.Message
            bol_ValidacionXml = False
            msgError = strErr

        Catch ex As Exception
            If ex.Message.ToString.Trim <> "" Then
                log.Error("Excepcion: Exception " & rutaArchivoXml.Replace(".xml", "").ToString & " -" & ex.Message, ex)
            End If
            strErr = strErr & ex.Message
            bol_ValidacionXml = False
            msgError = strErr

        Finally

            ' msgError is always set from strErr, so on success the caller receives whatever the
            ' validation callback appended, which is empty when nothing was reported.
            msgError = strErr
            If strErr <> "Validation completed" Then
                If strErr IsNot Nothing Then
                    If strErr.Trim() <> "" Then
                        log.Error("Excepcion: Exception " & rutaArchivoXml.Replace(".xml", "").ToString & " -" & strErr)
                    End If
                End If
            End If
            reader = Nothing
            mycol = Nothing
        End Try
        ' False if the callback fired or any exception was caught; True otherwise.
        Return bol_ValidacionXml

    End Function

    ''' <summary>
    ''' Validation callback: every warning or error, whatever its Severity, marks the run as failed
    ''' and appends severity, message and exception text to strErr.
    ''' </summary>
    Private Sub MyvalidationEventHandle(ByVal sender As Object, ByVal args As ValidationEventArgs)

        bol_ValidacionXml = False
        strErr = strErr & "Validation error" & vbCr
        strErr = strErr & String.Format("Severity:{0}", args.Severity) & vbCrLf
        strErr = strErr & String.Format("Message:{0}", args.Message) & vbCrLf
        strErr = strErr & String.Format("Tipo Excepcion:{0}", args.Exception) & vbCrLf


        'CONTADOR DE ERRORES
        Static cant_err As Integer = 0
        ' A Static local in an instance method lives as long as the instance, so this count grows
        ' across calls and is never reset.
        cant_err = cant_err + 1
        log.Error("Error en la validacion del esquema: " & strErr)
    End Sub

    ''' <summary>
    ''' Writes archivoSalida as a zip holding one entry, named after the input file without its
    ''' folder, that contains the whole input file.
    ''' </summary>
    Private Sub ComprimirArchivo(ByVal archivoEntrada As String, ByVal archivoSalida As String)

        Try
            Using zipSalida As New ZipOutputStream(File.Create(archivoSalida))
                ' Level 9 is SharpZipLib's highest compression setting.
                zipSalida.SetLevel(9)
                Using fsEntrada As FileStream = File.OpenRead(archivoEntrada)
                    ' The buffer is sized to the file: for a 10-byte file the upper bound is 9,
                    ' giving 10 bytes; an empty file gives an empty array.
                    Dim buffer(CInt(fsEntrada.Length - 1)) As Byte
                    fsEntrada.Read(buffer, 0, buffer.Length)
                    ' Everything up to the last backslash is removed, so the entry has no folder
                    ' path inside the archive.
                    archivoEntrada = archivoEntrada.Substring(archivoEntrada.LastIndexOf("\", StringComparison.Ordinal) + 1)
                    Dim entrada As New ZipEntry(archivoEntrada)
                    entrada.DateTime = DateTime.Now
                    entrada.Size = fsEntrada.Length
                    zipSalida.PutNextEntry(entrada)
                    zipSalida.Write(buffer, 0, buffer.Length)
                    ' Finish writes the zip's central directory; the Using blocks then close both
                    ' streams.
                    zipSalida.Finish()
                    zipSalida.Flush()
                End Using
            End Using

        Catch ex As Exception
            ' Failures are only logged; the caller is not told that the zip was not created.
            log.Error("Ocurrio un error al comprimir un archivo. Catch: " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Encrypts the UTF-16 bytes of the text with TripleDES and returns Base64; fstr_Desencriptar
    ''' derives the same key and IV, so the two round-trip.
    ''' </summary>
    Public Shared Function fstr_Encriptar(ByVal cadenaDescifrada As String) As String
        Dim cspTripleDES As New TripleDESCryptoServiceProvider()

        Try

            '---- Convertimos nuestra cadena de texto en un arreglo de bytes para poder utilizar el código de cifrado ----
            Dim byteArray As Byte() = Encoding.Unicode.GetBytes(cadenaDescifrada)

            '--- Creamos nuestra propia clave y IV para el algoritmo de cifrado -----
            cspTripleDES.Key = TruncateHash("CLAVE_CIFRADO_AQUI", cspTripleDES.KeySize \ 8)
            ' Key and IV are built by TruncateHash from fixed strings, so every call produces the
            ' same ciphertext for the same input.
            cspTripleDES.IV = TruncateHash("", cspTripleDES.BlockSize \ 8)

            '---- Creamos una instancia de Memory Stream ----
            Dim mStream As New System.IO.MemoryStream()

            '--- Creamos una instacia de CryptoStream para realizar la transformación y el cifrado del contenido -----
            Dim cryStream As New CryptoStream(mStream, _
                        cspTripleDES.CreateEncryptor(), _
                        System.Security.Cryptography.CryptoStreamMode.Write)

            '--- Usamos la transformación y colocamos los datos en nuestra memoria stream ----
            cryStream.Write(byteArray, 0, byteArray.Length)
            ' FlushFinalBlock applies padding and writes the last block; without it the output
            ' would be incomplete and could not be decrypted.
            cryStream.FlushFinalBlock()

            '---- Convertimos la stream de la memoria en un arreglo de bytes y se convierte a una cadena usando el Base64 ----
            Return Convert.ToBase64String(mStream.ToArray())

        Catch ex As Exception
            ' Errors are rethrown as text in the "|Grupo;...Motivo;..." format followed by the
            ' original message.
            Throw New Exception("|Grupo;" & "fstr_Encriptar Motivo;" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reverses fstr_Encriptar: Base64 decode, TripleDES decrypt with the same derived key and IV,
    ''' then UTF-16 decode; invalid Base64 or a wrong padding raises the wrapped exception.
    ''' </summary>
    Public Shared Function fstr_Desencriptar(ByVal cadenaCifrada As String) As String

        '---- Creamos una instancia del provider de cifrado ----
        Dim cspTripleDES As New TripleDESCryptoServiceProvider()

        Try

            '---- Convertimos nuestra cadena de textos en un arreglo de bytes ----
            Dim byteArray As Byte() = Convert.FromBase64String(cadenaCifrada)

            '--- Creamos un nuevo memory stream ----
            Dim mStream As New System.IO.MemoryStream()

            '--- Creamos nuestra clave y el IV para el cifrado -----
            cspTripleDES.Key = TruncateHash("CLAVE_CIFRADO_AQUI", cspTripleDES.KeySize \ 8)
            ' Must derive the key and IV exactly as fstr_Encriptar does, or decryption fails at
            ' FlushFinalBlock.
            cspTripleDES.IV = TruncateHash("", cspTripleDES.BlockSize \ 8)

            '--- Creamos una instancia del CryptoStream para realizar la transformación y desciframos el contenido -----
            Dim cryStream As New CryptoStream(mStream, _
                    cspTripleDES.CreateDecryptor(), _
                    System.Security.Cryptography.CryptoStreamMode.Write)

            '--- Usamos la transformación para desifrar nuestros datos ----
            cryStream.Write(byteArray, 0, byteArray.Length)
            ' Padding is checked and removed here, so tampered or truncated input throws at this
            ' point.
            cryStream.FlushFinalBlock()

            '--- Obtenemos nuestra cadena original ----
            Return Encoding.Unicode.GetString(mStream.ToArray())

        Catch ex As Exception
            ' Same "|Grupo;...Motivo;..." wrapping as fstr_Encriptar.
            Throw New Exception("|Grupo;" & "fstr_Desencriptar Motivo;" & ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Hashes the UTF-16 bytes of key with SHA-1 (20 bytes) and resizes the result to length bytes.
    ''' </summary>
    Private Shared Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()

        ' Buscamos los bytes completos usando un SHA1 para la key
        Dim keyBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(key)
        ' ReDim Preserve cuts or extends the 20-byte hash: with TripleDES's default 192-bit key,
        ' length is 24 and four zero bytes are appended; the 64-bit block gives length 8, keeping
        ' the first 8 bytes.
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)

        ' Truncamos el hash como requerimos de acuerdo a la longitud
        ReDim Preserve hash(length - 1)
        Return hash

    End Function

    ''' <summary>
    ''' Builds a namespace manager from the namespaces in scope on the root element, so queries can
    ''' use the document's own prefixes such as cac and cbc.
    ''' </summary>
    Public Shared Function ObtenerXmlNamespaces(ByVal nav As XPath.XPathNavigator) As XmlNamespaceManager
        Dim xnm As New XmlNamespaceManager(nav.NameTable)
        ' Selects the root's namespace node for prefix cac; if the root does not declare cac, the
        ' loop does not run and prefixed queries against the returned manager cannot resolve their
        ' prefixes.
        Dim ni As XPath.XPathNodeIterator = nav.Select("/*/namespace::cac")

        While ni.MoveNext()
            Dim namespaces As IDictionary(Of String, String) = ni.Current.GetNamespacesInScope(XmlNamespaceScope.Local)

            For Each ns As KeyValuePair(Of String, String) In namespaces
                ' XmlNamespaceManager cannot register a default namespace under an empty prefix
                ' for XPath use, so it is registered as "global".
                Dim key As String = If(ns.Key = String.Empty, "global", ns.Key)
                xnm.AddNamespace(key, ns.Value)
            Next
        End While

        Return xnm
    End Function

    ''' <summary>
    ''' Returns the node's value text, or defaultValue when the node is missing or its Value is
    ''' Nothing; an empty value is returned as an empty string, not as the default.
    ''' </summary>
    Public Shared Function NodeValue(ByVal node As XPath.XPathItem, ByVal defaultValue As String) As String
        If node IsNot Nothing Then
            Return If(node.Value, defaultValue)
        Else
            Return defaultValue
        End If
    End Function

End Class
