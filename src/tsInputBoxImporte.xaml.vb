' A modal dialog that asks for an amount, starting from a default, and closes with a true result
' only when the entry is not below the optional minimum; callers then read Valor.
Imports Microsoft.VisualBasic
Imports DevExpress.Xpf.Core
Imports System.Windows.Media.Animation
Namespace zendaVex
Partial Public Class tsInputBoxImporte
    Inherits DXWindow

    Private Sub dxwAgregar_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Public Property Valor As Double
    Public Property _ValorMinimo As Nullable(Of Double)
    Private Sub btAceptar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Valor is set before the check, so it also keeps a rejected entry.
        Me.Valor = Me.teValor.EditValue
        ' With minimum 10 and entry 5, the message appears and the dialog stays open; a null
        ' minimum skips the check.
        If Not Me._ValorMinimo Is Nothing AndAlso Me.Valor < Me._ValorMinimo Then
            DXMessageBox.Show("El valor mínimo es " & Me._ValorMinimo.Value.ToString("c2")) : Exit Sub
        End If
        Me.DialogResult = True
    End Sub
    Private Sub btCancelar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False : Me.Close()
    End Sub

    Sub New(Rotulo As String, ValorDefecto As Double, Optional ValorMinimo As Nullable(Of Double) = Nothing)
        InitializeComponent()
        Me.liRotulo.Label = Rotulo
        Me.teValor.EditValue = ValorDefecto
        Me._ValorMinimo = ValorMinimo

    End Sub

End Class
End Namespace
