''' <summary>
''' Constantes usadas al generar el XML (se usa con el alias Constantes)
''' </summary>
Public Class ConstantesOperaciones

    ''' <summary>
    ''' Número de decimales con que se redondean los montos (formato "#0.00")
    ''' </summary>
    Public Const NUMERO_RONDEO_DECIMALES As Integer = 2

    ''' <summary>
    ''' Tipo de mensaje del campo (strOpcion de p_WriteElementString, p_WriteAtributotString y p_WriteValues):
    ''' "M" obligatorio, "C" condicional
    ''' </summary>
    Public Class TipoMensaje
        Public Const obligatorio As String = "M"
        Public Const condicional As String = "C"
    End Class

End Class
