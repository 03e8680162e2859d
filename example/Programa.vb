' Usage: Example TEXT TEXT_FIELDS NUMERIC_FIELDS OUTPUT.xlsx
'   prints the search filter for TEXT over the comma-separated fields and writes the records to OUTPUT.xlsx.
Imports zendaVex.Utilidades

Public Class Articulo
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property Precio As Double
End Class

Module Programa
    ''' <summary>
    ''' Returns 1 after printing the usage when there are not exactly four arguments; otherwise
    ''' prints the filter, writes the workbook and returns 0.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length <> 4 Then
            System.Console.Error.WriteLine("Example TEXT TEXT_FIELDS NUMERIC_FIELDS OUTPUT.xlsx")
            Return 1
        End If
        ' Splits on commas and drops empty entries, so "a,,b" gives two fields and an empty
        ' argument gives none.
        Dim Campos = Function(Lista As String) Lista.Split(","c, System.StringSplitOptions.RemoveEmptyEntries)
        ' The numeric fields, args(2), go before the text fields, args(1).
        System.Console.WriteLine(Varias.GeneraExpresionBusquedaNoNulos(args(0), Campos(args(2)), Campos(args(1)), Nothing))

        Dim Articulos As New System.Collections.Generic.List(Of Articulo) From {
            New Articulo With {.Codigo = "A1", .Descripcion = "Silla de pino", .Precio = 42.5},
            New Articulo With {.Codigo = "B7", .Descripcion = "Mesa de roble", .Precio = 180}}
        Varias.IEnumerableAExcel(Articulos, args(3))
        System.Console.WriteLine("Written " & args(3))
        Return 0
    End Function
End Module
