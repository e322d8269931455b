''' <summary>
''' Holds four strings describing a failure (a code, where it occurred, which entity was involved
''' and the message) as a plain carrier whose properties read and write their backing fields
''' directly.
''' </summary>
Public Class ENError_
    Private _ErrorCode As String
    Private _ErrorLocation As String
    Private _ErrorEntity As String
    Private _ErrorMessage As String

    ''' <summary>
    ''' No validation in any setter, so any string, including Nothing, is stored and returned
    ''' unchanged.
    ''' </summary>
    Public Property ErrorCode As String
        Get
            Return _ErrorCode
        End Get
        Set(value As String)
            _ErrorCode = value
        End Set
    End Property

    Public Property ErrorLocation As String
        Get
            Return _ErrorLocation
        End Get
        Set(value As String)
            _ErrorLocation = value
        End Set
    End Property

    Public Property ErrorEntity As String
        Get
            Return _ErrorEntity
        End Get
        Set(value As String)
            _ErrorEntity = value
        End Set
    End Property

    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            _ErrorMessage = value
        End Set
    End Property
End Class
