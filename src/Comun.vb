' Keeps the open document panels of a docking layout in step. RefrescaAplicaciones walks the
' document groups of a LayoutGroup and queues background refreshes for the applications hosted in
' their panels. Handlers on the shared DockLayoutManager dm dispose report viewers when they
' close. They also track the current and previous panel when one is activated. Because dm is
' WithEvents, both handlers attach only once an instance is assigned to it. A RefrescoSolicitado
' flag is checked before each refresh is queued and set when it is, so a panel whose flag is still
' set is skipped.
Imports System.Windows
Imports System.Runtime.InteropServices
Imports TSLProperties
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Controls
Imports DevExpress.Mvvm.UI.Interactivity
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Base

Namespace zendaVex
Public Class Comun

	''' <summary>
	''' Assigning a new manager moves both handlers below to it and detaches them from the old one.
	''' </summary>
	Public Shared WithEvents dm As DockLayoutManager
	''' <summary>
	''' Set by dm_DockItemActivated, which first copies the old value into DocPanelAnterior.
	''' </summary>
	Public Shared DocPanelActual As DocumentPanel
	Public Shared DocPanelAnterior As DocumentPanel

	Public Delegate Sub ErrorNoControlado(Aplicacion As String, ex As Exception)

	''' <summary>
	''' With TagsApArefrescar given, each group refreshes only the first panel per listed tag; with
	''' Nothing, it refreshes every panel whose Tag differs from DocPanelTag. AplicacionPadre lets a
	''' tsUserControl of exactly that type refresh even when HabilitarRefresco is off.
	''' </summary>
	Public Shared Sub RefrescaAplicaciones(lg As LayoutGroup, TagsApArefrescar() As String, DocPanelTag As String, Optional AplicacionPadre As Type = Nothing)

		Try

			If TagsApArefrescar IsNot Nothing Then

				' Only items whose exact type is DocumentGroup are searched; nested layout groups
				' are not entered.
				For Each dg As DocumentGroup In lg.Items.Where(Function(x) x.GetType Is GetType(DocumentGroup))
					For Each itag As String In TagsApArefrescar
						Dim lst As IEnumerable(Of BaseLayoutItem) = dg.Items.Where(Function(p) p.Tag = itag)
						' Duplicates are ignored: with tags {"A","B"} and two "A" panels in a
						' group, only the first "A" panel and the first "B" panel are refreshed.
						If lst.Count > 0 Then
							Dim dp As DocumentPanel = lst.First
							' Exact type comparison: content that only derives from one of these
							' containers, or no content, matches no case and is not refreshed.
							Select Case dp.Content?.GetType

								Case GetType(ContenedorUC) 'tsUserControl

									Dim apctr As tsUserControl = CType(dp.Content, ContenedorUC)._Aplicacion
									If apctr.HabilitarRefresco OrElse (AplicacionPadre IsNot Nothing AndAlso apctr.GetType Is AplicacionPadre) Then
										If apctr.RefrescoSolicitado = False Then
											' The flag is set before queuing, so a repeat call
											' made before the queued refresh runs finds it True
											' and queues nothing more.
											apctr.RefrescoSolicitado = True
											apctr.Dispatcher.InvokeAsync(
																Sub()
																	apctr.RefrescaUC(False, True)
																End Sub, Threading.DispatcherPriority.Background)
										End If
									End If

								Case GetType(ContenedorLineas)
									Dim apL As ApLineas = CType(dp.Content, ContenedorLineas).apLinea
									' This host type opts out through DeshabilitarRefresco, unlike
									' tsUserControl, which opts in through HabilitarRefresco; its
									' refresh also passes True as the first argument.
									If apL.DeshabilitarRefresco = False Then
										If apL.RefrescoSolicitado = False Then
											apL.RefrescoSolicitado = True
											apL.ContenedorL.Dispatcher.InvokeAsync(
																Sub()
																	apL.RefrescaUC(True, True)
																End Sub, Threading.DispatcherPriority.Background)
										End If
									End If

								Case GetType(ContenedorCL)
									Dim apcb As ApCabLin = CType(dp.Content, ContenedorCL).Aplicacion
									If apcb.DeshabilitarRefresco = False Then
										If apcb.RefrescoSolicitado = False Then
											apcb.RefrescoSolicitado = True
											apcb.ContenedorCL.Dispatcher.InvokeAsync(
																Sub()
																	apcb.RefrescaUC(False, True)
																End Sub, Threading.DispatcherPriority.Background)
										End If
									End If

							End Select

						End If
					Next
				Next

			Else

				For Each dg As DocumentGroup In lg.Items.Where(Function(x) x.GetType Is GetType(DocumentGroup))
					' Tag is compared late-bound to the string, so only panels whose Tag equals
					' DocPanelTag are skipped.
					Dim lst As IEnumerable(Of BaseLayoutItem) = dg.Items.Where(Function(p) p.Tag <> DocPanelTag)
					For Each dp As DocumentPanel In lst
						Select Case dp.Content?.GetType

							Case GetType(ContenedorUC) 'tsUserControl

								Dim apctr As tsUserControl = CType(dp.Content, ContenedorUC)._Aplicacion
								If apctr.HabilitarRefresco OrElse (AplicacionPadre IsNot Nothing AndAlso apctr.GetType Is AplicacionPadre) Then
									If apctr.RefrescoSolicitado = False Then
										apctr.RefrescoSolicitado = True
										apctr.Dispatcher.InvokeAsync(
														Sub()
															apctr.RefrescaUC(False, True)
														End Sub, Threading.DispatcherPriority.Background)
									End If
								End If

							Case GetType(ContenedorLineas)
								Dim apL As ApLineas = CType(dp.Content, ContenedorLineas).apLinea
								If apL.DeshabilitarRefresco = False Then
									If apL.RefrescoSolicitado = False Then
										apL.RefrescoSolicitado = True
										apL.ContenedorL.Dispatcher.InvokeAsync(
															Sub()
																apL.RefrescaUC(True, True)
															End Sub, Threading.DispatcherPriority.Background)
									End If
								End If

							Case GetType(ContenedorCL)
								Dim apcb As ApCabLin = CType(dp.Content, ContenedorCL).Aplicacion
								If apcb.DeshabilitarRefresco = False Then
									If apcb.RefrescoSolicitado = False Then
										apcb.RefrescoSolicitado = True
										apcb.ContenedorCL.Dispatcher.InvokeAsync(
															Sub()
																apcb.RefrescaUC(False, True)
															End Sub, Threading.DispatcherPriority.Background)
									End If
								End If
						End Select

					Next
				Next

			End If


		Catch ex As Exception
			' Any exception, such as a failed cast to DocumentPanel, ends the whole walk;
			' refreshes already queued still run.
			Debug.Write(ex.Message)
		End Try

	End Sub

	Private Shared Sub dm_DockItemClosed(sender As Object, e As DockItemClosedEventArgs) Handles dm.DockItemClosed
		If e.Item.Tag = "visualizadorinformes" Then

			Try
				Dim ctr As ucVisualizadorInformesa = CType(CType(e.Item, DocumentPanel).Content, ucVisualizadorInformesa)
				Dim vm As tsXtraReportPreviewModel = ctr.Visualizador.Model
				' The report, if set, is disposed before the model that holds it. Errors are
				' swallowed so closing the tab never fails.
				vm.Report?.Dispose()
				vm.Dispose()
			Catch ex As Exception
			End Try

		End If
	End Sub

	''' <summary>
	''' Only items whose exact type is DocumentPanel are handled. Content of any other type leaves
	''' DocPanelActual and DocPanelAnterior unchanged.
	''' </summary>
	Private Shared Sub dm_DockItemActivated(sender As Object, ea As DockItemActivatedEventArgs) Handles dm.DockItemActivated
		If ea.Item IsNot Nothing AndAlso ea.Item.GetType Is GetType(DocumentPanel) Then
			Dim obj As Object = CType(ea.Item, DocumentPanel).Content
			If obj?.GetType Is GetType(ContenedorCL) Then
				Dim apcb As ApCabLin = CType(obj, ContenedorCL).Aplicacion
				' Unlike RefrescaAplicaciones, this refresh runs synchronously and passes False as
				' its second argument.
				If apcb.Refrescar And apcb.DeshabilitarRefresco = False Then
					apcb.RefrescaUC(False, False)
				End If
				DocPanelAnterior = DocPanelActual
				DocPanelActual = apcb.DocPanel
			ElseIf obj?.GetType Is GetType(ContenedorLineas) Then
				Dim apL As ApLineas = CType(obj, ContenedorLineas).apLinea
				If apL.Refrescar Then
					apL.RefrescaUC(False, False)
				End If
				' Refrescar is cleared whether or not a refresh ran, so the next activation
				' refreshes only if something sets it again.
				apL.Refrescar = False
				DocPanelAnterior = DocPanelActual
				DocPanelActual = apL.DocPanel
			ElseIf obj?.GetType Is GetType(ContenedorUC) Then
				Dim apctr As tsUserControl = CType(obj, ContenedorUC)._Aplicacion
				DocPanelAnterior = DocPanelActual
				DocPanelActual = apctr.docpanel
			End If
		End If

	End Sub

	''' <summary>
	''' Values 0 to 4 are consecutive and Cancelado stands apart at 100, so code that stores or
	''' compares these numbers depends on them staying fixed.
	''' </summary>
	Public Enum EstadosAplicacion
		SinDatos = 0
		Nuevo = 1
		ModificandoRegistro = 2
		AplicacionSinIndice = 3
		MostrandoRegistro = 4
		Cancelado = 100
	End Enum

End Class
End Namespace
