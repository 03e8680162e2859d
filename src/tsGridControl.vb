Imports DevExpress.Xpf.Grid

Namespace zendaVex

    ''' <summary>The grid with the project's settings.</summary>
    Public Class tsGridControl
        Inherits GridControl

        Public Property PropiedadesTS As New PropiedadesTS

        Public Event EnterPulsado(sender As Object, e As EventArgs)

        ' The read-only value each column had before the grid first locked them.
        Private SoloLecturaColumnas As Dictionary(Of GridColumn, Boolean)

        Public Sub EstableceSoloLectura(SoloLectura As Boolean)
            If SoloLecturaColumnas Is Nothing Then SoloLecturaColumnas = Columns.ToDictionary(Function(c) c, Function(c) c.ReadOnly)
            For Each Columna In Columns
                Columna.ReadOnly = SoloLectura
            Next
        End Sub

        Public Sub ReEstableceValoresDefectoSoloLectura()
            EstableceSoloLectura(True)
            For Each Columna In Columns
                Columna.ReadOnly = SoloLecturaColumnas.GetValueOrDefault(Columna)
            Next
        End Sub

        Public Sub LanzaEnterPulsado()
            RaiseEvent EnterPulsado(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Columns that keep the default filter popup get the checked list.</summary>
        Public Shared Sub EstableceFilterPopupModePredeterminados(Rejilla As tsGridControl)
            For Each Columna In Rejilla.Columns.Where(Function(c) c.FilterPopupMode = FilterPopupMode.Default)
                Columna.FilterPopupMode = FilterPopupMode.CheckedList
            Next
        End Sub

    End Class

    Public Class tsTableView
        Inherits TableView
    End Class

    Public Class tsGridColumn
        Inherits GridColumn

        ''' <summary>The column keeps Enter for itself instead of moving to the next cell.</summary>
        Public Property CapturarEnter As Boolean
    End Class

End Namespace
