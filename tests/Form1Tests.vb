Imports System.IO

Public Class Form1Tests
    <Fact>
    Public Sub Button1EscribeElInformeConLosPromotoresDeCadaTrabajo()
        ' Form1's paths resolve below the working folder, where the build copied the reports.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Both spellings are created because on a case-sensitive file system they are two folders.
        ' The data is written under C:/tmp and the PDF is read from c:/tmp; on Windows they are
        ' the same folder.
        Directory.CreateDirectory("C:/tmp")
        Directory.CreateDirectory("c:/tmp")
        ' Removing an earlier PDF keeps a stale file from passing the assertion. File.Delete does
        ' not throw when the file is missing.
        File.Delete("c:/tmp/prueba.pdf")
        File.WriteAllText("C:/tmp/prueba.xml", "<Datos>
  <TablasCabecera><NombreEnInforme>Trabajos</NombreEnInforme><NombreEnDs>Trabajos</NombreEnDs></TablasCabecera>
  <Parametros><Nombre>Titulo</Nombre><Valor>Obras 2026</Valor></Parametros>
  <TablasLineas><NombreSubInforme>RPTSIPROMOTORES</NombreSubInforme><NombreEnDs>Promotores</NombreEnDs><NombreEnInforme>Promotores</NombreEnInforme></TablasLineas>
  <TablasLineas><NombreSubInforme>rptSIArquitectos</NombreSubInforme><NombreEnDs>Arquitectos</NombreEnDs><NombreEnInforme>Arquitectos</NombreEnInforme></TablasLineas>
  <Trabajos><Expediente>E-1</Expediente><Denominacion>Vivienda</Denominacion></Trabajos>
  <Trabajos><Expediente>E-2</Expediente><Denominacion>Nave</Denominacion></Trabajos>
  <Trabajos><Expediente>E-3</Expediente><Denominacion>Local</Denominacion></Trabajos>
  <Promotores><Expediente>E-2</Expediente><Nombre>Gómez</Nombre></Promotores>
  <Promotores><Expediente>E-1</Expediente><Nombre>Peña</Nombre></Promotores>
  <Arquitectos><Nombre>Núñez</Nombre></Arquitectos>
  <Arquitectos><Nombre>Ruiz</Nombre></Arquitectos>
</Datos>")

        Using f As New Form1
            f.Show()
            f.Button1.PerformClick()
        End Using

        ' The expected order is the Titulo parameter first, then each work followed by its
        ' promoters matched by Expediente, not by XML order. E-3 has no promoter. Both architects
        ' come once at the end.
        Assert.Equal("Obras 2026 E-1 Vivienda Peña E-2 Nave Gómez E-3 Local Núñez Ruiz", TextoPdf(File.ReadAllBytes("c:/tmp/prueba.pdf")))
    End Sub
End Class
