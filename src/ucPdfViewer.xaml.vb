Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Namespace zendaVex
Partial Public Class ucPDFViewer
    Inherits UserControl

    Sub New(st As Stream)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not st Is Nothing Then
            VisorPDF.DocumentSource = st
        End If
    End Sub

    Sub New(st As Stream, grd As DocumentGroup, id As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not st Is Nothing Then
            VisorPDF.DocumentSource = st
        End If

        Dim provider As DevExpress.Xpf.DocumentViewer.CommandProvider = VisorPDF.CommandProvider
        Dim controller As IDockController = Comun.dm.DockController

        Dim doc As DocumentPanel
        ' A panel already tagged with id is only activated; its Content stays as it was, so this
        ' control appears only in a newly made panel.
        Dim items As IEnumerable(Of BaseLayoutItem) = (From p As BaseLayoutItem In grd.Items Where p.Tag = id)
        If items.Count > 0 Then
            doc = items.First
        Else
            ' ImmediatelyRemove drops the panel on close, so a later call with the same id creates
            ' it again.
            doc = New DocumentPanel : doc.Caption = id : doc.Content = Me : doc.ClosingBehavior = ClosingBehavior.ImmediatelyRemove : doc.Tag = id : grd.Items.Add(doc)
        End If

        controller.Activate(doc)

    End Sub

End Class
End Namespace
