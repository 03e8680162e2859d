' Builds reports with the DevExpress XtraReports library from a layout held as UTF-8 bytes, binds
' the caller's data and writes the result as PDF, XLS, XLSX or CSV to a file, or as PDF into a
' memory stream. Every method repeats the same pipeline on its own. It decodes the layout, loads
' it through an in-memory stream, sets the parameter named "Fecha" to the current time, copies the
' caller's Hashtable entries onto parameters of the same name, assigns the data source, builds the
' document and exports it. No state is shared between calls, and each call loads a fresh report
' object.
Imports System.Collections
Imports System.IO
Imports System.Text

Namespace zendaVex
Public Class tsXtraReport
    ''' <summary>
    ''' Writes the report to the path FicheroPDF. Parametros is optional, and when it is omitted
    ''' only the "Fecha" parameter is filled.
    ''' </summary>
    Public Shared Sub ExportarAPDF(Plantilla() As Byte, Datos As Object, FicheroPDF As String, Optional Parametros As Hashtable = Nothing)

        ' The layout bytes are read as UTF-8 text and written again into a new stream by the
        ' StreamWriter, so the loader reads the writer's re-encoded text rather than the original
        ' byte array.
        Dim sPlantilla As String = System.Text.Encoding.UTF8.GetString(Plantilla)
        Dim oReporte As DevExpress.XtraReports.UI.XtraReport
        ' Disposing the writer at End Using also closes its MemoryStream, so FromStream must
        ' finish loading the report inside this block.
        Using w As StreamWriter = New StreamWriter(New MemoryStream)
            w.Write(sPlantilla)
            w.Flush()
            ' The Flush above is what moves the buffered text into BaseStream. Without it, the
            ' stream handed to FromStream could be empty or truncated.
            oReporte = DevExpress.XtraReports.UI.XtraReport.FromStream(w.BaseStream, True)
        End Using
        Dim oparameter As DevExpress.XtraReports.Parameters.Parameter

        ' If the layout has no parameter collection, all parameter handling is skipped, including
        ' the caller's Parametros.
        If oReporte.Parameters IsNot Nothing Then
            ' Only a parameter named exactly "Fecha" receives Now. If several parameters share
            ' that name, FirstOrDefault picks the first one.
            oparameter = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = "Fecha").FirstOrDefault
            If oparameter IsNot Nothing Then
                oparameter.Value = Now
                oparameter.Visible = False
            End If

            If Parametros IsNot Nothing Then
                For Each parametroEnumerado As DictionaryEntry In Parametros
                    ' Each Hashtable key is compared with the parameter names, and keys with no
                    ' match are silently ignored. This loop runs after the Fecha step, so a
                    ' "Fecha" entry in Parametros replaces the current time: an entry {"Fecha",
                    ' someDate} leaves someDate in the report.
                    Dim opar = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = parametroEnumerado.Key).FirstOrDefault
                    If opar IsNot Nothing Then
                        opar.Value = parametroEnumerado.Value
                        ' Hiding each filled parameter keeps it out of the report's parameter
                        ' prompt, so the supplied value is used as it is.
                        opar.Visible = False
                    End If
                Next
            End If
        End If

        ' The data source and the parameter values must be in place before CreateDocument, which
        ' builds the report pages from them.
        oReporte.DataSource = Datos
        oReporte.CreateDocument()
        oReporte.ExportToPdf(FicheroPDF)
    End Sub
    ''' <summary>
    ''' Same pipeline as the PDF file export. Only the final ExportToXls call differs.
    ''' </summary>
    Public Shared Sub ExportarAxls(Plantilla() As Byte, Datos As Object, Ficheroxls As String, Optional Parametros As Hashtable = Nothing)

        Dim sPlantilla As String = System.Text.Encoding.UTF8.GetString(Plantilla)
        Dim oReporte As DevExpress.XtraReports.UI.XtraReport
        Using w As StreamWriter = New StreamWriter(New MemoryStream)
            w.Write(sPlantilla)
            w.Flush()
            oReporte = DevExpress.XtraReports.UI.XtraReport.FromStream(w.BaseStream, True)
        End Using
        Dim oparameter As DevExpress.XtraReports.Parameters.Parameter

        If oReporte.Parameters IsNot Nothing Then
            oparameter = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = "Fecha").FirstOrDefault
            If oparameter IsNot Nothing Then
                oparameter.Value = Now
                oparameter.Visible = False
            End If

            If Parametros IsNot Nothing Then
                For Each parametroEnumerado As DictionaryEntry In Parametros
                    Dim opar = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = parametroEnumerado.Key).FirstOrDefault
                    If opar IsNot Nothing Then
                        opar.Value = parametroEnumerado.Value
                        opar.Visible = False
                    End If
                Next
            End If
        End If

        oReporte.DataSource = Datos
        oReporte.CreateDocument()
        oReporte.ExportToXls(Ficheroxls)
    End Sub
    ''' <summary>
    ''' Same pipeline as the PDF file export, ending in ExportToXlsx instead.
    ''' </summary>
    Public Shared Sub ExportarAxlsx(Plantilla() As Byte, Datos As Object, Ficheroxlsx As String, Optional Parametros As Hashtable = Nothing)

        Dim sPlantilla As String = System.Text.Encoding.UTF8.GetString(Plantilla)
        Dim oReporte As DevExpress.XtraReports.UI.XtraReport
        Using w As StreamWriter = New StreamWriter(New MemoryStream)
            w.Write(sPlantilla)
            w.Flush()
            oReporte = DevExpress.XtraReports.UI.XtraReport.FromStream(w.BaseStream, True)
        End Using
        Dim oparameter As DevExpress.XtraReports.Parameters.Parameter

        If oReporte.Parameters IsNot Nothing Then
            oparameter = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = "Fecha").FirstOrDefault
            If oparameter IsNot Nothing Then
                oparameter.Value = Now
                oparameter.Visible = False
            End If

            If Parametros IsNot Nothing Then
                For Each parametroEnumerado As DictionaryEntry In Parametros
                    Dim opar = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = parametroEnumerado.Key).FirstOrDefault
                    If opar IsNot Nothing Then
                        opar.Value = parametroEnumerado.Value
                        opar.Visible = False
                    End If
                Next
            End If
        End If

        oReporte.DataSource = Datos
        oReporte.CreateDocument()
        oReporte.ExportToXlsx(Ficheroxlsx)
    End Sub
    ''' <summary>
    ''' Same pipeline as the PDF file export, ending in ExportToCsv instead.
    ''' </summary>
    Public Shared Sub ExportarAcsv(Plantilla() As Byte, Datos As Object, Ficherocsv As String, Optional Parametros As Hashtable = Nothing)

        Dim sPlantilla As String = System.Text.Encoding.UTF8.GetString(Plantilla)
        Dim oReporte As DevExpress.XtraReports.UI.XtraReport
        Using w As StreamWriter = New StreamWriter(New MemoryStream)
            w.Write(sPlantilla)
            w.Flush()
            oReporte = DevExpress.XtraReports.UI.XtraReport.FromStream(w.BaseStream, True)
        End Using
        Dim oparameter As DevExpress.XtraReports.Parameters.Parameter

        If oReporte.Parameters IsNot Nothing Then
            oparameter = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = "Fecha").FirstOrDefault
            If oparameter IsNot Nothing Then
                oparameter.Value = Now
                oparameter.Visible = False
            End If

            If Parametros IsNot Nothing Then
                For Each parametroEnumerado As DictionaryEntry In Parametros
                    Dim opar = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = parametroEnumerado.Key).FirstOrDefault
                    If opar IsNot Nothing Then
                        opar.Value = parametroEnumerado.Value
                        opar.Visible = False
                    End If
                Next
            End If
        End If

        oReporte.DataSource = Datos
        oReporte.CreateDocument()
        oReporte.ExportToCsv(Ficherocsv)
    End Sub
    ''' <summary>
    ''' Overload of ExportarAPDF that takes no file name. It returns the PDF in a new MemoryStream,
    ''' which the caller receives and must dispose.
    ''' </summary>
    Public Shared Function ExportarAPDF(Plantilla() As Byte, Datos As Object, Optional Parametros As Hashtable = Nothing) As System.IO.MemoryStream
        Dim sPlantilla As String = System.Text.Encoding.UTF8.GetString(Plantilla)
        Dim oReporte As DevExpress.XtraReports.UI.XtraReport
        Using w As StreamWriter = New StreamWriter(New MemoryStream)
            w.Write(sPlantilla)
            w.Flush()
            oReporte = DevExpress.XtraReports.UI.XtraReport.FromStream(w.BaseStream, True)
        End Using
        Dim oparameter As DevExpress.XtraReports.Parameters.Parameter

        If oReporte.Parameters IsNot Nothing Then
            oparameter = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = "Fecha").FirstOrDefault
            If oparameter IsNot Nothing Then
                oparameter.Value = Now
                oparameter.Visible = False
            End If

            If Parametros IsNot Nothing Then
                For Each parametroEnumerado As DictionaryEntry In Parametros
                    Dim opar = oReporte.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Where(Function(p) p.Name = parametroEnumerado.Key).FirstOrDefault
                    If opar IsNot Nothing Then
                        opar.Value = parametroEnumerado.Value
                        opar.Visible = False
                    End If
                Next
            End If
        End If

        oReporte.DataSource = Datos
        oReporte.CreateDocument()
        ' A new stream is created for each call, so results from separate calls never share a
        ' buffer.
        Dim Result As New MemoryStream
        ' Position is not reset here, so a caller reading Result from the start should seek to
        ' zero first.
        oReporte.ExportToPdf(Result)
        Return Result
    End Function

End Class
End Namespace
