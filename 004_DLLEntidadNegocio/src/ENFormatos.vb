Public Class ENFormatos

    ''' <summary>
    ''' .NET date format of the company, for example "yyyy-MM-dd HH:mm:ss".
    ''' </summary>
    Public Property FormatoFecha As String

End Class
