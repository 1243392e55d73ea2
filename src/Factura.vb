' Builds invoice objects whose fields are mostly preformatted text, from one of two sources. One
' overload copies cells from a DataSet into same-named properties by reflection. It takes the
' header from the first row of "cabecera", and line items, Arquitecto and Promotor records from
' the optional tables "T1", "T2" and "T3". The other overload maps each bdCOASVD.facturasemitidas
' entity, formatting numbers and dates as strings and walking its related document, colegiados,
' owners and detail lines. Both return a list, and the DataSet overload always returns exactly one
' element.
Imports System.Linq.Enumerable
Public Class Factura

    Public Property NumeroFactura As String
    Public Property Numero As String
    Public Property Serie As String
    Public Property Nombre As String
    Public Property Direccion As String
    Public Property CodigoPostal As String
    Public Property Poblacion As String
    Public Property Provincia As String
    Public Property CIF As String
    ''' <summary>
    ''' The DataSet overload always sets these three lists, possibly empty. The entity overload
    ''' always sets Conceptos, but sets Arquitectos and Promotores only when the entity has an
    ''' idDocumento; otherwise they stay Nothing.
    ''' </summary>
    Public Property Conceptos As List(Of ConceptoFactura)
    Public Property Arquitectos As List(Of Arquitecto)
    Public Property Promotores As List(Of Promotor)

    Public Property TotalFactura As String

    Public Property Fecha As String
    Public Property Total As String
    Public Property IVA As String


    Public Property TIVA As String

    Public Property TXTIMPANT As String
    Public Property IMPANT As String
    Public Property TXTIMPAP As String
    Public Property IMPAP As String

    Public Property BIM1 As String
    Public Property BIM2 As String
    Public Property BIM3 As String
    Public Property IVA1 As String
    Public Property IVA2 As String
    Public Property IVA3 As String
    Public Property CIVA1 As String
    Public Property CIVA2 As String
    Public Property CIVA3 As String
    Public Property FechaPago As String
    Public Property Expediente As String
    Public Property ExpedienteDoc As String
    Public Property Documento As String
    Public Property TipoDoc As String
    Public Property TipoDocInterno As String

    Public Property Denominacion As String

    Public Property Emplazamiento As String
    Public Property PoblacionEmplazamiento As String
    Public Property ProvinciaEmplazamiento As String
    Public Property Municipio As String
    Public Property FechaRegistro As String
    Public Property IRPF As String
    Public Property TIRPF As String
    Public Property QRVisible As Boolean
    Public Property EnlaceQR As String
    Public Property Tipo As String
    Public Property DescripcionFacturasRectificadas As String

    ''' <summary>
    ''' Reads only the first row of "cabecera", so a missing table or an empty one throws instead of
    ''' returning an empty list.
    ''' </summary>
    Public Shared Function RellenaFactura(ByVal ds As DataSet) As List(Of Factura)
        Dim Resultado As New List(Of Factura)
        Dim LConceptos As New List(Of ConceptoFactura)
        Dim LArquitecto As New List(Of Arquitecto)
        Dim LPromotor As New List(Of Promotor)
        Dim UnaFactura As New Factura
        Dim FilaDato As DataRow = ds.Tables("cabecera").Rows(0)


        For Each dc As DataColumn In ds.Tables("cabecera").Columns
            ' Name matching is exact and case-sensitive. Columns with no matching property are
            ' ignored, and properties with no column stay Nothing. SetValue assigns the raw cell
            ' value, so a cell whose type differs from the property's type, including DBNull for a
            ' String property, throws.
            If UnaFactura.GetType().GetProperties().Any(Function(x) x.Name = dc.ColumnName) Then
                UnaFactura.GetType().GetProperty(dc.ColumnName).SetValue(UnaFactura, FilaDato(dc.ColumnName))
            End If
        Next

        ' A missing optional table leaves its list empty, not Nothing, because the lists are
        ' created up front and assigned unconditionally below.
        If ds.Tables.Contains("T1") Then
            For Each filaC1 In ds.Tables("T1").Rows
                Dim cc As New ConceptoFactura
                For Each dc As DataColumn In ds.Tables("T1").Columns
                    If cc.GetType().GetProperties().Any(Function(x) x.Name = dc.ColumnName) Then
                        cc.GetType().GetProperty(dc.ColumnName).SetValue(cc, filaC1(dc.ColumnName))
                    End If
                Next
                LConceptos.Add(cc)
            Next
        End If

        If ds.Tables.Contains("T2") Then
            For Each filaT2 In ds.Tables("T2").Rows
                Dim cc As New Arquitecto
                For Each dc As DataColumn In ds.Tables("T2").Columns
                    If cc.GetType().GetProperties().Any(Function(x) x.Name = dc.ColumnName) Then
                        cc.GetType().GetProperty(dc.ColumnName).SetValue(cc, filaT2(dc.ColumnName))
                    End If
                Next
                LArquitecto.Add(cc)
            Next
        End If

        If ds.Tables.Contains("T3") Then
            For Each filaT3 In ds.Tables("T3").Rows
                Dim cc As New Promotor
                For Each dc As DataColumn In ds.Tables("T3").Columns
                    If cc.GetType().GetProperties().Any(Function(x) x.Name = dc.ColumnName) Then
                        cc.GetType().GetProperty(dc.ColumnName).SetValue(cc, filaT3(dc.ColumnName))
                    End If
                Next
                LPromotor.Add(cc)
            Next
        End If
        UnaFactura.Conceptos = LConceptos
        UnaFactura.Arquitectos = LArquitecto
        UnaFactura.Promotores = LPromotor
        Resultado.Add(UnaFactura)

        Return Resultado
    End Function
    ''' <summary>
    ''' Produces one Factura per entity, in input order, and an empty input gives an empty list.
    ''' </summary>
    Public Shared Function RellenaFactura(lfras As List(Of bdCOASVD.facturasemitidas)) As List(Of Factura)
        Dim lf As New List(Of Factura)
        For Each fraEmi In lfras
            Dim ls As New Factura
            lf.Add(ls)
            ' "N2" uses the current culture: two decimals with group separators, so 1234.5 becomes
            ' "1,234.50" under en-US.
            ls.BIM1 = fraEmi.BaseImponible1.ToString("N2")
            ls.BIM2 = fraEmi.BaseImponible2.ToString("N2")
            ls.BIM3 = fraEmi.BaseImponible3.ToString("N2")

            ls.CIF = fraEmi.NIF
            ls.CIVA1 = fraEmi.ImporteIVA1.ToString("N2")
            ls.CIVA2 = fraEmi.ImporteIVA2.ToString("N2")
            ls.CIVA3 = fraEmi.ImporteIVA3.ToString("N2")
            ls.CodigoPostal = fraEmi.CodigoPostal

            ' Every document-derived field depends on this check. Inside it, Documentos and
            ' Trabajos are dereferenced without further checks.
            If fraEmi.idDocumento IsNot Nothing Then
                ls.Denominacion = fraEmi.Documentos.Trabajos.DescripcionTrabajo
                ls.Emplazamiento = fraEmi.Documentos.Trabajos.TipoDomicilio + " " + fraEmi.Documentos.Trabajos.Domicilio
                ' A work with no municipality gets empty strings for both town and province
                ' instead of throwing.
                ls.PoblacionEmplazamiento = If(fraEmi.Documentos.Trabajos.Municipios IsNot Nothing, fraEmi.Documentos.Trabajos.Municipios.Nombre, "")
                ls.ProvinciaEmplazamiento = If(fraEmi.Documentos.Trabajos.Municipios IsNot Nothing, fraEmi.Documentos.Trabajos.Municipios.Provincias.Nombre, "")
                ls.Expediente = fraEmi.Documentos.Trabajos.NumeroExpediente
                ls.ExpedienteDoc = fraEmi.Documentos.NumeroExpedienteDocumento
                ls.Documento = fraEmi.Documentos.Documento
                ls.FechaRegistro = If(fraEmi.Documentos.FechaEntrada.HasValue, fraEmi.Documentos.FechaEntrada.Value.ToString("dd/MM/yyyy"), "")
                ls.TipoDoc = If(fraEmi.Documentos.idTipoDocumento IsNot Nothing, fraEmi.Documentos.TiposDocumentos.Descripcion, "")
                ls.TipoDocInterno = If(fraEmi.Documentos.idTipoDocumentoSOLDEREL IsNot Nothing, fraEmi.Documentos.tiposdocumentosSOLDEREL.Descripcion, "")
                ls.Arquitectos = New List(Of Arquitecto)
                For Each aq In fraEmi.Documentos.ArqInter
                    Dim ac As New Arquitecto
                    ls.Arquitectos.Add(ac)
                    With ac
                        ' Apellidos receives the full "Nombre Apellidos" string, and Nombre then
                        ' copies it, so both hold the same text.
                        .Apellidos = aq.Colegiados.Nombre + " " + aq.Colegiados.Apellidos

                        .CIF = aq.Colegiados.NIF
                        .CodigoPostal = aq.Colegiados.CodigoPostal

                        .Direccion = aq.Colegiados.DomicilioCompleto
                        .Nombre = .Apellidos
                        .Poblacion = aq.Colegiados.Poblacion
                        .Provincia = aq.Colegiados.Provincia
                    End With
                Next
                ls.Promotores = New List(Of Promotor)

                For Each pr In fraEmi.Documentos.Propiedades
                    Dim ou As New Promotor
                    ls.Promotores.Add(ou)
                    With ou
                        ' Owners carry only RazonSocial, copied into both Apellidos and Nombre.
                        ' All other Promotor fields stay Nothing.
                        .Apellidos = pr.Entidades.RazonSocial

                        .Nombre = .Apellidos
                    End With
                Next
            End If

            ' Prefixes the street with the Enumeraciones description when one is linked; otherwise
            ' the address is used as is.
            ls.Direccion = If(fraEmi.Enumeraciones IsNot Nothing, fraEmi.Enumeraciones.Descripcion + " " + fraEmi.Domicilio, fraEmi.Domicilio)
            ' The long date text depends on the current culture, and only the part after the first
            ' comma is kept, trimmed, which drops a leading weekday. A culture whose long date has
            ' no comma makes index 1 fail with an exception.
            ls.Fecha = If(fraEmi.FechaFactura.HasValue, fraEmi.FechaFactura.Value.ToLongDateString.Split(",")(1).Trim, "")

            ls.FechaPago = If(fraEmi.FechaPago.HasValue, fraEmi.FechaPago.Value.ToString("dd/MM/yyyy"), "")

            ls.IRPF = fraEmi.PorcentajeIRPF.ToString("N0")
            ' Chooses a single headline rate: a later nonzero rate overrides an earlier one. For
            ' example, IVA1=21, IVA2=10 and IVA3=0 give "10 %".
            Dim pIVA As Double = 0
            If fraEmi.PorcentajeIVA1 > 0 Then pIVA = fraEmi.PorcentajeIVA1
            If fraEmi.PorcentajeIVA2 > 0 Then pIVA = fraEmi.PorcentajeIVA2
            If fraEmi.PorcentajeIVA3 > 0 Then pIVA = fraEmi.PorcentajeIVA3
            ls.IVA = pIVA.ToString("N0") + " %"

            ' "N0" rounds each rate to a whole number for display, so 21.4 shows as "21".
            ls.IVA1 = fraEmi.PorcentajeIVA1.ToString("N0")
            ls.IVA2 = fraEmi.PorcentajeIVA2.ToString("N0")
            ls.IVA3 = fraEmi.PorcentajeIVA3.ToString("N0")
            ls.Municipio = fraEmi.Poblacion

            ls.Nombre = fraEmi.RazonSocial
            ls.Numero = fraEmi.NumeroFactura
            ls.NumeroFactura = fraEmi.NumeroFactura

            ls.Poblacion = fraEmi.Poblacion
            ls.Provincia = fraEmi.Provincia
            ' Assumes every invoice has a linked series; a missing one throws.
            ls.Serie = fraEmi.seriesfacturas.Codigo
            ls.TIRPF = fraEmi.CuotaIRPF.ToString("N2")
            ls.TIVA = fraEmi.TotalIVA.ToString("N2")
            ls.TotalFactura = fraEmi.TotalFactura.ToString("N2")
            ' Total holds the taxable base, while TotalFactura above holds the invoice grand
            ' total.
            ls.Total = fraEmi.BaseImponible.ToString("N2")
            ls.QRVisible = fraEmi.QRVisible
            ' The QR link is copied only for invoices that have a date, and undated ones get an
            ' empty string. QRVisible is copied regardless.
            If fraEmi.FechaFactura IsNot Nothing Then
                ls.EnlaceQR = fraEmi.EnlaceQR

            Else
                ls.EnlaceQR = ""

            End If

            ls.Tipo = fraEmi.Tipo
            ls.DescripcionFacturasRectificadas = fraEmi.DescripcionFacturasRectificadas

            ls.Conceptos = New List(Of ConceptoFactura)
            For Each det In fraEmi.detallesfacturasemitidas
                Dim con As New ConceptoFactura
                ls.Conceptos.Add(con)
                With con
                    ' Quantities are shown rounded to whole numbers. Concepto and Descripcion both
                    ' receive the same detail description.
                    .Cantidad = det.Cantidad.ToString("N0")
                    .Concepto = det.Descripcion
                    .Descripcion = det.Descripcion
                    .Importe = det.Importe.ToString("N2")
                End With
            Next

        Next
        Return lf
    End Function

End Class
