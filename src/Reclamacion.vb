''' <summary>
''' Builds claims from a DataSet by matching column names to property names. Each Cabecera row
''' becomes a Reclamacion set as text. Each Recibos row with the same CIF becomes a
''' DetalleReclamacion in its Desgloses.
''' </summary>
Public Class Reclamacion
    Public Property NumeroRegistro As String
    Public Property Sexo1 As String
    Public Property Nombre As String
    Public Property Sexo As String
    Public Property Direccion As String
    Public Property CodigoPostal As String
    Public Property Poblacion As String
    Public Property Provincia As String
    Public Property FechaCarta As String
    Public Property FechaAnterior As String

    Public Property CIF As String
    Public Property Total As String
    Public Property Recibi As String

    Public Property Desgloses As New List(Of DetalleReclamacion)

    Public Shared Function RellenaDatosReclamacion(ds As DataSet) As List(Of Reclamacion)
        Try
            Dim lista As New List(Of Reclamacion)
            For Each row As DataRow In ds.Tables("Cabecera").Rows
                Dim item As New Reclamacion
                ' The table is named "cabecera" here. With no exact match, DataSet looks up the
                ' name case-insensitively, so this finds the same table.
                For Each columna As DataColumn In ds.Tables("cabecera").Columns

                    ' A failure on one column is swallowed, so the other properties are still
                    ' filled.
                    Try
                        Dim Prop As String = columna.ColumnName
                        ' A column with no same-named property is skipped.
                        If item.GetType.GetProperties().Any(Function(x) x.Name = Prop) Then
                            ' Every cell is set as text, so an empty cell gives an empty string.
                            item.GetType.GetProperty(Prop).SetValue(item, row(Prop).ToString)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' Quotes in the CIF are doubled so the filter stays valid, so O'Brien becomes
                ' CIF='O''Brien'.
                For Each desglose As DataRow In ds.Tables("Recibos").Select("CIF='" & Replace(item.CIF, "'", "''") & "'")
                    Dim det As New DetalleReclamacion
                    For Each columna As DataColumn In ds.Tables("Recibos").Columns

                        Try
                            Dim Prop As String = columna.ColumnName
                            If det.GetType.GetProperties().Any(Function(x) x.Name = Prop) Then
                                det.GetType.GetProperty(Prop).SetValue(det, desglose(Prop).ToString)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' A claim with no matching receipts keeps an empty Desgloses list.
                    item.Desgloses.Add(det)
                Next
                lista.Add(item)
            Next
            Return lista
        Catch ex As Exception
            ' The new exception has the same message, with the original as its inner exception.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

End Class
