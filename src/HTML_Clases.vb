''' <summary>
''' Plain data holders with public auto-properties and no logic: a three-part template, a receipt
''' record, and a record holding a list of detail lines, with every value a String except that list.
''' </summary>
Public Class PlantillaHTML

    Public Property Cabecera As String
    Public Property Cuerpo As String
    Public Property Pie As String

End Class

''' <summary>
''' Dates and postal codes are kept as raw Strings; nothing here formats or validates them.
''' </summary>
Public Class DatosAcuseRecibo
    Public Property Fichero As String
    Public Property ClaseTrabajo As String
    Public Property HASH As String
    Public Property FechaRecepcion As String
    Public Property Descripcion As String
    Public Property DescripcionFases As String
    Public Property CodigoPostal As String
    Public Property Provincia As String
    Public Property Poblacion As String
    Public Property Direccion As String

End Class

''' <summary>
''' Amounts and rates are Strings, so totals are stored as given rather than computed from the
''' detail lines.
''' </summary>
Public Class Dieta

    Public Property Descripcion As String
    Public Property Periodo As String
    Public Property Concepto As String
    Public Property Colegiado As String
    Public Property Cargo As String
    Public Property SumaImporte As String
    Public Property RetencionIrpf As String
    Public Property ImporteRetencionIrpf As String
    Public Property Liquido As String
    Public Property PoblacFecha As String
    Public Property Recibi As String

    ''' <summary>
    ''' This list is never initialized, so it stays Nothing until assigned; check for Nothing before
    ''' iterating.
    ''' </summary>
    Public Property Desgloses As List(Of DesgloseDieta)


End Class

''' <summary>
''' One entry of Dieta.Desgloses, with no reference back to its owner.
''' </summary>
Public Class DesgloseDieta

    Public Property Fecha As String
    Public Property Descripcion As String
    Public Property Cantidad As String
    Public Property Unidades As String
    Public Property Valor As String
    Public Property Importe As String
    Public Property Retencion As String


End Class
