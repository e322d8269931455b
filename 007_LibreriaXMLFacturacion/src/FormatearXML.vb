' Rewrites an XML file so that elements written without a prefix get the namespace prefix that the
' client's document declares on its root. A DataTable with columns Valor (namespace URI), Prefijo
' and PrefijoCliente drives the mapping. The root's prefixed declarations fill in PrefijoCliente.
' Each unprefixed descendant then takes its prefix from the nearest default xmlns declaration, on
' itself or an ancestor, that matches a Valor. The collected entries are deduplicated, mapped from
' Prefijo to PrefijoCliente, and applied as text renames before the string is parsed back into the
' returned document.
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Text.RegularExpressions
Public Class FormatearXML
    ''' <summary>
    ''' Formatea el metodo del XML enviado para qeu quede con los prefijos del fabricante
    ''' </summary>
    ''' <param name="rutaArchivo">Ruta del archivo XML que se va a trabajar</param>
    ''' <param name="tblPrefijos">Tabla de prefijos del cliente y valores a buscar</param>
    ''' <returns>XmlDocument con el nuevo formato</returns>
    ''' <remarks>Control de cambios: 03/Oct/2014</remarks>
    Public Function FormatearXML(ByVal rutaArchivo As String, ByVal tblPrefijos As DataTable) As XmlDocument
        Try
            Dim xDoc As New XmlDocument
            ' With no resolver, external DTDs or entities that the file references are not fetched
            ' during parsing.
            xDoc.XmlResolver = Nothing
            Dim XMLString As String = System.IO.File.ReadAllText(rutaArchivo)
            xDoc.InnerXml = XMLString
            ' The root element is taken from DocumentElement, whatever declaration, comments or
            ' processing instructions surround it.
            Dim nodoRoot As XmlNode = xDoc.DocumentElement
            If nodoRoot Is Nothing Then nodoRoot = xDoc.ChildNodes.Item(0)
            If Not nodoRoot.Attributes Is Nothing Then
                For Each attNodo As XmlAttribute In nodoRoot.Attributes
                    If attNodo.Name.Contains(":") Then
                        For Each fila As DataRow In tblPrefijos.Rows
                            ' For a declaration such as xmlns:cbc, Split gives "cbc". That value
                            ' is written into the caller's table as PrefijoCliente of every row
                            ' whose Valor equals the declared URI.
                            If fila("Valor") = attNodo.Value Then fila("PrefijoCliente") = attNodo.Name.Split(":")(1)
                        Next
                    End If
                Next
            End If
            Dim totalPrefijos As Integer = 0
            Dim totalCliente As Integer = 0
            Dim todosIguales As Boolean = False
            For Each fila As DataRow In tblPrefijos.Rows
                If Not fila("Prefijo") Is DBNull.Value And Not fila("PrefijoCliente") Is DBNull.Value Then
                    If fila("Prefijo") = fila("PrefijoCliente") Then totalCliente += 1
                    totalPrefijos += 1
                End If
            Next
            If totalPrefijos = totalCliente Then
                todosIguales = True
            End If

            Dim nuevoPrefijo As String = ""
            Dim listNodos As New List(Of XmlNode)
            Dim nuevoXML As String
            nuevoXML = xDoc.InnerXml
            ' Only descendants are tested, so the root element itself is never collected.
            BuscarTagSinPrefijo(nodoRoot, listNodos)

            For Each nodo As XmlNode In listNodos
                ' All calls append to the same nuevoPrefijo string, each entry in the form
                ' Prefijo|nodeName|xmlns|uri;.
                BuscarPrefijosParaTags(nodo, nodo, nuevoPrefijo, tblPrefijos)
            Next
            If nuevoPrefijo <> "" Then
                ' Distinct collapses repeated entries. The trailing ";" leaves an empty item,
                ' which the check below skips.
                Dim nuevoArray As String() = nuevoPrefijo.Split(";").Distinct.ToArray
                For Each valor As String In nuevoArray
                    If valor <> "" Then
                        Dim PrefijoCliente As String = valor.Split("|")(0)
                        Dim nodoInvalido As String = valor.Split("|")(1)
                        For Each fila As DataRow In tblPrefijos.Rows
                            ' Translates the table's Prefijo into the client's prefix. A matching
                            ' row with no PrefijoCliente yields "", which leaves the tag alone. If
                            ' no row matches, the Prefijo itself is used.
                            If PrefijoCliente = fila("Prefijo") Then
                                PrefijoCliente = IIf(fila("PrefijoCliente") Is DBNull.Value, "", fila("PrefijoCliente"))
                            End If
                        Next
                        If PrefijoCliente <> "" Then
                            ' Example: the entry fe|Invoice|… with a row whose Prefijo is fe and
                            ' PrefijoCliente is inv turns <Invoice …> and <Invoice/> into
                            ' <inv:Invoice…>. The lookahead keeps <InvoiceLine untouched. The
                            ' replacement is textual, so every tag with that name anywhere in the
                            ' document is renamed.
                            nuevoXML = Regex.Replace(nuevoXML, "<" & Regex.Escape(nodoInvalido) & "(?=[\s/>])", "<" & PrefijoCliente & ":" & nodoInvalido)
                            ' Closing tags get the same rename so that start and end names still
                            ' pair when the string is reparsed.
                            nuevoXML = Regex.Replace(nuevoXML, "</" & Regex.Escape(nodoInvalido) & "(?=[\s>])", "</" & PrefijoCliente & ":" & nodoInvalido)
                        End If
                    End If
                Next
            End If

            ' Reparsing throws, and the catch reports it, if a new prefix has no matching
            ' declaration in scope.
            xDoc.InnerXml = nuevoXML
            Return xDoc
        Catch ex As Exception
            ' Only the message is carried over; the original exception type and stack trace are
            ' not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    '#########################################################################
    './Buscar una valor en un nodo XML
    '#########################################################################
    Private Sub BuscarContenidoTag(ByVal param As XmlNode, _
                             ByVal buscar As String, _
                             ByRef valorubicado As String)
        ' After a child matches, later siblings are still compared but are no longer descended
        ' into.
        Dim flBreak As Boolean = False
        Dim prueba As String
        If param.Name.Contains("signatur") Then
            prueba = ""
        End If
        For Each hijos As XmlNode In param.ChildNodes

            If hijos.Name.ToLower = buscar.ToLower Then
                ' The result is the parent's whole inner markup, not the matched child. It
                ' overwrites any value set while searching earlier siblings.
                valorubicado = hijos.ParentNode.InnerXml
                flBreak = True
            End If
            If Not flBreak Then
                BuscarContenidoTag(hijos, buscar, valorubicado)
            End If

        Next
    End Sub

    '#########################################################################
    './Setear un valor en un nodo XML
    '#########################################################################
    Private Sub SetearValorXML(ByVal param As XmlNode, _
                             ByVal buscar As String, _
                             ByVal valormodificado As String)
        Dim flBreak As Boolean = False
        For Each hijos As XmlNode In param.ChildNodes

            If hijos.Name.ToLower = buscar.ToLower Then
                ' Replaces all of the parent's children, the matched one included, with the given
                ' markup.
                hijos.ParentNode.InnerXml = valormodificado
                flBreak = True
            End If
            If Not flBreak Then
                SetearValorXML(hijos, buscar, valormodificado)
            End If

        Next
    End Sub

    '#########################################################################
    './Buscar un tag sin prefijo en el XML
    '#########################################################################
    Private Sub BuscarTagSinPrefijo(ByVal param As XmlNode, ByRef listaNodos As List(Of XmlNode))
        For Each nodo As XmlNode In param.ChildNodes
            ' This loop walks the same child list once for each outer child, so with three
            ' children every qualifying child is added three times. Names containing "#" belong to
            ' text, comment, CDATA and whitespace nodes.
            For Each nodoHijo As XmlNode In param.ChildNodes
                If Not nodoHijo.Name.Contains(":") And Not nodoHijo.Name.Contains("#") Then
                    listaNodos.Add(nodoHijo)
                End If
            Next
            ' Recursing into every child scans the whole subtree depth first.
            BuscarTagSinPrefijo(nodo, listaNodos)
        Next
    End Sub

    '#########################################################################
    './Recibe el nodo a buscar para saber el prefijo que se le debe colocar
    '#########################################################################
    Private Sub BuscarPrefijosParaTags(ByVal nodoInicial As XmlNode, ByVal param As XmlNode, ByRef valorubicado As String, ByVal tblPrefijos As DataTable)

        Try
            Dim delimitadorSimbolo As String = "|"
            Dim delimitadorFinal As String = ";"
            Dim flBreak As Boolean = False
            ' The climb starts at param's parent. Each recursion moves one level up until it
            ' reaches the document node, whose parent is Nothing.
            Dim nodoPrincipalActual As XmlNode = param.ParentNode

            '[INICIO]Declaracion de namespace en el Nodo Inicial(Caso #1)
            If Not nodoInicial.Attributes Is Nothing Then
                For Each atributo As XmlAttribute In nodoInicial.Attributes
                    For Each fila As DataRow In tblPrefijos.Rows
                        ' Only a default declaration named exactly xmlns counts. Exit For leaves
                        ' the row loop but not the attribute loop. This check on nodoInicial
                        ' repeats at every level of the climb.
                        If atributo.Name = "xmlns" And atributo.Value = fila("Valor") Then
                            valorubicado &= fila("prefijo") & delimitadorSimbolo & nodoInicial.Name & delimitadorSimbolo & atributo.Name & delimitadorSimbolo & atributo.Value & delimitadorFinal
                            Exit For
                        End If
                    Next
                Next
            End If
            '[FIN]Declaracion de namespace en el Nodo Inicial(Caso #1)

            '[INICIO]Declaracion de namespace en el Nodo Padre
            If Not nodoPrincipalActual Is Nothing Then
                If Not nodoPrincipalActual.Attributes Is Nothing Then
                    For Each atributo As XmlAttribute In nodoPrincipalActual.Attributes
                        For Each fila As DataRow In tblPrefijos.Rows
                            If atributo.Name = "xmlns" And atributo.Value = fila("Valor") Then
                                ' The entry records nodoInicial's name, since that is the tag to
                                ' rename, together with the row's prefijo, which is later mapped
                                ' to PrefijoCliente.
                                valorubicado &= fila("prefijo") & delimitadorSimbolo & nodoInicial.Name & delimitadorSimbolo & atributo.Name & delimitadorSimbolo & atributo.Value & delimitadorFinal
                                flBreak = True
                            End If
                        Next
                    Next
                End If
                '[FIN]Declaracion de namespace en el Nodo Padre

                If Not flBreak Then BuscarPrefijosParaTags(nodoInicial, nodoPrincipalActual, valorubicado, tblPrefijos)
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
