Imports ClosedXML.Excel
Imports NPOI.HSSF.UserModel
Imports UglyToad.PdfPig
Imports zendaVex

''' <summary>
''' xUnit makes a new instance for each test, so every test gets its own Fichero and Dispose removes
''' whatever that test wrote.
''' </summary>
Public Class ReportTests
    Implements IDisposable

    Private ReadOnly Fichero As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' The comma inside "Luis, hijo" exercises CSV quoting, the accented name exercises the
    ''' encoding, and 12.5 exercises the decimal point.
    ''' </summary>
    Private ReadOnly Datos As New List(Of Cliente) From {
        New Cliente With {.Nombre = "Ferretería Ñandú", .Importe = 12.5},
        New Cliente With {.Nombre = "Luis, hijo", .Importe = 3}}

    ''' <summary>
    ''' File.Delete does not fail on a missing file, so both paths can be deleted whichever export
    ''' the test used.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Fichero)
        File.Delete(Fichero & ".xlsx")
    End Sub

    ''' <summary>
    ''' Builds a minimal UTF-8 template with a Parameters section only when names are given, then
    ''' the fields Nombre and Importe; Plantilla("Fecha", "Titulo") yields two Parameter elements in
    ''' that order.
    ''' </summary>
    Private Shared Function Plantilla(ParamArray Parametros() As String) As Byte()
        Dim Seccion = If(Parametros.Length = 0, "", "<Parameters>" & String.Concat(Parametros.Select(Function(p) "<Parameter Name=""" & p & """/>")) & "</Parameters>")
        Return Text.Encoding.UTF8.GetBytes("<Report>" & Seccion & "<Fields><Field Name=""Nombre""/><Field Name=""Importe""/></Fields></Report>")
    End Function

    Private Shared ReadOnly Titulo As New Hashtable From {{"Titulo", "Ventas"}}

    ''' <summary>
    ''' Splits on every comma without honouring quotes, so callers only look at rows that have no
    ''' quoted comma, or at the line count.
    ''' </summary>
    Private Function FilasCsv() As String()()
        Return File.ReadAllLines(Fichero).Select(Function(l) l.Split(","c)).ToArray()
    End Function

    ''' <summary>
    ''' Checks that each row is present, not the order of the rows.
    ''' </summary>
    Private Shared Sub CompruebaFilas(Filas As IEnumerable(Of String()))
        Assert.Contains({"Titulo", "Ventas"}, Filas)
        Assert.Contains({"Nombre", "Importe"}, Filas)
        Assert.Contains({"Ferretería Ñandú", "12.5"}, Filas)
        Assert.Contains({"Luis, hijo", "3"}, Filas)
    End Sub

    <Fact>
    Public Sub ExportarAcsv()
        tsXtraReport.ExportarAcsv(Plantilla("Fecha", "Titulo"), Datos, Fichero, Titulo)

        Dim Lineas = File.ReadAllLines(Fichero)
        ' The first line holds the Fecha parameter and the second the title; the header and data
        ' follow, with the comma-containing name quoted.
        Assert.Equal("Titulo,Ventas", Lineas(1))
        Assert.Equal({"Nombre,Importe", "Ferretería Ñandú,12.5", """Luis, hijo"",3"}, Lineas.Skip(2))
    End Sub

    <Fact>
    Public Sub ExportarAxlsx()
        tsXtraReport.ExportarAxlsx(Plantilla("Fecha", "Titulo"), Datos, Fichero & ".xlsx", Titulo)

        Using Libro As New XLWorkbook(Fichero & ".xlsx")
            CompruebaFilas(Libro.Worksheets.Single().RowsUsed().Select(Function(f) f.CellsUsed().Select(Function(c) c.GetString()).ToArray()))
        End Using
    End Sub

    <Fact>
    Public Sub ExportarAxls_DesdeUnaDataTable()
        Dim Tabla As New DataTable
        Tabla.Columns.Add("Nombre")
        Tabla.Columns.Add("Importe", GetType(Double))
        For Each c In Datos
            Tabla.Rows.Add(c.Nombre, c.Importe)
        Next

        tsXtraReport.ExportarAxls(Plantilla("Fecha", "Titulo"), Tabla, Fichero, Titulo)

        Using Flujo = File.OpenRead(Fichero)
            Dim Hoja = New HSSFWorkbook(Flujo).GetSheetAt(0)
            CompruebaFilas(Enumerable.Range(0, Hoja.LastRowNum + 1).Select(Function(i) Hoja.GetRow(i).Cells.Select(Function(c) c.StringCellValue).ToArray()))
        End Using
    End Sub

    Private Shared Function TextoPdf(Documento As PdfDocument) As String
        Using Documento
            Return String.Concat(Documento.GetPages().Select(Function(p) p.Text))
        End Using
    End Function

    <Fact>
    Public Sub ExportarAPDF_AFichero()
        tsXtraReport.ExportarAPDF(Plantilla("Fecha", "Titulo"), Datos, Fichero, Titulo)

        ' Spaces are removed so the checks do not depend on how the PDF text extraction spaces
        ' words.
        Dim Texto = TextoPdf(PdfDocument.Open(Fichero)).Replace(" ", "")
        Assert.Contains("TituloVentas", Texto)
        Assert.Contains("FerreteríaÑandú12.5", Texto)
        Assert.Contains("Luis,hijo3", Texto)
    End Sub

    <Fact>
    Public Sub ExportarAPDF_AFlujo()
        Using Flujo = tsXtraReport.ExportarAPDF(Plantilla("Titulo"), Datos, Titulo)
            Dim Texto = TextoPdf(PdfDocument.Open(Flujo.ToArray())).Replace(" ", "")
            Assert.Contains("TituloVentas", Texto)
            Assert.Contains("FerreteríaÑandú12.5", Texto)
        End Using
    End Sub

    <Fact>
    Public Sub Fecha_EsLaHoraDeLaExportacion()
        ' Antes is Now cut to the whole second, and the lower bound goes one second further back,
        ' so a date written without fractions still passes; at 10:00:05.700 the range starts at
        ' 10:00:04.
        Dim Antes = Date.Now.AddTicks(-(Date.Now.Ticks Mod TimeSpan.TicksPerSecond))
        tsXtraReport.ExportarAcsv(Plantilla("Fecha"), Datos, Fichero)
        Dim Despues = Date.Now

        Dim Fila = FilasCsv()(0)
        Assert.Equal("Fecha", Fila(0))
        Assert.InRange(Date.Parse(Fila(1)), Antes.AddSeconds(-1), Despues)
    End Sub

    <Fact>
    Public Sub ParametrosDelLlamante_FechaLaSustituyeYOtraClaveSeIgnora()
        ' The caller's "ayer" replaces the export time for Fecha, and Otro, which is absent from
        ' the template, adds no row.
        tsXtraReport.ExportarAcsv(Plantilla("Fecha", "Titulo"), Datos, Fichero, New Hashtable From {{"Fecha", "ayer"}, {"Otro", 1}, {"Titulo", "Ventas"}})

        Dim Filas = FilasCsv()
        Assert.Equal({"Fecha", "ayer"}, Filas(0))
        Assert.Equal({"Titulo", "Ventas"}, Filas(1))
        Assert.DoesNotContain(Filas, Function(f) f(0) = "Otro")
    End Sub

    <Fact>
    Public Sub PlantillaSinParametros_Exporta()
        tsXtraReport.ExportarAcsv(Plantilla(), Datos, Fichero, Titulo)

        Assert.Equal({"Nombre", "Importe"}, FilasCsv()(0))
        ' The file holds the header plus two data rows; the quoted comma does not change the line
        ' count.
        Assert.Equal(3, FilasCsv().Length)
    End Sub

End Class
