' Stand-in for the bdCOASVD data model (not served here): plain entity classes with only the
' members that the program reads. The callers hand them in, so no database is needed.
Namespace bdCOASVD
    Public Class facturasemitidas
        Public Property NumeroFactura As String
        Public Property FechaFactura As Date?
        Public Property FechaPago As Date?
        Public Property RazonSocial As String
        Public Property NIF As String
        Public Property Domicilio As String
        Public Property CodigoPostal As String
        Public Property Poblacion As String
        Public Property Provincia As String
        Public Property BaseImponible As Decimal
        Public Property BaseImponible1 As Decimal
        Public Property BaseImponible2 As Decimal
        Public Property BaseImponible3 As Decimal
        Public Property PorcentajeIVA1 As Decimal
        Public Property PorcentajeIVA2 As Decimal
        Public Property PorcentajeIVA3 As Decimal
        Public Property ImporteIVA1 As Decimal
        Public Property ImporteIVA2 As Decimal
        Public Property ImporteIVA3 As Decimal
        Public Property TotalIVA As Decimal
        Public Property PorcentajeIRPF As Decimal
        Public Property CuotaIRPF As Decimal
        Public Property TotalFactura As Decimal
        Public Property QRVisible As Boolean
        Public Property EnlaceQR As String
        Public Property Tipo As String
        Public Property DescripcionFacturasRectificadas As String
        Public Property idDocumento As Integer?
        Public Property Documentos As Documentos
        Public Property Enumeraciones As Enumeraciones
        Public Property seriesfacturas As seriesfacturas
        Public Property detallesfacturasemitidas As ICollection(Of detallesfacturasemitidas) = New HashSet(Of detallesfacturasemitidas)
    End Class

    Public Class detallesfacturasemitidas
        Public Property Descripcion As String
        Public Property Cantidad As Decimal
        Public Property Importe As Decimal
    End Class

    Public Class seriesfacturas
        Public Property Codigo As String
    End Class

    Public Class Enumeraciones
        Public Property Descripcion As String
    End Class

    Public Class Documentos
        Public Property Documento As String
        Public Property NumeroExpedienteDocumento As String
        Public Property FechaEntrada As Date?
        Public Property idTipoDocumento As Integer?
        Public Property TiposDocumentos As TiposDocumentos
        Public Property idTipoDocumentoSOLDEREL As Integer?
        Public Property tiposdocumentosSOLDEREL As tiposdocumentosSOLDEREL
        Public Property Trabajos As Trabajos
        Public Property ArqInter As ICollection(Of ArqInter) = New HashSet(Of ArqInter)
        Public Property Propiedades As ICollection(Of Propiedades) = New HashSet(Of Propiedades)
    End Class

    Public Class Trabajos
        Public Property NumeroExpediente As String
        Public Property DescripcionTrabajo As String
        Public Property TipoDomicilio As String
        Public Property Domicilio As String
        Public Property Municipios As Municipios
    End Class

    Public Class Municipios
        Public Property Nombre As String
        Public Property Provincias As Provincias
    End Class

    Public Class Provincias
        Public Property Nombre As String
    End Class

    Public Class TiposDocumentos
        Public Property Descripcion As String
    End Class

    Public Class tiposdocumentosSOLDEREL
        Public Property Descripcion As String
    End Class

    Public Class ArqInter
        Public Property Colegiados As Colegiados
    End Class

    Public Class Colegiados
        Public Property Nombre As String
        Public Property Apellidos As String
        Public Property NIF As String
        Public Property DomicilioCompleto As String
        Public Property CodigoPostal As String
        Public Property Poblacion As String
        Public Property Provincia As String
    End Class

    Public Class Propiedades
        Public Property Entidades As Entidades
    End Class

    Public Class Entidades
        Public Property RazonSocial As String
    End Class

    Public Class datosperitos
    End Class
End Namespace
