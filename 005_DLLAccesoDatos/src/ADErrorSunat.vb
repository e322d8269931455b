' Plain holder for one SUNAT error catalogue entry, an identifier and its description, both
' strings, with no logic beyond get and set.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Public Class ADErrorSunat

    Private _IdCatalogoErroresSunat As String
    Private _Descripcion As String

    Public Sub New()

    End Sub

    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    ''' <summary>
    ''' The identifier is a String, not a number, so it is stored exactly as given.
    ''' </summary>
    Public Property IdCatalogoErroresSunat() As String
        Get
            Return _IdCatalogoErroresSunat
        End Get
        Set(ByVal value As String)
            _IdCatalogoErroresSunat = value
        End Set
    End Property

End Class
