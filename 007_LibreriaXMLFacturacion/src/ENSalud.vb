''' <summary>
''' Holds a flat set of string fields for a health-care record, such as patient, policy holder,
''' insurer, physician, coverage and amounts. It has no logic, so every value, including totals,
''' copayments and dates such as Vigencia and FechaCita, is stored as text exactly as assigned, with
''' no parsing, validation or defaulting, and unset properties stay Nothing.
''' </summary>
Public Class ENSalud

    Public Property Empresa As String
    Public Property Paciente As String
    Public Property Titular As String
    Public Property CartaGarantia As String
    Public Property Poliza As String
    Public Property OAM As String
    Public Property OrdenAtencion As String
    Public Property Vigencia As String
    Public Property Aseguradora As String
    Public Property Historia As String
    Public Property Coaseguro As String
    Public Property Medico As String
    Public Property Consultorio As String
    Public Property Usuario As String
    Public Property Transaccion As String
    Public Property Concepto As String
    Public Property Liquidacion As String
    Public Property Habitacion As String
    Public Property Codigo As String
    Public Property OrdenServicio As String
    Public Property Expediente As String
    Public Property ModalidadPago As String
    Public Property VigenciaOa As String
    Public Property TotalBruto As String
    Public Property PagoPaciente As String
    Public Property CopagoVariable As String
    Public Property Cobertura As String
    Public Property FechaCita As String
    Public Property CodigoAsegurado As String

End Class
