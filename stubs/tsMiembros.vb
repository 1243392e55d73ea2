' Stand-in for the tsMiembros library (not served here): the one member that the program calls.
Imports System.IO

Namespace tsMiembros
    Public Class UtilsBArray
        ''' <summary>Writes the bytes to Carpeta\Fichero; an existing file is replaced only when Sobreescribir is set.</summary>
        Public Shared Sub Array2Fichero(Datos As Byte(), Carpeta As String, Fichero As String, Sobreescribir As Boolean)
            Using Destino As New FileStream(Path.Combine(Carpeta, Fichero), If(Sobreescribir, FileMode.Create, FileMode.CreateNew))
                Destino.Write(Datos, 0, Datos.Length)
            End Using
        End Sub
    End Class
End Namespace
