Imports System.Windows.Controls
Imports DevExpress.Xpf.Docking

Namespace zendaVex

    ''' <summary>A screen as Comun sees it; tsAplicacion implements it.</summary>
    Public Interface tsUserControl
        ReadOnly Property HabilitarRefresco As Boolean
        Property RefrescoSolicitado As Boolean
        Sub RefrescaUC(ForzarCambioEstado As Boolean, Background As Boolean)
        ReadOnly Property docpanel As DocumentPanel
        ReadOnly Property Dispatcher As Threading.Dispatcher
    End Interface

    ''' <summary>A panel's content holding a screen; a tsAplicacion tab holds one around its ContenedorTsAplicacion, which is how Comun finds the screen.</summary>
    Public Class ContenedorUC
        Inherits UserControl
        Public _Aplicacion As tsUserControl
    End Class

    ''' <summary>A panel holding a lines screen.</summary>
    Public Class ContenedorLineas
        Inherits UserControl
        Public apLinea As ApLineas
    End Class

    ''' <summary>A lines screen; the application fills RefrescaUC.</summary>
    Public MustInherit Class ApLineas
        Public DeshabilitarRefresco As Boolean
        Public RefrescoSolicitado As Boolean
        Public Refrescar As Boolean
        Public ContenedorL As ContenedorLineas
        Public DocPanel As DocumentPanel
        Public MustOverride Sub RefrescaUC(ForzarCambioEstado As Boolean, Background As Boolean)
    End Class

    ''' <summary>A panel holding a header and lines screen.</summary>
    Public Class ContenedorCL
        Inherits UserControl
        Public Aplicacion As ApCabLin
    End Class

    ''' <summary>A header and lines screen; the application fills RefrescaUC.</summary>
    Public MustInherit Class ApCabLin
        Public DeshabilitarRefresco As Boolean
        Public RefrescoSolicitado As Boolean
        Public Refrescar As Boolean
        Public ContenedorCL As ContenedorCL
        Public DocPanel As DocumentPanel
        Public MustOverride Sub RefrescaUC(ForzarCambioEstado As Boolean, Background As Boolean)
    End Class

    ''' <summary>The report-preview panel.</summary>
    Public Class ucVisualizadorInformesa
        Inherits UserControl
        Public Visualizador As New DevExpress.Xpf.Printing.DocumentPreviewControl
    End Class

    ''' <summary>What the preview shows: the report, let go on Dispose.</summary>
    Public Class tsXtraReportPreviewModel
        Implements IDisposable

        Public Property Report As DevExpress.XtraReports.UI.XtraReport

        Public Sub Dispose() Implements IDisposable.Dispose
            Report = Nothing
        End Sub
    End Class

End Namespace
