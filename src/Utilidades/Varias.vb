' Static helpers for data conversion, WPF and export tasks. They turn a DataTable into a list of
' hashtables and enable or disable a WPF control tree. They load BitmapImages from bytes or
' streams and detect whether another process with the current process name is running. Three
' search builders turn free text into a textual filter expression over lists of field names; one
' returns it with numbered placeholders and a parallel value array. The remaining methods export
' lists as xlsx, either through a grid view or through ClosedXML workbooks, to a file or a byte
' array.
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports tsl5
Imports tsl5.Extensiones
Namespace zendaVex.Utilidades
    Public Class Varias


        ''' <summary>
        ''' Builds one Hashtable per row in row order, keyed by column name, so a caller can read
        ''' row values by name without the DataTable. Every value is stored as text, so type
        ''' information is lost.
        ''' </summary>
        Public Shared Function DatatableAListaDeHahstable(Tabla As DataTable) As List(Of Hashtable)


            Dim Retorno As New List(Of Hashtable)
            Dim entry As Hashtable

            'Genera lista de hastables
            For i As Integer = 0 To Tabla.Rows.Count - 1
                entry = New Hashtable
                For Columna As Integer = 0 To Tabla.Columns.Count - 1
                    ' Values go through ToString, so a DBNull cell becomes an empty string and
                    ' numbers are formatted with the current culture.
                    entry.Add(Tabla.Columns.Item(Columna).ColumnName, Tabla.Rows(i).Item(Columna).ToString)
                Next
                Retorno.Add(entry)
            Next

            Return Retorno
        End Function


        ''' <summary>
        ''' Objeto is late bound and must expose Children. The method walks one level at a time and
        ''' recurses only into LayoutGroup and Grid, each matched by its exact type. SoloLectura
        ''' True disables every Control, of whatever derived type.
        ''' </summary>
        Public Shared Sub EstableceSoloLecturaRecursivo(Objeto As Object, SoloLectura As Boolean)

            Dim Elemento As Object
            'Entra en cada objeto
            For Each Elemento In Objeto.Children

                'Si es un control, lo bloquea
                If TypeOf Elemento Is Control Then
                    ' Set late bound; a matched Control is not descended into, because WPF passes
                    ' a disabled parent's IsEnabled state down to its children.
                    Elemento.isEnabled = Not SoloLectura

                    'Si es otro objeto que contenga hijos, recurre
                ElseIf Elemento.GetType Is GetType(DevExpress.Xpf.LayoutControl.LayoutGroup) Or Elemento.GetType Is GetType(Grid) Then
                    ' Panels of any other type, including classes derived from Grid, are neither
                    ' entered nor changed.
                    EstableceSoloLecturaRecursivo(Elemento, SoloLectura)
                End If

            Next

        End Sub

        'Convierte un array de bytes en un BitmapImage
        Public Shared Function ByteArraytoBitmapImage(byteArray() As Byte) As BitmapImage
            ' The stream is not closed here; the image keeps it as its StreamSource.
            Dim stream As New System.IO.MemoryStream(byteArray)
            Dim image As New BitmapImage
            image.BeginInit()
            image.StreamSource = stream
            image.EndInit()

            Return image
        End Function


        ''' <summary>
        ''' Reads from the caller's stream at its current position, and the caller keeps ownership
        ''' of the stream.
        ''' </summary>
        Public Shared Function StreamToBitmapImage(st As Stream) As BitmapImage
            Dim image As New BitmapImage
            image.BeginInit()
            image.StreamSource = st
            image.EndInit()
            Return image
        End Function

        Public Shared Function PrevInstance() As Boolean
            Try
                ' The returned array includes the current process, so a single running copy gives
                ' length 1, UBound 0 and False; a second copy gives UBound 1 and True.
                Return UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0
            Catch ex As Exception
                ' Any failure while listing processes counts as no previous instance.
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Builds an expression with C-style operators, and every comparison is guarded by a null
        ''' check on its field. Each numeric word matched against a numeric field, each text field's
        ''' Contains group, the equality group and the StartsWith group are ORed together. An empty
        ''' or blank search text gives an empty string when only numeric fields are given.
        ''' </summary>
        Public Shared Function GeneraExpresionBusquedaNoNulos(ByVal TextoAbuscar As String, ByVal CamposBusquedaNumericos() As String, ByVal CamposBusquedaAlfabeticos() As String, ByVal CamposBusquedaAlfabeticosPorIgualdad() As String, Optional ByVal CamposBusquedaAlfabeticosPorComienzo As String() = Nothing, Optional ByVal TipoBusqueda As String = "and") As String


            Dim ExpresionBusqueda As String = ""

            ' Only the exact value "and" maps to &&; any other value, "or" included, gives ||.
            ' Both operators are two characters long, which the later Substring(2 + length) calls
            ' rely on.
            If TipoBusqueda = "and" Then TipoBusqueda = "&&" Else TipoBusqueda = "||"

            'Si hay espacios hay palabras distintas y hay que buscarlas  de forma separada
            Dim Palabras = TextoAbuscar.Trim.Split(" ").Where(Function(x As String) x.Trim <> "")

            'Comprueba si se debe buscar en los campos numericos
            If CamposBusquedaNumericos IsNot Nothing Then

                ' Reusing the parameter as loop variable does not affect Palabras, because Split
                ' already ran on the original text and Where only filters that array.
                For Each TextoAbuscar In Palabras

                    Dim TextoNumerico As String = TextoAbuscar.Replace(",", ".")

                    'Comprueba que la palabra es un número
                    If CamposBusquedaNumericos.Count > 0 AndAlso Double.TryParse(TextoNumerico, 0) Then
                        'Si hay campos numericos los busca
                        For Each Campo As String In CamposBusquedaNumericos
                            ' Example: word "12,50" becomes "12.50", then TrimEnd keeps "12.50",
                            ' while "12." becomes "12"; field Precio gives " || (Precio !=null &&
                            ' Precio=12.50)".
                            ExpresionBusqueda &= " || (" & Campo & " !=null && " & Campo & "=" & TextoNumerico.TrimEnd("."c) & ")"
                        Next
                    End If

                Next

            End If

            'Comprueba si se debe buscar en los campos alfabeticos
            If CamposBusquedaAlfabeticos IsNot Nothing Then

                ' Each text field gets its own parenthesised group, joined to the others with ||.
                ' Inside a group the words are joined with TipoBusqueda, and the first operator
                ' with its surrounding spaces is cut off by Substring(2 + length). With "and",
                ' field Nombre and words "ana lo" the group reads ((Nombre != null &&
                ' Nombre.Contains("ana")) && (Nombre != null && Nombre.Contains("lo"))).
                ' Alphabetic fields need at least one word, because the cut needs a leading
                ' operator.
                For Each cb As String In CamposBusquedaAlfabeticos
                    Dim Resultado = ""
                    For Each TextoAbuscar In Palabras

                        ' Double quotes are doubled so the word stays inside the quoted string
                        ' literal.
                        TextoAbuscar = TextoAbuscar.Replace("""", """""")
                        Resultado &= " " & TipoBusqueda & " (" & cb & " != null && " & cb & ".Contains(""" & TextoAbuscar & """))"

                    Next
                    'Quita el primer and
                    Resultado = "(" & Resultado.Substring(2 + TipoBusqueda.Length) & ")"
                    ExpresionBusqueda &= " || " & Resultado
                Next

            End If

            'Comprueba si se debe buscar en los campos alfabeticos
            If CamposBusquedaAlfabeticosPorIgualdad IsNot Nothing Then

                Dim CamposBusquedaAlfabeticosPorIgualdadab = ""

                For Each TextoAbuscar In Palabras

                    TextoAbuscar = TextoAbuscar.Replace("""", """""")

                    If CamposBusquedaAlfabeticosPorIgualdad.Count > 0 Then
                        'Si hay campos Alfabeticos los busca
                        For Each Campo As String In CamposBusquedaAlfabeticosPorIgualdad
                            ' Equality comparisons are always joined with ||, whatever
                            ' TipoBusqueda is, so a record matches if any field equals any word.
                            CamposBusquedaAlfabeticosPorIgualdadab &= " || (" & Campo & " != null && " & Campo & "=" & """" & TextoAbuscar & """" & ")"
                        Next
                    End If

                Next
                'Quita el primer and
                CamposBusquedaAlfabeticosPorIgualdadab = "(" & CamposBusquedaAlfabeticosPorIgualdadab.Substring(2 + TipoBusqueda.Length) & ")"

                ' Precondition: if no word and no field were added, the empty string is too short
                ' for the Substring cut above.
                ExpresionBusqueda &= " || " & CamposBusquedaAlfabeticosPorIgualdadab

            End If

            If CamposBusquedaAlfabeticosPorComienzo IsNot Nothing Then

                Dim Resultado = ""
                For Each Comienzo As String In Palabras

                    Comienzo = Comienzo.Replace("""", """""")
                    If CamposBusquedaAlfabeticosPorComienzo.Count > 0 Then
                        'Si hay campos Alfabeticos los busca
                        For Each Campo As String In CamposBusquedaAlfabeticosPorComienzo
                            ' StartsWith conditions across all words and fields are joined with
                            ' TipoBusqueda inside a single group.
                            Resultado &= " " & TipoBusqueda & " (" & Campo & " != null && " & Campo & ".StartsWith(""" & Comienzo & """))"
                        Next
                    End If

                Next
                'Quita el primer and
                Resultado = "(" & Resultado.Substring(2 + TipoBusqueda.Length) & ")"
                ExpresionBusqueda &= " || " & Resultado

            End If

            If ExpresionBusqueda <> "" Then
                ' Removes the leading " || " of the first group; all groups begin with that
                ' four-character prefix.
                Return ExpresionBusqueda.Substring(4)
            Else
                Return ""
            End If



        End Function

        ''' <summary>
        ''' Same structure as GeneraExpresionBusquedaNoNulos, but without null guards and with " or
        ''' " between groups. TipoBusqueda is written as given, so it must be an operator word the
        ''' expression evaluator accepts, such as "and" or "or".
        ''' </summary>
        Public Shared Function GeneraExpresionBusqueda(ByVal TextoAbuscar As String, ByVal CamposBusquedaNumericos() As String, ByVal CamposBusquedaAlfabeticos() As String, ByVal CamposBusquedaAlfabeticosPorIgualdad() As String, Optional ByVal CamposBusquedaAlfabeticosPorComienzo As String() = Nothing, Optional ByVal TipoBusqueda As String = "and") As String


            Dim ExpresionBusqueda As String = ""

            'Si hay espacios hay palabras distintas y hay que buscarlas  de forma separada
            Dim Palabras = TextoAbuscar.Trim.Split(" ").Where(Function(x As String) x.Trim <> "")

            'Comprueba si se debe buscar en los campos numericos
            If CamposBusquedaNumericos IsNot Nothing Then

                For Each TextoAbuscar In Palabras

                    Dim TextoNumerico As String = TextoAbuscar.Replace(",", ".")

                    'Comprueba que la palabra es un número
                    If CamposBusquedaNumericos.Count > 0 AndAlso Double.TryParse(TextoNumerico, 0) Then
                        'Si hay campos numericos los busca
                        For Each Campo As String In CamposBusquedaNumericos
                            ' Example: word "3,5" with field Importe appends " or Importe=3.5".
                            ExpresionBusqueda &= " or " & Campo & "=" & TextoNumerico.TrimEnd("."c)
                        Next
                    End If
                Next

            End If

            'Comprueba si se debe buscar en los campos alfabeticos
            If CamposBusquedaAlfabeticos IsNot Nothing Then

                For Each cb As String In CamposBusquedaAlfabeticos
                    Dim Resultado = ""
                    For Each TextoAbuscar In Palabras
                        TextoAbuscar = TextoAbuscar.Replace("""", """""")
                        ' The cut in the next step, Substring(2 + length), removes " and " (5
                        ' characters) or " or " (4 characters) exactly, because the prefix is a
                        ' space, the operator and a space.
                        Resultado &= " " & TipoBusqueda & " " & cb & ".Contains(""" & TextoAbuscar & """)"
                    Next
                    'Quita el primer and
                    Resultado = "(" & Resultado.Substring(2 + TipoBusqueda.Length) & ")"
                    ExpresionBusqueda &= " or " & Resultado
                Next

            End If

            'Comprueba si se debe buscar en los campos alfabeticos
            If CamposBusquedaAlfabeticosPorIgualdad IsNot Nothing Then

                Dim CamposBusquedaAlfabeticosPorIgualdadab = ""
                For Each TextoAbuscar In Palabras

                    TextoAbuscar = TextoAbuscar.Replace("""", """""")
                    If CamposBusquedaAlfabeticosPorIgualdad.Count > 0 Then
                        'Si hay campos Alfabeticos los busca
                        For Each Campo As String In CamposBusquedaAlfabeticosPorIgualdad
                            CamposBusquedaAlfabeticosPorIgualdadab &= " or " & Campo & "=" & """" & TextoAbuscar & """"
                        Next
                    End If
                Next
                'Quita el primer and
                CamposBusquedaAlfabeticosPorIgualdadab = "(" & CamposBusquedaAlfabeticosPorIgualdadab.Substring(4) & ")"

                ' The equality prefix is always " or ", so the fixed Substring(4) cut fits it
                ' whatever TipoBusqueda is.
                ExpresionBusqueda &= " or " & CamposBusquedaAlfabeticosPorIgualdadab

            End If

            If CamposBusquedaAlfabeticosPorComienzo IsNot Nothing Then

                Dim Resultado = ""
                For Each Comienzo As String In Palabras

                    Comienzo = Comienzo.Replace("""", """""")
                    If CamposBusquedaAlfabeticosPorComienzo.Count > 0 Then
                        'Si hay campos Alfabeticos los busca
                        For Each Campo As String In CamposBusquedaAlfabeticosPorComienzo
                            Resultado &= " " & TipoBusqueda & " " & Campo & ".StartsWith(""" & Comienzo & """)"
                        Next
                    End If
                Next
                'Quita el primer and
                Resultado = "(" & Resultado.Substring(1 + TipoBusqueda.Length) & ")"
                ' The cut uses 1 + length, which keeps one space inside the opening parenthesis;
                ' the evaluator ignores that whitespace.
                ExpresionBusqueda &= " or " & Resultado

            End If

            If ExpresionBusqueda <> "" Then
                ' Drops the " or " in front of the first group.
                Return ExpresionBusqueda.Substring(4)
            Else
                Return ""
            End If

        End Function


        Public Shared Function GeneraExpresionBusqueda(ByVal TextoAbuscar As String, ByVal CamposBusquedaIntegers() As String, ByVal CamposBusquedaDoubles() As String, ByVal CamposBusquedaAlfabeticos() As String, ByVal CamposBusquedaAlfabeticosPorIgualdad() As String, ByRef Parametros() As Object, Optional ByVal CamposBusquedaAlfabeticosPorComienzo As String() = Nothing, Optional ByVal TipoBusqueda As String = "and") As String


            Dim ExpresionBusqueda As String = ""


            'Si hay espacios hay palabras distintas y hay que buscarlas  de forma separada
            Dim Palabras = TextoAbuscar.Trim.Split(" ").Where(Function(x As String) x.Trim <> "")
            ' A single counter across all blocks keeps placeholder numbers equal to array indices
            ' in the order the conditions are generated.
            Dim IndiceActualParametro As Integer = 0

            'Comprueba si se debe buscar en los campos numericos
            If CamposBusquedaIntegers IsNot Nothing Then

                For Each TextoAbuscar In Palabras
                    Dim TextoNumerico As String = TextoAbuscar.Replace(",", ".")


                    'Comprueba que la palabra es un número
                    If Not TextoNumerico.Contains(".") AndAlso CamposBusquedaIntegers.Count > 0 AndAlso Integer.TryParse(TextoNumerico, 0) Then
                        'Si hay campos numericos los busca
                        For Each Campo As String In CamposBusquedaIntegers
                            ' Words containing a decimal separator after the comma replacement are
                            ' left to the Double block.
                            ExpresionBusqueda &= " or " & Campo & "=" & "@" & IndiceActualParametro.ToString
                            ' ReDim Preserve grows the array by one element each time, keeping the
                            ' values already stored.
                            ReDim Preserve Parametros(IndiceActualParametro)
                            Parametros(IndiceActualParametro) = Integer.Parse(TextoNumerico, Globalization.CultureInfo.InvariantCulture)
                            IndiceActualParametro += 1
                        Next
                    End If

                Next

            End If

            ' Integer words also parse as Double, so with both lists "12" yields an Integer
            ' parameter and a separate Double parameter.
            If CamposBusquedaDoubles IsNot Nothing Then

                For Each TextoAbuscar In Palabras
                    Dim TextoNumerico As String = TextoAbuscar.Replace(",", ".")


                    'Comprueba que la palabra es un número
                    If CamposBusquedaDoubles.Count > 0 AndAlso Double.TryParse(TextoNumerico, 0) Then
                        'Si hay campos numericos los busca
                        For Each Campo As String In CamposBusquedaDoubles
                            ExpresionBusqueda &= " or " & Campo & "=" & "@" & IndiceActualParametro.ToString
                            ReDim Preserve Parametros(IndiceActualParametro)
                            ' After the comma was turned into a dot, the invariant culture parses
                            ' "3,5" as 3.5.
                            Parametros(IndiceActualParametro) = Double.Parse(TextoNumerico, Globalization.CultureInfo.InvariantCulture)
                            IndiceActualParametro += 1
                        Next
                    End If

                Next

            End If

            'Comprueba si se debe buscar en los campos alfabeticos
            If CamposBusquedaAlfabeticos IsNot Nothing Then

                For Each cb As String In CamposBusquedaAlfabeticos
                    Dim Resultado = ""
                    For Each TextoAbuscar In Palabras

                        Resultado &= " " & TipoBusqueda & " " & cb & ".Contains(@" & IndiceActualParametro.ToString & ")"
                        ReDim Preserve Parametros(IndiceActualParametro)
                        ' The value travels as a parameter rather than a literal, so quotes are
                        ' removed instead of doubled.
                        TextoAbuscar = TextoAbuscar.Replace("""", "")
                        Parametros(IndiceActualParametro) = TextoAbuscar
                        IndiceActualParametro += 1
                    Next
                    'Quita el primer and
                    Resultado = "(" & Resultado.Substring(2 + TipoBusqueda.Length) & ")"
                    ExpresionBusqueda &= " or " & Resultado
                Next

            End If

            'Comprueba si se debe buscar en los campos alfabeticos
            If CamposBusquedaAlfabeticosPorIgualdad IsNot Nothing Then

                Dim CamposBusquedaAlfabeticosPorIgualdadab = ""
                For Each TextoAbuscar In Palabras


                    If CamposBusquedaAlfabeticosPorIgualdad.Count > 0 Then
                        'Si hay campos Alfabeticos los busca
                        For Each Campo As String In CamposBusquedaAlfabeticosPorIgualdad
                            CamposBusquedaAlfabeticosPorIgualdadab &= " or " & Campo & "=" & "@" & IndiceActualParametro.ToString
                            ReDim Preserve Parametros(IndiceActualParametro)
                            ' Equality and StartsWith values are stored as typed, quotes included.
                            Parametros(IndiceActualParametro) = TextoAbuscar
                            IndiceActualParametro += 1
                        Next
                    End If

                Next
                'Quita el primer and
                CamposBusquedaAlfabeticosPorIgualdadab = "(" & CamposBusquedaAlfabeticosPorIgualdadab.Substring(4) & ")"

                ExpresionBusqueda &= " or " & CamposBusquedaAlfabeticosPorIgualdadab

            End If

            If CamposBusquedaAlfabeticosPorComienzo IsNot Nothing Then

                Dim Resultado = ""
                For Each Comienzo As String In Palabras

                    If CamposBusquedaAlfabeticosPorComienzo.Count > 0 Then
                        'Si hay campos Alfabeticos los busca
                        For Each Campo As String In CamposBusquedaAlfabeticosPorComienzo
                            ' The StartsWith group is cut with 1 + length, as in the overload
                            ' above, leaving one leading space inside its parenthesis.
                            Resultado &= " " & TipoBusqueda & " " & Campo & ".StartsWith(" & "@" & IndiceActualParametro.ToString & ")"
                            ReDim Preserve Parametros(IndiceActualParametro)
                            Parametros(IndiceActualParametro) = Comienzo
                            IndiceActualParametro += 1
                        Next
                    End If

                Next
                'Quita el primer and
                Resultado = "(" & Resultado.Substring(1 + TipoBusqueda.Length) & ")"
                ExpresionBusqueda &= " or " & Resultado

            End If

            If ExpresionBusqueda <> "" Then
                ' Removes the " or " in front of the first condition.
                Return ExpresionBusqueda.Substring(4)
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Builds a grid view in code, binds the list to it and lets the view write an xlsx
        ''' workbook into memory.
        ''' </summary>
        Public Shared Function IEnumerableAExcelAgrupado(Of t)(ByVal Datos As List(Of t)) As Byte()

            Dim Grid As New tsGridControl

            Grid.View = New tsTableView
            CType(Grid.View, tsTableView).AutoWidth = True

            ' One column per public property of t, in reflection order; FieldName binds the cell
            ' value and Header shows the same property name.
            Dim Propiedades As List(Of Reflection.PropertyInfo) = GetType(t).GetProperties().ToList()

            For Each Propiedad In Propiedades
                Dim ColPropiedad As New tsGridColumn
                ColPropiedad.FieldName = Propiedad.Name
                ColPropiedad.Header = Propiedad.Name
                Grid.Columns.Add(ColPropiedad)
            Next

            Grid.ItemsSource = Datos

            Dim ms As New MemoryStream
            ' The export writes what the grid view presents for the bound data.
            Grid.View.ExportToXlsx(ms)

            ms.Position = 0

            Return ms.ToArray

        End Function


        Public Shared Sub IEnumerableAExcel(Of T)(Datos As IEnumerable(Of T), Fichero As String)

            Dim Libro As New ClosedXML.Excel.XLWorkbook

            ' The list is turned into a DataTable by the CopyToDataTable extension from the
            ' imported namespaces, and ClosedXML adds it as one worksheet.
            Dim TablaDatos As DataTable = Datos.CopyToDataTable()

            Libro.AddWorksheet(TablaDatos)

            Libro.SaveAs(Fichero)

        End Sub


        ''' <summary>
        ''' A List argument binds to this overload rather than the IEnumerable one; both behave the
        ''' same.
        ''' </summary>
        Public Shared Sub IEnumerableAExcel(Of T)(Datos As List(Of T), Fichero As String)

            Dim Libro As New ClosedXML.Excel.XLWorkbook

            Dim TablaDatos As DataTable = Datos.CopyToDataTable()

            Libro.AddWorksheet(TablaDatos)

            Libro.SaveAs(Fichero)

        End Sub

        ''' <summary>
        ''' Same conversion as the file overloads, but the workbook is saved to memory and returned
        ''' as xlsx bytes.
        ''' </summary>
        Public Shared Function IEnumerableAExcel(Of T)(Datos As List(Of T)) As Byte()

            Dim Libro As New ClosedXML.Excel.XLWorkbook
            Dim TablaDatos As DataTable = Datos.CopyToDataTable()

            Libro.AddWorksheet(TablaDatos)

            Dim MS As New IO.MemoryStream


            Libro.SaveAs(MS)

            MS.Position = 0

            Return MS.ToArray

        End Function

        ''' <summary>
        ''' Writes one worksheet per inner list. NombreTablas is read by the same index, so it needs
        ''' at least as many entries as Datos.
        ''' </summary>
        Public Shared Function ListaIEnumerableAExcel(Of T)(Datos As List(Of List(Of T)), NombreTablas As List(Of String)) As Byte()

            Dim Libro As New ClosedXML.Excel.XLWorkbook

            For I = 0 To Datos.Count - 1

                Dim TablaDatos As List(Of T) = Datos(I)
                Dim TablaDatosDataTable As DataTable = TablaDatos.CopyToDataTable

                ' ClosedXML rejects duplicate worksheet names, so the names must be distinct.
                Libro.AddWorksheet(TablaDatosDataTable, NombreTablas(I))

            Next

            Dim MS As New MemoryStream

            Libro.SaveAs(MS)

            MS.Position = 0

            Return MS.ToArray

        End Function

    End Class
End Namespace
