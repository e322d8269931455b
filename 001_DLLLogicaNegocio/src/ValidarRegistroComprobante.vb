' Checks detail lines against a fixed table of string length rules using reflection. Each public
' property of a detail is matched by name to a Cardinalidad entry. String-typed entries are then
' checked for required presence and maximum length. ValidarExtensionesDetalle stops at the first
' detail that yields a message and returns it; an empty string means every detail passed.
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports System.Reflection
Imports log4net
Imports Newtonsoft.Json

Public Class ValidarRegistroComprobante
    Private log As ILog = LogManager.GetLogger(GetType(ValidarRegistroComprobante))

    ''' <summary>
    ''' Validar la estructura de los objetos de la entidad ENComprobanteDetalle
    ''' </summary>
    ''' <param name="detalles">
    ''' Contiene una lista de objetos ENComprobanteDetalle
    ''' </param>
    ''' <returns>Devuelve cadena vacía en caso de pasar las validaciones. Caso contrario devuelve un mensaje de advertencia</returns>
    Public Shared Function ValidarExtensionesDetalle(ByVal detalles As List(Of ENComprobanteDetalle)) As String
        Dim msjError As String = ""

        ' An empty list skips the loop and returns an empty string.
        For Each detalle As ENComprobanteDetalle In detalles
            msjError = EvaluarComprobanteDetalle(detalle)
            If msjError <> "" Then Exit For
        Next

        Return msjError
    End Function

    Private Shared Function EvaluarComprobanteDetalle(ByVal detalle As ENComprobanteDetalle) As String
        ' The rule table is rebuilt on every call, once per detail.
        Dim CardinalidadesDetalle As List(Of Cardinalidad) = CardinalidadComprobanteDetalle()
        Dim msjError As String = ""

        ' Properties that have no entry in the rule table are skipped, so adding a property to the
        ' entity adds no check by itself.
        Dim properties As PropertyInfo() = detalle.GetType().GetProperties()

        For Each occurrence As PropertyInfo In properties
            Dim nombrePropiedad As String = occurrence.Name

            ' Omitir campo determinante
            If nombrePropiedad = "Determinante" Then Continue For

            ' Lookup uses exact, case-sensitive name equality and takes the first match. With no
            ' match the result is Nothing and the property is ignored.
            Dim item = (From c In CardinalidadesDetalle Where c.Nombre = nombrePropiedad Select c).FirstOrDefault

            If item IsNot Nothing Then
                ' Only type names are compared, and only entries declared as String are checked.
                If item.Tipo.Name = GetType(String).Name Then
                    Dim val As Integer = 0
                    ' The length comes from ToString, so an unset value counts as length 0.
                    If occurrence.GetValue(detalle, Nothing) IsNot Nothing Then
                        val = occurrence.GetValue(detalle, Nothing).ToString.Length
                    End If

                    ' The first failing property ends the scan, so only one message is returned
                    ' per detail.
                    If item.Obligatorio And val = 0 Then
                        msjError = String.Format("La propiedad {0} de la entidad {1} es un campo obligatorio y no ha sido registrada.", nombrePropiedad, occurrence.DeclaringType.Name)
                        Exit For
                    Else
                        ' A value longer than item.Tamanio produces a message quoting that limit.
                        ' For example, a 60-character value against a limit of 50 fails here.
                        If val > item.Tamanio Then
                            msjError = String.Format("La propiedad {0} de la entidad {1} excedió su tamaño máximo permitido ({2}).", nombrePropiedad, occurrence.DeclaringType.Name, item.Tamanio)
                            Exit For
                        End If
                    End If
                End If
            End If
        Next

        Return msjError
    End Function

    ''' <summary>
    ''' Lists the five detail properties that are checked. The names must match the entity's
    ''' property names exactly, because matching is by string equality.
    ''' </summary>
    Private Shared Function CardinalidadComprobanteDetalle() As List(Of Cardinalidad)
        Dim listado As New List(Of Cardinalidad)

        With listado
            .Add(New Cardinalidad("UnidadComercial", False, GetType(String), 50))
            .Add(New Cardinalidad("CodigoTipoPrecio", False, GetType(String), 2))
            .Add(New Cardinalidad("Codigo", False, GetType(String), 50))
            .Add(New Cardinalidad("Marca", False, GetType(String), 100))
            .Add(New Cardinalidad("Modelo", False, GetType(String), 100))
        End With

        Return listado
    End Function
End Class
