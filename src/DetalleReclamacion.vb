''' <summary>
''' Holds one breakdown line as text, filled from a matching Recibos row.
''' </summary>
Public Class DetalleReclamacion
    Public Property Concepto As String
    Public Property Importe As String

    Public Property Causa As String
    Public Property CuentaBancaria As String
    Public Property CIF As String


End Class
