''' <summary>
''' Holds two independent string values with no validation; an unset one stays Nothing.
''' </summary>
Public Class ENCamposComerciales
    Public Property ConstanciaProduce As String
    Public Property Etanol As String

End Class
