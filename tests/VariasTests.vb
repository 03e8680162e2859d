Imports ClosedXML.Excel
Imports zendaVex.Utilidades

''' <summary>
''' Alta is nullable so that a missing date can be checked as an empty cell.
''' </summary>
Public Class Cliente
    Public Property Nombre As String
    Public Property Importe As Double
    Public Property Alta As Date?
End Class

Public Class VariasTests

    Private Shared ReadOnly Clientes As New List(Of Cliente) From {
        New Cliente With {.Nombre = "Ana", .Importe = 12.5, .Alta = New Date(2026, 1, 2)},
        New Cliente With {.Nombre = "Luis", .Importe = 3}}

    <Fact>
    Public Sub DatatableAListaDeHahstable_DaUnaTablaHashPorFilaConTexto()
        Dim Tabla As New DataTable
        Tabla.Columns.Add("Id", GetType(Integer))
        Tabla.Columns.Add("Nombre", GetType(String))
        Tabla.Rows.Add(1, "Ana")
        Tabla.Rows.Add(2, DBNull.Value)

        Dim Lista = Varias.DatatableAListaDeHahstable(Tabla)

        Assert.Equal(2, Lista.Count)
        Assert.Equal("1", CStr(Lista(0)("Id")))
        Assert.Equal("Ana", CStr(Lista(0)("Nombre")))
        ' The DBNull name reads back as an empty string through CStr.
        Assert.Equal("", CStr(Lista(1)("Nombre")))
        ' Clone copies the columns but no rows, so the list is empty.
        Assert.Empty(Varias.DatatableAListaDeHahstable(Tabla.Clone()))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusquedaNoNulos_GuardaCadaCampoContraNulos()
        ' The trailing comma still yields 12 for the numeric field, and every term is guarded with
        ' a null check.
        Assert.Equal("(Precio !=null && Precio=12)", Varias.GeneraExpresionBusquedaNoNulos("12,", {"Precio"}, Nothing, Nothing))
        ' Traced: the input is trimmed and split on spaces into ana and 12,5, with repeated spaces
        ' giving no empty word; only 12,5 is numeric, as 12.5; the arrays after the text are
        ' numeric, contains, exact and starts-with fields; contains and starts-with terms join
        ' words with &&, exact terms with ||, and groups with ||.
        Assert.Equal("(Precio !=null && Precio=12.5) || ((Nombre != null && Nombre.Contains(""ana"")) && (Nombre != null && Nombre.Contains(""12,5""))) || ((Codigo != null && Codigo=""ana"") || (Codigo != null && Codigo=""12,5"")) || ((Ref != null && Ref.StartsWith(""ana"")) && (Ref != null && Ref.StartsWith(""12,5"")))",
                     Varias.GeneraExpresionBusquedaNoNulos(" ana  12,5 ", {"Precio"}, {"Nombre"}, {"Codigo"}, {"Ref"}))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusquedaNoNulos_SoloAndExactoUneConAnd()
        ' Passing "AND" as the join makes the contains terms for a and b join with ||.
        Assert.Equal("((N != null && N.Contains(""a"")) || (N != null && N.Contains(""b"")))", Varias.GeneraExpresionBusquedaNoNulos("a b", Nothing, {"N"}, Nothing, Nothing, "AND"))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusqueda_Texto()
        ' Without null guards the groups join with " or ", and the starts-with group has a space
        ' after its opening parenthesis.
        Assert.Equal("Precio=7 or (Nombre.Contains(""7"")) or (Ciudad.Contains(""7"")) or (Codigo=""7"") or ( Ref.StartsWith(""7""))",
                     Varias.GeneraExpresionBusqueda("7", {"Precio"}, {"Nombre", "Ciudad"}, {"Codigo"}, {"Ref"}))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusqueda_VariasPalabrasComaDecimalYComillas()
        ' With "or", the words join by or inside each group; 2,5 becomes 2.5 only for Precio, and
        ' the quote in di"jo is doubled inside every literal.
        Assert.Equal("Precio=2.5 or (Nombre.Contains(""2,5"") or Nombre.Contains(""di""""jo"")) or (Codigo=""2,5"" or Codigo=""di""""jo"")",
                     Varias.GeneraExpresionBusqueda("2,5 di""jo", {"Precio"}, {"Nombre"}, {"Codigo"}, Nothing, "or"))
        Assert.Equal("((Nombre != null && Nombre.Contains(""di""""jo"")))", Varias.GeneraExpresionBusquedaNoNulos("di""jo", Nothing, {"Nombre"}, Nothing))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusqueda_Parametros()
        Dim Parametros() As Object = Nothing
        ' In this overload the arrays are integer, decimal, contains and exact fields, then the
        ' ByRef parameter array, then the starts-with fields; values become @0, @1 and so on in
        ' order.
        Dim Expresion = Varias.GeneraExpresionBusqueda("ana lu""is", Nothing, Nothing, {"Nombre"}, {"Codigo"}, Parametros, {"Ref"})

        Assert.Equal("(Nombre.Contains(@0) and Nombre.Contains(@1)) or (Codigo=@2 or Codigo=@3) or ( Ref.StartsWith(@4) and Ref.StartsWith(@5))", Expresion)
        ' Quotes are dropped only from the Contains values.
        Assert.Equal(New Object() {"ana", "luis", "ana", "lu""is", "ana", "lu""is"}, Parametros)
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusqueda_ParametrosEnteroFrenteADecimal()
        Dim Parametros() As Object = Nothing
        Dim Expresion = Varias.GeneraExpresionBusqueda("5 2,5", {"Id"}, {"Precio"}, Nothing, Nothing, Parametros)

        Assert.Equal("Id=@0 or Precio=@1 or Precio=@2", Expresion)
        ' 5 is stored twice, as Integer for Id and as Double for Precio, while 2,5 gives no Id
        ' term.
        Assert.Equal(New Object() {5, 5.0R, 2.5R}, Parametros)
        Assert.IsType(Of Integer)(Parametros(0))
    End Sub

    <Fact>
    Public Sub GeneraExpresion_SinPalabrasNiCamposDaVacio()
        Dim Parametros() As Object = Nothing
        ' Blank input gives an empty expression and leaves Parametros as Nothing.
        Assert.Equal("", Varias.GeneraExpresionBusquedaNoNulos("  ", Nothing, Nothing, Nothing))
        Assert.Equal("", Varias.GeneraExpresionBusqueda("  ", Nothing, Nothing, Nothing))
        Assert.Equal("", Varias.GeneraExpresionBusqueda("  ", Nothing, Nothing, Nothing, Nothing, Parametros))
        Assert.Null(Parametros)
        ' A number with no numeric field only reaches the text fields.
        Assert.Equal("(Nombre.Contains(""3""))", Varias.GeneraExpresionBusqueda("3", {}, {"Nombre"}, Nothing))
    End Sub

    ''' <summary>
    ''' Expects a header of property names in declaration order, typed number and date cells, and an
    ''' empty cell for Luis's missing Alta.
    ''' </summary>
    Private Shared Sub CompruebaHoja(Hoja As IXLWorksheet)
        Assert.Equal({"Nombre", "Importe", "Alta"}, Hoja.Row(1).CellsUsed().Select(Function(c) c.GetString()))
        Assert.Equal("Ana", Hoja.Cell(2, 1).GetString())
        Assert.Equal(12.5, Hoja.Cell(2, 2).GetDouble())
        Assert.Equal(New Date(2026, 1, 2), Hoja.Cell(2, 3).GetDateTime())
        Assert.Equal("Luis", Hoja.Cell(3, 1).GetString())
        Assert.True(Hoja.Cell(3, 3).IsEmpty())
    End Sub

    <Fact>
    Public Sub IEnumerableAExcel_AFichero()
        Dim Fichero = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Dim FicheroLista = Path.ChangeExtension(Fichero, ".lista.xlsx")
        Try
            ' Where yields a lazy sequence and Clientes is a List, so both kinds of input are
            ' checked.
            Varias.IEnumerableAExcel(Clientes.Where(Function(c) True), Fichero)
            Varias.IEnumerableAExcel(Clientes, FicheroLista)
            Using Libro As New XLWorkbook(Fichero)
                CompruebaHoja(Libro.Worksheets.Single())
            End Using
            Using Libro As New XLWorkbook(FicheroLista)
                CompruebaHoja(Libro.Worksheets.Single())
            End Using
        Finally
            File.Delete(Fichero)
            File.Delete(FicheroLista)
        End Try
    End Sub

    <Fact>
    Public Sub IEnumerableAExcel_ABytes()
        Using Libro As New XLWorkbook(New MemoryStream(Varias.IEnumerableAExcel(Clientes)))
            CompruebaHoja(Libro.Worksheets.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ListaIEnumerableAExcel_UnaHojaPorLista()
        ' The sheets take the names in list order, and the second sheet holds the header and one
        ' row.
        Dim Bytes = Varias.ListaIEnumerableAExcel(New List(Of List(Of Cliente)) From {Clientes, Clientes.Take(1).ToList()}, New List(Of String) From {"Todos", "Primero"})

        Using Libro As New XLWorkbook(New MemoryStream(Bytes))
            Assert.Equal({"Todos", "Primero"}, Libro.Worksheets.Select(Function(h) h.Name))
            CompruebaHoja(Libro.Worksheet("Todos"))
            Assert.Equal("Ana", Libro.Worksheet("Primero").Cell(2, 1).GetString())
            Assert.Equal(2, Libro.Worksheet("Primero").LastRowUsed().RowNumber())
        End Using
    End Sub

    <Fact>
    Public Sub PrevInstance_SoloConOtraCopiaEnMarcha()
        ' The helper program is built next to the tests and named with .exe only on Windows.
        Dim Programa = Path.Combine(AppContext.BaseDirectory, If(OperatingSystem.IsWindows(), "Instancia.exe", "Instancia"))
        ' Runs one copy and returns what it printed, the Boolean as "True" or "False".
        Dim Consulta = Function()
                           Using Copia = Process.Start(New ProcessStartInfo(Programa) With {.RedirectStandardOutput = True})
                               Dim Salida = Copia.StandardOutput.ReadToEnd()
                               Copia.WaitForExit()
                               Return Salida
                           End Using
                       End Function

        Assert.Equal("False", Consulta())
        ' The first copy prints listo and then blocks reading its input, so once that line is read
        ' a second copy sees it running.
        Using Primera = Process.Start(New ProcessStartInfo(Programa, "esperar") With {.RedirectStandardInput = True, .RedirectStandardOutput = True})
            Assert.Equal("listo", Primera.StandardOutput.ReadLine())
            Assert.Equal("True", Consulta())
            ' Closing the input ends the first copy's read so it exits, after which a new copy
            ' again reports False.
            Primera.StandardInput.Close()
            Primera.WaitForExit()
        End Using
        Assert.Equal("False", Consulta())
    End Sub

End Class
