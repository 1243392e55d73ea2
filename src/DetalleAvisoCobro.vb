''' <summary>
''' Three data holders made only of string auto-properties, with no logic; amounts such as the tax
''' base and total stay unparsed strings.
''' </summary>
Public Class DetalleAvisoCobro

    Public Property BaseImponible As String
    Public Property CuotaIva As String
    Public Property TotalFactura As String
    Public Property ExpedienteDocumento As String
End Class
Public Class ArquitectoAvisoCobro

    Public Property EtiquetaArquitecto As String
    Public Property NombreColegiado As String
End Class
Public Class PromotorAvisoCobro

    Public Property EtiquetaPromotor As String
    Public Property NombrePromotor As String
End Class
