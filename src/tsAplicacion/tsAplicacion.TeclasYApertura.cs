/*
 * Sets up and opens an application control, and handles its keyboard shortcuts.
 * ConfiguraAplicacion is the shared setup path: it builds the ContenedorTsAplicacion wrapper, gets
 * the data context and permissions, collects the controls, runs the main data load, restores saved
 * grid layouts and adjusts toolbar buttons. AbreAplicacionEnPestaña and AbreVentanaGenerica both
 * call it first and then host the wrapper in a dock tab or a window. uc_PreviewKeyDown maps keys
 * to toolbar actions, Enter to focus moves and Ctrl+B to the search box. Comun.dm is a static dock
 * manager shared by all instances, and Cerrando_Docitem releases a held lock when a tab closes.
 */
using PKICOAS;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Comun = zendaVex.Comun;

namespace zendaVex
{
    public abstract partial class tsAplicacion : UserControl
    {
        #region Eventos Básicos
        /// <summary>
        /// Attached only by ConfiguraAplicacion after a load that was not cancelled. A function key
        /// runs its toolbar action only when the main bar is shown and the button is both visible
        /// and enabled, so the keyboard cannot reach an action the toolbar hides. The handlers are
        /// called with null sender and arguments.
        /// </summary>
        private void uc_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.F1:
                    if (ContenedorTsAplicacion.BarraPrincipal.Visible && ContenedorTsAplicacion.btGuardarYBuscar.IsVisible && ContenedorTsAplicacion.btGuardarYBuscar.IsEnabled) ContenedorTsAplicacion.btGuardarYBuscar_ItemClick(null, null);
                    break;
                case Key.F2:
                    if (ContenedorTsAplicacion.BarraPrincipal.Visible && ContenedorTsAplicacion.btGuardar.IsVisible && ContenedorTsAplicacion.btGuardar.IsEnabled) ContenedorTsAplicacion.btGuardar_ItemClick(null, null);
                    break;
                case Key.F3:
                    if (ContenedorTsAplicacion.BarraPrincipal.Visible && ContenedorTsAplicacion.btBuscar.IsVisible && ContenedorTsAplicacion.btBuscar.IsEnabled) ContenedorTsAplicacion.btBuscar_ItemClick(null, null);
                    break;
                case Key.F4:
                    if (ContenedorTsAplicacion.BarraPrincipal.Visible && ContenedorTsAplicacion.btNuevo.IsVisible && ContenedorTsAplicacion.btNuevo.IsEnabled) ContenedorTsAplicacion.Nuevo(null, null);
                    break;
                case Key.F5:
                    if (ContenedorTsAplicacion.BarraPrincipal.Visible && ContenedorTsAplicacion.btActualizar.IsVisible && ContenedorTsAplicacion.btActualizar.IsEnabled) ContenedorTsAplicacion.btActualizar_ItemClick(null, null);
                    break;
                case Key.F7:
                    if (ContenedorTsAplicacion.BarraPrincipal.Visible && ContenedorTsAplicacion.btImprimirPlantilla.IsVisible && ContenedorTsAplicacion.btImprimirPlantilla.IsEnabled) ContenedorTsAplicacion.btImprimirPlantilla_ItemClick(null, null);
                    break;
                case Key.F8:
                    // F8 has no visibility check and removes this instance's docpanel from the
                    // shared dock manager. docpanel is only assigned when the application opens in
                    // a tab.
                    Comun.dm.DockController.RemovePanel(docpanel);
                    break;
                case Key.Pause:
                    // Shift+Pause can only switch super user mode on, and only when a check
                    // function is configured and returns true. Nothing here switches it back off.
                    if (Keyboard.Modifiers == ModifierKeys.Shift)
                        if (!ModoSuperUsuario)
                            if (Configuracion.FuncionModoSuperUsuario != null)
                            {
                                ModoSuperUsuario = Configuracion.FuncionModoSuperUsuario(this);
                                if (ModoSuperUsuario)
                                {
                                    _ContenedorTsAplicacion.IniciaAnimacionBlink("Modo Super Usuario", System.Windows.Media.Colors.Red);
                                    RefrescaUC(true);
                                }
                            }
                    break;
                default:
                    try
                    {
                        // Any key pressed inside an element whose type name contains ".richedit."
                        // leaves the switch here, so Enter and the Ctrl shortcuts stay with the
                        // editor. Errors from this type check are ignored.
                        if (Keyboard.FocusedElement != null && Keyboard.FocusedElement.GetType().ToString().ToLower().Contains(".richedit."))
                        {
                            break;
                        }
                    }
                    catch (Exception) { }

                    // The inner if takes the first branch for a non-grid editor, or for a grid
                    // with Ctrl held. Its else takes a grid without Ctrl, or a null ObjetoActual,
                    // which the try below absorbs. The outer else covers other keys, or Enter when
                    // a default button exists.
                    if (e.Key == Key.Return && !TieneBotonDefecto)
                        if (ObjetoActual != null && (ObjetoActual.GetType() != typeof(tsGridControl) || Keyboard.Modifiers == ModifierKeys.Control))
                        {
                            bool CapturarEnter = true;
                            int NumeroObjeto;
                            // A grid always captures Enter and carries its own number. For an
                            // editor, the number and the CapturarEnter flag come from the
                            // PropiedadesTS of its parent.
                            if (ObjetoActual.GetType() == typeof(tsGridControl))
                                NumeroObjeto = (ObjetoActual as tsGridControl).PropiedadesTS.NumeroObjeto;
                            else
                            {
                                PropiedadesTS _Propiedades = ((dynamic)ObjetoActual).Parent.PropiedadesTS;
                                NumeroObjeto = _Propiedades.NumeroObjeto;
                                CapturarEnter = _Propiedades.CapturarEnter;

                            }
                            bool _Continue;
                            Type tp = ObjetoActual.GetType();
                            // While a combo or lookup popup is open, Enter is left to the popup to
                            // commit the choice. The exact type comparison means subclasses of
                            // these editors always continue.
                            if (tp == typeof(DevExpress.Xpf.Editors.ComboBoxEdit))
                                _Continue = !(ObjetoActual as DevExpress.Xpf.Editors.ComboBoxEdit).IsPopupOpen;
                            else if (tp == typeof(DevExpress.Xpf.Grid.LookUp.LookUpEdit))
                                _Continue = !(ObjetoActual as DevExpress.Xpf.Grid.LookUp.LookUpEdit).IsPopupOpen;
                            else
                                _Continue = true;
                            if (_Continue && CapturarEnter)
                            {
                                // The current entry is found by matching the parent's
                                // NumeroObjeto, and First needs at least one match.
                                ObjetoSeleccionable os = ObjetosSeleccionables.Where(u => (int)((dynamic)u.Objeto).Parent.PropiedadesTS.NumeroObjeto == NumeroObjeto).First();
                                int PosicionActual = ObjetosSeleccionables.IndexOf(os);
                                // The loop always advances at least once and wraps from the last
                                // entry to 0. It skips entries whose UsualCorreccion is false.
                                // Example: with 4 entries, current 3 and entry 0 flagged false,
                                // the focus goes to entry 1.
                                do
                                {
                                    if (PosicionActual == ObjetosSeleccionables.Count - 1) PosicionActual = 0;
                                    else
                                    {
                                        PosicionActual += 1;
                                    }
                                } while (ObjetosSeleccionables[PosicionActual].PropiedadesTS.UsualCorreccion == false);
                                dynamic Objeto = ObjetosSeleccionables[PosicionActual].Objeto;

                                // Walks the whole parent chain and selects every visible,
                                // unselected DXTabItem on it. This puts the target on a shown tab,
                                // including nested tabs, before it is focused.
                                dynamic Parent = Objeto.Parent;
                                while (Parent != null)
                                    if (Parent.GetType() == typeof(DevExpress.Xpf.Core.DXTabItem))
                                    {
                                        DevExpress.Xpf.Core.DXTabItem tabitem = (DevExpress.Xpf.Core.DXTabItem)Parent;
                                        if (tabitem.IsSelected == false && tabitem.Visibility == System.Windows.Visibility.Visible)
                                            tabitem.IsSelected = true;
                                        Parent = Parent.Parent;
                                    }
                                    else
                                    { Parent = Parent.Parent; }
                                // CapturarEnter is true on this path, so Enter is marked handled
                                // and does not reach the editor.
                                e.Handled = CapturarEnter;
                                // Focus is deferred to ContextIdle so tab switches and layout can
                                // finish first. The call is dynamic, so the target must expose
                                // Focus and SelectAll at runtime.
                                this.Dispatcher.BeginInvoke(new Action(() => { Objeto.Focus(); Objeto.SelectAll(); }), System.Windows.Threading.DispatcherPriority.ContextIdle);
                            }
                        }
                        else
                        {
                            try
                            {
                                if (ObjetoActual.GetType() == typeof(tsGridControl))
                                {

                                    // The grid moves to the next cell only when the current column
                                    // does not capture Enter itself, either because it is not a
                                    // tsGridColumn or because its flag is off, and the grid as a
                                    // whole does capture Enter.
                                    tsGridControl tsRejilla = (tsGridControl)ObjetoActual;
                                    tsGridColumn tsColumn = tsRejilla.CurrentColumn as tsGridColumn;
                                    if (tsColumn is null || !tsColumn.CapturarEnter)
                                        if (tsRejilla.PropiedadesTS.CapturarEnter)
                                        {

                                            tsRejilla.LanzaEnterPulsado();
                                            // If the field name is unchanged after MoveNextCell,
                                            // the grid is taken to be at the end of the row, so it
                                            // moves to the next row and the first column. The loop
                                            // repeats until it reaches a TabStop column. Example:
                                            // from column A, with B not a tab stop, it stops on C.
                                            do
                                            {
                                                string Actual = tsRejilla.CurrentColumn.FieldName;
                                                tsRejilla.View.MoveNextCell();
                                                if (Actual == tsRejilla.CurrentColumn.FieldName) //Llegó al final de la fila.
                                                {
                                                    tsRejilla.View.MoveNextRow();
                                                    tsRejilla.CurrentColumn = tsRejilla.Columns.First(); //Columna Primera.
                                                }
                                            } while (tsRejilla.CurrentColumn.TabStop == false);
                                            e.Handled = true;
                                        }
                                }
                            }
                            catch (Exception) { }
                        }
                    else
                    {
                        // Ctrl+Insert or Ctrl+A on a grid commits any pending edit, then sets the
                        // focused row handle to the fixed value shown and makes the first column
                        // current. The modifier test needs Ctrl alone.
                        if (!(ObjetoActual is null))
                            if (Keyboard.Modifiers == ModifierKeys.Control)
                                if((e.Key == Key.Insert || e.Key == Key.A) && ObjetoActual.GetType() == typeof(tsGridControl))
                                {
                                    tsGridControl ObjetoRejilla = ObjetoActual as tsGridControl;
                                    ObjetoRejilla.View.CommitEditing();
                                    ObjetoRejilla.View.FocusedRowHandle = -2147483647;
                                    ObjetoRejilla.CurrentColumn = ObjetoRejilla.Columns[0];
                                }
                    }
                    // Ctrl+B uses a bitwise test, so it also fires with other modifiers held. It
                    // is reached for every key not handled by a break above. GridBusqueda takes
                    // precedence over GridSeleccion, and it is read through dynamic.
                    if ((Keyboard.Modifiers & ModifierKeys.Control) != 0)
                        if (e.Key == Key.B)
                            if (GridSeleccion != null || GridBusqueda != null)
                                if (!(GridBusqueda is null))
                                { //BUSCAR
                                    DevExpress.Xpf.Grid.TableView tv = ((dynamic)GridBusqueda).View as DevExpress.Xpf.Grid.TableView;
                                    if (!(tv is null))
                                        if(!(tv.SearchControl is null))
                                            tv.SearchControl.Focus();
                                }
                                else
                                { //SELECCIONAR
                                    DevExpress.Xpf.Grid.TableView tv = GridSeleccion.View as DevExpress.Xpf.Grid.TableView;
                                    if (!(tv is null))
                                        if (!(tv.SearchControl is null))
                                            tv.SearchControl.Focus();
                                }

                    break;
            }
            
        }
        #endregion
        #region FuncionesyMetodosPrivados
        /// <summary>
        /// Order matters: the wrapper must exist before events are raised or buttons are touched,
        /// and the context and permissions come before control discovery. Any failure closes the
        /// splash screen and is rethrown with the same message.
        /// </summary>
        private void ConfiguraAplicacion(Ayuda FuncionAyuda = null, Diseño FuncionDiseño = null, ErrorNoControlado FuncionErrorNoControlado = null, String OtrosParametros = "", DelegadoBloqueo FuncionBloqueo = null, bool ModoVentana = false)
        {
            try
            {
                if(!DevExpress.Xpf.Core.DXSplashScreen.IsActive)
                    DevExpress.Xpf.Core.DXSplashScreen.Show<SplashScreenJalberen>();
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Cargando ...");
                _DelegadoBloqueo = FuncionBloqueo;
                // OtrosParametros is assigned before its event is raised, so subscribers see the
                // new value.
                this.OtrosParametros = OtrosParametros;
                // ?.Invoke reads the handler once, so an unsubscribe between the null check and
                // the call cannot cause a null call.
                OtrosParametrosEstablecidoEvent?.Invoke();
                // Builds the container and raises its event before any toolbar button is changed.
                _ContenedorTsAplicacion = new ContenedorTsAplicacion(this);
                ContenedorTsAplicacionEstablecidoEvent?.Invoke();
                DelegadoAyuda = FuncionAyuda;
                if (DelegadoAyuda is null) _ContenedorTsAplicacion.btAyuda.IsVisible = false;
                DelegadoDiseño = FuncionDiseño;
                DelegadoErrorNoControlado = FuncionErrorNoControlado;
                Contexto = ObtieneBD();
                PermisosConcedidos = ObtienePermisos();
                // Without query permission, setup stops before any control is collected. The catch
                // below closes the splash and rethrows the error.
                if (!PermisosConcedidos.Consultar)
                    throw new PKICOAS.TSException("Permiso de acceso a " + DescripcionRegistro + " Denegado", "PERMISO_DENEGADO");
                int Contador = 0;
                // Contador starts at 0 and is passed by reference through the recursive walk. The
                // walk fills ControlesTS, ObjetosContenedores and Lineas.
                ObtieneControlesTS(((DependencyObject)this.Content), ControlesTS, ObjetosContenedores, Lineas, ref Contador);
                _ContenedorTsAplicacion.contenido.Children.Add(this);
                ErroresValidacion = new ErroresValidacion(_ContenedorTsAplicacion.lpMensajes);
                // If DCPrincipal returns Cancelado, all remaining setup is skipped, including the
                // Loaded and key handlers, and only the splash is closed.
                Estado = DCPrincipal();
                if (Estado != Comun.EstadosAplicacion.Cancelado)
                {
                    EstableceDCSecundarios();
                    foreach (tsGridControl _Linea in Lineas)
                        tsGridControl.EstableceFilterPopupModePredeterminados(_Linea);
                    // Sorting by TabIndex here fixes the order that Enter follows in
                    // uc_PreviewKeyDown.
                    ObjetosSeleccionables = ObjetosSeleccionables.OrderBy(os => os.TabIndex).ToList();
                    this.Loaded += uc_Loaded;
                    this.PreviewKeyDown += uc_PreviewKeyDown;
                    // Layouts are restored only when a design function is set and at least one
                    // grid exists. Otherwise the design menu is hidden.
                    if (!(DelegadoDiseño is null) && Lineas.Count > 0)
                    {
                        try
                        {
                            byte[] bd = null;
                            // DiseñoOriginal is captured before any stored layout is applied, so
                            // it holds the layout as built.
                            DiseñoOriginal = _ContenedorTsAplicacion.ObtieneDiseñoActual();
                            string TextoDiseño = "";
                            bool Predeterminado = true;
                            // The key is the full type name of the control. A null result means
                            // nothing is stored, and the grids keep their built layout.
                            bd = DelegadoDiseño(Contexto, OperacionDiseñoEnum.getDiseñoRejilla, this.GetType().ToString(), ref TextoDiseño, ref Predeterminado, null);
                            if (!(bd is null))
                            {
                                // The stored bytes are decoded as UTF-16 text (Encoding.Unicode)
                                // before they are deserialized.
                                DiseñoRejillas DiseñosRejilla = (DiseñoRejillas)tsl5.Utilidades.deserializar(System.Text.Encoding.Unicode.GetString(bd), typeof(DiseñoRejillas));
                                int index = 0;
                                foreach (tsGridControl rejilla in Lineas)
                                {
                                    index += 1;
                                    // index counts every grid, named or not, so an unnamed grid
                                    // gets its 1-based position; the third grid becomes
                                    // "tsRejilla-3". Stored layouts match by name, so this
                                    // position must stay stable between saves and loads.
                                    if (rejilla.Name == "")
                                        rejilla.Name = "tsRejilla-" + index.ToString(); //Si el nombre del control es nulo intentamos encontrar alguna cadena :(
                                    try
                                    {
                                        // Each grid has its own try, so one bad layout does not
                                        // stop the others. When names are duplicated, the first
                                        // stored match is used. Errors go to
                                        // DelegadoErrorNoControlado if one is set and are dropped
                                        // otherwise.
                                        if (DiseñosRejilla.Rejillas.Any(r => r.Nombre == rejilla.Name))
                                        {
                                            DiseñoRejilla DiseñoRejilla = DiseñosRejilla.Rejillas.Where(r => r.Nombre == rejilla.Name).First();
                                            rejilla.RestoreLayoutFromStream(new System.IO.MemoryStream(DiseñoRejilla.Diseño));
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        if (!(DelegadoErrorNoControlado is null)) DelegadoErrorNoControlado.Invoke(this, ex);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            if (!(DelegadoErrorNoControlado is null)) DelegadoErrorNoControlado.Invoke(this, ex);
                        }
                    }
                    else
                    {
                        _ContenedorTsAplicacion.MenuDiseño.IsVisible = false;
                    }
                    // Uses the non-short-circuit |, so both comparisons are evaluated with the
                    // same result. With no index or no data, the save buttons are hidden, delete
                    // is hidden unless a selection grid exists, and refresh is disabled.
                    if (Estado == Comun.EstadosAplicacion.AplicacionSinIndice | Estado == Comun.EstadosAplicacion.SinDatos)
                    {
                        _ContenedorTsAplicacion.btGuardar.IsVisible = false;
                        _ContenedorTsAplicacion.btGuardarYBuscar.IsVisible = false;
                       
                        if (GridSeleccion is null) _ContenedorTsAplicacion.btEliminar.IsVisible = false;
                        HabilitarRefresco = false;
                    }
                    else
                    {
                        HabilitarRefresco = true;
                    }
                    // Cargado runs after the state-based button changes and before the visibility
                    // rules that follow it.
                    Cargado();
                    
                    
                    if (GridSeleccion is null) _ContenedorTsAplicacion.btSeleccionar.IsVisible = false;
                    // Search buttons are hidden in window mode and when no search control type is
                    // set.
                    if (Tipo_ucControlBusqueda is null || ModoVentana) { _ContenedorTsAplicacion.btGuardarYBuscar.IsVisible = false; _ContenedorTsAplicacion.btBuscar.IsVisible = false; }
                    if (!PermisosConcedidos.Exportar) _ContenedorTsAplicacion.btExportar.IsEnabled = false;
                }
                // The splash is closed on both the completed path and the cancelled path.
                if (DevExpress.Xpf.Core.DXSplashScreen.IsActive) DevExpress.Xpf.Core.DXSplashScreen.Close();
            }
            catch (Exception ex)
            {
                if (DevExpress.Xpf.Core.DXSplashScreen.IsActive) DevExpress.Xpf.Core.DXSplashScreen.Close();
                // The original exception is kept as InnerException.
                throw new Exception(ex.Message, ex);
            }
        }
        #endregion
        #region Funciones-Métodos para ventanas
        /// <summary>
        /// Does not run ConfiguraAplicacion. The wrapper is null unless setup has already run.
        /// </summary>
        public dxwGenerica ObtieneVentana()
        {
            dxwGenerica ventana = new dxwGenerica();
            ventana.Content = _ContenedorTsAplicacion;
            return ventana;
        }
        /// <summary>Busca una pestaña con el identificador idPestaña y la activa </summary>
        public static bool ActivaPestaña(DevExpress.Xpf.Docking.DocumentGroup Dg, String idPestaña)
        {
            // The first call from any instance sets the shared dock manager from this group. The
            // null guard subscribes Cerrando_Docitem only once.
            if (Comun.dm is null)
            {
                Comun.dm = DevExpress.Xpf.Docking.LayoutItemsHelper.GetDockLayoutManager(Dg);
                Comun.dm.DockItemClosing += Cerrando_Docitem;
            }

            // The cast needs every item's Tag to be a string or null. The query is deferred and is
            // enumerated again by each Count call.
            var ldockpanels = from p in Dg.Items
                              where ((String)p.Tag) == idPestaña
                              select p;

            if (ldockpanels.Count() > 0)
                Comun.dm.Activate(ldockpanels.ElementAtOrDefault(0));
            return ldockpanels.Count() > 0;
        }
        /// <summary>Muestra la interfaz de programa en un panel de pestañas</summary>
        /// <param name="DocumentGroup">Grupo de pestañas al que se le añadirá la nueva pestaña</param>
        /// <param name="FuncionAyuda">Función que se ejecutará al hacer click sobre el botón enseñar ayuda</param>
        /// <param name="FuncionDiseño">Función que se ejecutará al hacer click sobre el botón guardar diseño</param>
        /// <param name="FuncionErrorNoControlado">Función que se ejecutta cuando se produce un error inesperado</param>
        public void AbreAplicacionEnPestaña(DevExpress.Xpf.Docking.DocumentGroup DocumentGroup, Ayuda FuncionAyuda = null, Diseño FuncionDiseño = null, ErrorNoControlado FuncionErrorNoControlado = null, String OtrosParametros = "", DelegadoBloqueo FuncionBloqueo = null)
        {
            try
            {
                // Setup runs first. A tab is created only if the load was not cancelled.
                ConfiguraAplicacion(FuncionAyuda, FuncionDiseño, FuncionErrorNoControlado, OtrosParametros, FuncionBloqueo);
                if (Estado != Comun.EstadosAplicacion.Cancelado)
                {
                    if (DocumentGroup is null)
                    {
                        throw new Exception("DocumentGroup es nothing. Pila de llamadas: " + Environment.StackTrace);
                    }
                    GrupoDocumentos = DocumentGroup;
                    if (Comun.dm is null)
                    {
                        Comun.dm = DevExpress.Xpf.Docking.LayoutItemsHelper.GetDockLayoutManager(DocumentGroup);
                        Comun.dm.DockItemClosing += Cerrando_Docitem;
                    }
                    // If a tab is already tagged with this record id, that tab is activated
                    // instead of adding a duplicate, and this instance's wrapper is not shown.
                    // Tags are compared with Object.Equals, not as strings as in ActivaPestaña.
                    var ldockpanels = from p in GrupoDocumentos.Items where p.Tag != null && Object.Equals(p.Tag, idRegistroAplicacionActual) select p;
                    if (ldockpanels.Count() == 0)
                    {
                        docpanel = new DevExpress.Xpf.Docking.DocumentPanel();
                        // Cerrando_Docitem later uses this ContenedorUC and ContenedorTsAplicacion
                        // nesting to find the application.
                        docpanel.Content = new ContenedorUC { _Aplicacion = this, Content = _ContenedorTsAplicacion };
                        // Closing the tab removes the panel at once instead of hiding it.
                        docpanel.ClosingBehavior = DevExpress.Xpf.Docking.ClosingBehavior.ImmediatelyRemove;
                        if (Configuracion.MostrarBotonCerrarEnPestaña) GrupoDocumentos.ClosePageButtonShowMode = DevExpress.Xpf.Docking.ClosePageButtonShowMode.InAllTabPageHeaders;
                        GrupoDocumentos.Items.Add(docpanel);
                        Comun.dm.Activate(docpanel);
                        EstableceTitulo();
                        docpanel.Tag = idRegistroAplicacionActual;
                        // Validation is switched on at Background priority, after pending
                        // higher-priority work such as loading and binding.
                        this.Dispatcher.BeginInvoke(new Action(() => { ValidarControles = true; }), System.Windows.Threading.DispatcherPriority.Background, null);
                    }
                    else
                        Comun.dm.Activate(ldockpanels.ElementAtOrDefault(0));
                }
            }
            catch (Exception ex)
            {
                // Errors are reported and shown in a message box, not rethrown.
                if (!(DelegadoErrorNoControlado is null)) DelegadoErrorNoControlado(this, ex);
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error");
            }
        }

        /// <summary>
        /// Runs for every item closing in the shared dock manager. It acts only on document panels
        /// that host this wrapper, and if a lock was taken it calls the lock function with false to
        /// release it. The close is never cancelled, and errors are ignored so closing goes on.
        /// </summary>
        private static void Cerrando_Docitem(object sender, DevExpress.Xpf.Docking.Base.ItemCancelEventArgs e)
        {
            try
            {
                if (e.Item.GetType() == typeof(DevExpress.Xpf.Docking.DocumentPanel))
                {
                    var dp = (DevExpress.Xpf.Docking.DocumentPanel)e.Item;
                    if (dp.Content is ContenedorUC uc && uc.Content is ContenedorTsAplicacion t)
                    {
                        var ua = t._Aplicacion;
                        //Darle a desbloquear
                        if (!(ua.BloqueoActivo is null))
                            if (ua.BloqueoActivo.HaBloqueado)
                                ua._DelegadoBloqueo(ua, false);
                    }
                }
            }
            catch (Exception)
            {

            }
        }


        /// <summary>
        /// Abre la aplicación en una ventana genérica
        /// </summary>
        /// <param name="FuncionAyuda">Función que se ejecutará al hacer click sobre el botón de enseñar la ayuda</param>
        /// <param name="FuncionDiseño">Función que se ejecutará al hacer click sobre el botón guardar diseño</param>
        /// <param name="FuncionErrorNoControlado">Función que se ejecuta cuando se produce un error no controlado</param>
        /// <returns>Dado que la aplicación se planteó para trabajar como una pestaña se devolverá un objeto de tipo dxwGenerica, o null si la carga se cancela</returns>
        /// <remarks>Si se desea  mostrar el usercontrol en una ventana se utilizará el objeto zendaVex.WindowHelper  de la siguiente forma
        ///  dim ventana = aplicacion.AbreVentanaGenerica
        ///  WindowHelper.ShowDialog(ventana, New Point(10, 10))
        /// </remarks>
        public dxwGenerica AbreVentanaGenerica(Ayuda FuncionAyuda = null, Diseño FuncionDiseño = null, ErrorNoControlado FuncionErrorNoControlado = null, String OtrosParametros = "", DelegadoBloqueo FuncionBloqueo = null)
        {
            // Opens in window mode, which hides the search buttons; showing the returned window is
            // up to the caller. A cancelled setup gives no window, as in tab mode.
            ConfiguraAplicacion(FuncionAyuda, FuncionDiseño, FuncionErrorNoControlado, OtrosParametros, FuncionBloqueo, true);
            if (Estado == Comun.EstadosAplicacion.Cancelado) return null;
            // Unlike ObtieneVentana, this path also sets a normal window state and the title.
            dxwGenerica ventana = new dxwGenerica();
            ventana.WindowState = WindowState.Normal;
            ventana.Content = _ContenedorTsAplicacion;
            EstableceTitulo();
            // Validation is switched on later at Background priority, as in tab mode.
            this.Dispatcher.BeginInvoke(new Action(() => { ValidarControles = true; }), System.Windows.Threading.DispatcherPriority.Background, null);
            return ventana;
        }

        #endregion



        /// <summary>
        /// Attached during setup, so focus moves to the first control once the control is loaded.
        /// </summary>
        private void uc_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            EstableceFocoPrimerControl();
        }
    }

}
