/*
 * Base for a record-editing screen inside a docking panel: it keeps the current state (showing,
 * editing, new or without index), and moving between states updates the status text, toolbar
 * buttons and the read-only state of fields and grids from the granted permissions and superuser
 * mode. Assigning Estado is the main path: it releases or takes a record lock through
 * _DelegadoBloqueo around CambiarEstado, raises EstadoCambiado and makes the screen read-only when
 * another user holds the record. RefrescaUC reloads the data for the current state and reapplies
 * the same rules. Errors are passed to DelegadoErrorNoControlado and shown in a message box. Event
 * subscriptions use lock-free compare-exchange loops, and saving on the context refreshes other
 * open screens.
 */
#pragma warning disable CA1416

using DevExpress.Xpf.Core;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Editors.Settings;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace zendaVex
{
    public abstract partial class tsAplicacion : UserControl
    {
        public delegate void ErrorNoControlado(tsAplicacion sender, System.Exception e);

        /// <summary>
        /// Handlers get the old and new state; RefrescaUC raises it with both set to
        /// ModificandoRegistro after a forced refresh.
        /// </summary>
        public delegate void EstadoCambiadoEventHandler(Comun.EstadosAplicacion EstadoAnterior, Comun.EstadosAplicacion EstadoNuevo);

        public delegate void ImprimirPlantillaEventHandler(string plantilla);

        public delegate void TeclaFuncionPulsadaEventHandler(object sender, KeyEventArgs e);

        public delegate void BotonNuevoPulsadoEventHandler();

        #region 'Ataches del dockPanel'
        /// <summary>
        /// Subscriptions use a compare-exchange loop instead of a lock. A combined delegate is
        /// built from a snapshot of the field and stored only if the field still holds that
        /// snapshot. Otherwise the loop retries with the value another thread wrote, so no
        /// concurrent add or remove is lost.
        /// </summary>
        public event ImprimirPlantillaEventHandler ImprimirPlantilla
        {
            add
            {
                var oldValue = ImprimirPlantillaEvent;
                ImprimirPlantillaEventHandler comparand;
                do
                {
                    comparand = oldValue;
                    var newValue = (ImprimirPlantillaEventHandler)Delegate.Combine(comparand, value);
                    // CompareExchange returns what the field held before the call. When this
                    // differs from comparand, another thread changed the list first and the loop
                    // builds again from that value.
                    oldValue = Interlocked.CompareExchange(ref ImprimirPlantillaEvent, newValue, comparand);
                }
                while (!ReferenceEquals(oldValue, comparand));
            }

            remove
            {
                var oldValue = ImprimirPlantillaEvent;
                ImprimirPlantillaEventHandler comparand;
                do
                {
                    comparand = oldValue;
                    // Delegate.Remove drops the last occurrence of value and returns the list
                    // unchanged when value is not subscribed. Removing the only handler leaves
                    // null.
                    var newValue = (ImprimirPlantillaEventHandler)Delegate.Remove(comparand, value);
                    oldValue = Interlocked.CompareExchange(ref ImprimirPlantillaEvent, newValue, comparand);
                }
                while (!ReferenceEquals(oldValue, comparand));
            }
        }

        /// <summary>
        /// Same compare-exchange pattern; LanzaTeclaFuncionPulsada raises this event.
        /// </summary>
        public event TeclaFuncionPulsadaEventHandler TeclaFuncionPulsada
        {
            add
            {
                var oldValue = TeclaFuncionPulsadaEvent;
                TeclaFuncionPulsadaEventHandler comparand;
                do
                {
                    comparand = oldValue;
                    var newValue = (TeclaFuncionPulsadaEventHandler)Delegate.Combine(comparand, value);
                    oldValue = Interlocked.CompareExchange(ref TeclaFuncionPulsadaEvent, newValue, comparand);
                }
                while (!ReferenceEquals(oldValue, comparand));
            }

            remove
            {
                var oldValue = TeclaFuncionPulsadaEvent;
                TeclaFuncionPulsadaEventHandler comparand;
                do
                {
                    comparand = oldValue;
                    var newValue = (TeclaFuncionPulsadaEventHandler)Delegate.Remove(comparand, value);
                    oldValue = Interlocked.CompareExchange(ref TeclaFuncionPulsadaEvent, newValue, comparand);
                }
                while (!ReferenceEquals(oldValue, comparand));
            }
        }

        /// <summary>
        /// Same compare-exchange pattern as the two events above.
        /// </summary>
        public event BotonNuevoPulsadoEventHandler BotonNuevoPulsado
        {
            add
            {
                var oldValue = BotonNuevoPulsadoEvent;
                BotonNuevoPulsadoEventHandler comparand;
                do
                {
                    comparand = oldValue;
                    var newValue = (BotonNuevoPulsadoEventHandler)Delegate.Combine(comparand, value);
                    oldValue = Interlocked.CompareExchange(ref BotonNuevoPulsadoEvent, newValue, comparand);
                }
                while (!ReferenceEquals(oldValue, comparand));
            }

            remove
            {
                var oldValue = BotonNuevoPulsadoEvent;
                BotonNuevoPulsadoEventHandler comparand;
                do
                {
                    comparand = oldValue;
                    var newValue = (BotonNuevoPulsadoEventHandler)Delegate.Remove(comparand, value);
                    oldValue = Interlocked.CompareExchange(ref BotonNuevoPulsadoEvent, newValue, comparand);
                }
                while (!ReferenceEquals(oldValue, comparand));
            }
        }
        #endregion

        #region 'Delegados de las propiedades para saber a que función llamar cuando se pulse un boton'
        public delegate void Ayuda(tsAplicacion sender);
        /// <summary>
        /// The ref parameters let the callee hand back a design text and a default flag along with
        /// the returned bytes.
        /// </summary>
        public delegate byte[] Diseño(Microsoft.EntityFrameworkCore.DbContext Contexto, OperacionDiseñoEnum Operacion, string Aplicacion, ref string TextoDiseño, ref bool Predeterminado, byte[] DiseñoAGuardar);

        /// <summary>
        /// Passed on unchanged when LanzaBuscarNuevoRegistro opens another screen, so the new
        /// instance gets the same help callback.
        /// </summary>
        internal Ayuda DelegadoAyuda
        {
            get => _DelegadoAyuda;

            set => _DelegadoAyuda = value;
        }

        /// <summary>
        /// Also passed on to screens opened by LanzaBuscarNuevoRegistro and
        /// LanzaGuardarYBuscarNuevoRegistro.
        /// </summary>
        internal Diseño DelegadoDiseño
        {
            get => _DelegadoDiseño;

            set => _DelegadoDiseño = value;
        }
        #endregion

        #region 'Bloqueo de Registros'
        /// <summary>
        /// Holds the result of _DelegadoBloqueo(this, true) from the last entry into edit mode. The
        /// Estado setter and RefrescaUC read HaBloqueado and Tipobloqueo from it to decide whether
        /// the screen must turn read-only.
        /// </summary>
        public tsl5.tsBloqueo BloqueoActivo
        {
            get => _BloqueoActivo;

            set => _BloqueoActivo = value;
        }
        #endregion

        public Comun.EstadosAplicacion Estado
        {
            get
            {
                return _Estado;
            }

            // Example: going from MostrandoRegistro to ModificandoRegistro releases nothing.
            // CambiarEstado returns true, the value is stored, the event fires and a lock is
            // requested. Assigning the current value again makes CambiarEstado return false, so
            // nothing is stored, raised or locked.
            set
            {
                Comun.EstadosAplicacion Estadoanterior = _Estado;
                // Leaving edit mode releases the lock taken on entry, unless the move is to Nuevo.
                // Staying in edit mode keeps the lock. The release happens before CambiarEstado,
                // so it runs even when the change is refused.
                if (Estadoanterior == Comun.EstadosAplicacion.ModificandoRegistro & value != Comun.EstadosAplicacion.Nuevo & value != Comun.EstadosAplicacion.ModificandoRegistro)
                {
                    // The release is sent only when the lock object reports that this screen
                    // actually took the lock.
                    if (BloqueoActivo is object && BloqueoActivo.HaBloqueado)
                        _DelegadoBloqueo.Invoke(this, false);
                }

                // _Estado changes only when CambiarEstado accepts. It refuses in design mode, when
                // the old and new states are the same, and when it throws.
                if (CambiarEstado(Estadoanterior, value))
                {
                    _Estado = value;
                    // ?.Invoke reads the delegate once, so a handler removed on another thread
                    // between the check and the call cannot null it out.
                    EstadoCambiadoEvent?.Invoke(Estadoanterior, _Estado);
                    // The lock is requested only after the new state is stored and listeners are
                    // told, and its result replaces BloqueoActivo.
                    if (value == Comun.EstadosAplicacion.ModificandoRegistro & _DelegadoBloqueo is object)
                        BloqueoActivo = _DelegadoBloqueo.Invoke(this, true);   // si no quieres bloqueos basta con que en la derivada de tsAplicación se ponga DelegadoBloqueo=Nothing o sea que no habrá tsBloqueo
                    // This check runs after every accepted change with whatever BloqueoActivo
                    // holds, because the setter never clears it.
                    if (BloqueoActivo is object)
                    {
                        if (BloqueoActivo.HaBloqueado == false && BloqueoActivo.Tipobloqueo == tsl5.tsBloqueo.TipoBloqueoEnum.Lectura)   // si no ha sido imposible bloquear el registro lo establece como Readonly
                        {
                            EstableceSoloLectura(false);
                            // The splash screen is closed first so the warning is not shown while
                            // it is still open.
                            if (DXSplashScreen.IsActive == true)
                                DXSplashScreen.Close();
                            DXMessageBox.Show("El registro está abierto por el usuario " + BloqueoActivo.Usuario + " por lo que no podrá modificarlo", "Atención");
                        }
                    }
                    // The panel's Tag carries the current record id. RefrescaAplicaciones reads it
                    // back to tell other screens which record changed.
                    if (docpanel is object)
                        docpanel.Tag = idRegistroAplicacionActual;
                }
            }
        }

        /// <summary>
        /// Returns true when the states differ or FuerzaCambio is set, outside design mode and
        /// without an exception. Only ModificandoRegistro, MostrandoRegistro and Nuevo change the
        /// UI; any other target is accepted with no UI change.
        /// </summary>
        public bool CambiarEstado(Comun.EstadosAplicacion EstadoAnterior, Comun.EstadosAplicacion EstadoNuevo, bool FuerzaCambio = false)
        {
            bool CambiarEstadoRet = false;
            if (!DesignerProperties.GetIsInDesignMode(this)) // aqui no dejan entrar en el modo diseño. sea como sea no conseguimos que se asigne un valor en el problemas de idregistrroActual en ese momento
            {
                try
                {
                    // Both operands are always evaluated. Forcing with equal states, as RefrescaUC
                    // does, reapplies the rules without a real change.
                    if (EstadoAnterior != EstadoNuevo | FuerzaCambio)
                    {
                        CambiarEstadoRet = true;
                        switch (EstadoNuevo)
                        {
                            case Comun.EstadosAplicacion.ModificandoRegistro:
                            case Comun.EstadosAplicacion.MostrandoRegistro:
                                {
                                    if (EstadoNuevo == Comun.EstadosAplicacion.ModificandoRegistro)
                                        ContenedorTsAplicacion.siEstado.Content = "Operación Actual: Modificando " + DescripcionRegistro;
                                    else
                                    {
                                        ContenedorTsAplicacion.siEstado.Content = "Operación Actual: Mostrando " + DescripcionRegistro;
                                    }

                                    // The assignment below overrides this one, so Nuevo ends up
                                    // enabled by the Nuevos permission or superuser mode.
                                    ContenedorTsAplicacion.btNuevo.IsEnabled = false;
                                    // Saving an existing record needs the Modificar permission
                                    // unless superuser mode is on.
                                    ContenedorTsAplicacion.btGuardar.IsEnabled = PermisosConcedidos.Modificar || ModoSuperUsuario;
                                    ContenedorTsAplicacion.btGuardarYBuscar.IsEnabled = PermisosConcedidos.Modificar || ModoSuperUsuario;
                                    ContenedorTsAplicacion.btEliminar.IsEnabled = PermisosConcedidos.Eliminar || ModoSuperUsuario;
                                    ContenedorTsAplicacion.btNuevo.IsEnabled = PermisosConcedidos.Nuevos || ModoSuperUsuario;
                                    ContenedorTsAplicacion.btActualizar.IsEnabled = true;
                                    // For an existing record, a field is read-only when it is
                                    // NoModificable or only ModificableEnNuevos; superuser mode is
                                    // not consulted here. A failure on one control is swallowed so
                                    // the rest are still processed.
                                    foreach (tsLayoutItem ctrl in ControlesTS)
                                    {
                                        try
                                        {
                                            EstableceSoloLectura(ctrl.Content, ctrl.PropiedadesTS.Modificable == TiposModificacion.NoModificable || ctrl.PropiedadesTS.Modificable == TiposModificacion.ModificableEnNuevos);
                                        }
                                        catch (Exception ex)
                                        {
                                        }
                                    }

                                    foreach (var tsgc in Lineas)
                                    {
                                        // Superuser mode never forces read-only. Otherwise a grid
                                        // is read-only unless it is NoModificable or
                                        // ModificableEnExistentes.
                                        bool tsgc_soloLectura = ModoSuperUsuario == false && tsgc.PropiedadesTS.Modificable != TiposModificacion.NoModificable && tsgc.PropiedadesTS.Modificable != TiposModificacion.ModificableEnExistentes;
                                        // A grid that is not forced read-only gets its own default
                                        // read-only settings back rather than being made fully
                                        // editable.
                                        if (tsgc_soloLectura)
                                            tsgc.EstableceSoloLectura(true);
                                        else
                                            tsgc.ReEstableceValoresDefectoSoloLectura();
                                        if (tsgc.ContextMenu is object)
                                        {
                                            // The delete entry is found by a Tag equal to
                                            // "MI_ELIMINA". Each menu item must be a MenuItem, or
                                            // Cast throws; the outer catch then reports it and
                                            // returns false with the earlier UI changes already
                                            // applied.
                                            var MiEliminar = tsgc.ContextMenu.Items.Cast<MenuItem>().Where(m => Operators.ConditionalCompareObjectEqual(m.Tag, "MI_ELIMINA", false));
                                            // Only the first matching item is switched, and it is
                                            // enabled exactly when the grid is editable.
                                            if (MiEliminar.Count() > 0)
                                                MiEliminar.First().IsEnabled = !tsgc_soloLectura;
                                        }
                                    }

                                    break;
                                }
                            // In a new record Save is always available and Delete is not. Nuevo
                            // follows only the Nuevos permission, without the superuser override
                            // used above.
                            case Comun.EstadosAplicacion.Nuevo:
                                {
                                    ContenedorTsAplicacion.siEstado.Content = "Operacion Actual: Añadiendo " + DescripcionRegistro;
                                    ContenedorTsAplicacion.btNuevo.IsEnabled = PermisosConcedidos.Nuevos;
                                    ContenedorTsAplicacion.btGuardar.IsEnabled = true;
                                    ContenedorTsAplicacion.btGuardarYBuscar.IsEnabled = true;
                                    ContenedorTsAplicacion.btEliminar.IsEnabled = false;
                                    ContenedorTsAplicacion.btActualizar.IsEnabled = true;
                                    foreach (var ctrl in ControlesTS)
                                    {
                                        try
                                        {
                                            // Outside superuser mode the field is read-only when it
                                            // is NoModificable or ModificableEnExistentes.
                                            EstableceSoloLectura(ctrl.Content, ModoSuperUsuario == false && (ctrl.PropiedadesTS.Modificable == TiposModificacion.NoModificable || ctrl.PropiedadesTS.Modificable == TiposModificacion.ModificableEnExistentes));
                                        }
                                        catch (Exception ex)
                                        {
                                        }
                                    }

                                    foreach (var tsgc in Lineas)
                                    {
                                        // Outside superuser mode a grid is read-only here unless
                                        // it is NoModificable or ModificableEnNuevos.
                                        bool tsgc_soloLectura = ModoSuperUsuario == false && tsgc.PropiedadesTS.Modificable != TiposModificacion.NoModificable && tsgc.PropiedadesTS.Modificable != TiposModificacion.ModificableEnNuevos;
                                        if (tsgc_soloLectura)
                                            tsgc.EstableceSoloLectura(true);
                                        else
                                            tsgc.ReEstableceValoresDefectoSoloLectura();
                                        if (tsgc.ContextMenu is object)
                                        {
                                            var MiEliminar = tsgc.ContextMenu.Items.Cast<MenuItem>().Where(m => Operators.ConditionalCompareObjectEqual(m.Tag, "MI_ELIMINA", false));
                                            if (MiEliminar.Count() > 0)
                                                MiEliminar.First().IsEnabled = !tsgc_soloLectura;
                                        }
                                    }

                                    break;
                                }
                        }
                    }
                    else
                    {
                        // With equal states and no force the call is refused, so the Estado setter
                        // stores nothing and raises no event.
                        CambiarEstadoRet = false;
                    }
                }
                catch (Exception ex)
                {
                    // Any UI changes made before the exception stay in place while the change is
                    // reported as refused.
                    Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, "en cambiarestado");
                    CambiarEstadoRet = false;
                }
            }
            else
            {
                // In the designer every change is refused, so no state is ever stored there.
                CambiarEstadoRet = false; // aqui no dejan entrar en el modo diseño. sea como sea no conseguimos que se asigne un valor en el problemas de idregistrroActual en ese momento
            }

            return CambiarEstadoRet;
        }

        /// <summary>
        /// Only ModificandoRegistro, Nuevo and AplicacionSinIndice do any work; other states leave
        /// the screen as it is. RefrescoSolicitado is cleared in every case, including after an
        /// error.
        /// </summary>
        public void RefrescaUC(bool ForzarCambioEstado = false, bool Background = false)
        {
            try
            {
                switch (Estado)
                {
                    case Comun.EstadosAplicacion.ModificandoRegistro:
                        {
                            // A new context from ObtieneBD replaces Contexto before DCPrincipal
                            // reloads with Refrescar set.
                            Contexto = ObtieneBD();
                            DCPrincipal(Background, FuerzaNuevo: false, Refrescar: true);
                            // The same-state change is forced so the read-only rules are reapplied
                            // after the reload. This happens either on request or when the record
                            // is still held by someone else; then, as in the Estado setter, the
                            // screen is made read-only again after the forced change.
                            bool BloqueadoPorOtro = BloqueoActivo is object && BloqueoActivo.HaBloqueado == false && BloqueoActivo.Tipobloqueo == tsl5.tsBloqueo.TipoBloqueoEnum.Lectura;
                            if (ForzarCambioEstado || BloqueadoPorOtro) // si no ha sido imposible bloquear el registro lo establece como Readonly
                            {
                                // CambiarEstado is called directly rather than through Estado, so
                                // no lock is released or requested and EstadoCambiado is not
                                // raised here.
                                CambiarEstado(Comun.EstadosAplicacion.ModificandoRegistro, Comun.EstadosAplicacion.ModificandoRegistro, true);
                                if (BloqueadoPorOtro)
                                    EstableceSoloLectura(false);
                                if (ForzarCambioEstado)
                                {
                                    // Listeners are notified only when the caller asked for the
                                    // forced change, not when it came from the lock.
                                    EstadoCambiadoEvent?.Invoke(Comun.EstadosAplicacion.ModificandoRegistro, Comun.EstadosAplicacion.ModificandoRegistro);
                                }
                            }

                            // Secondary data contexts are loaded after the main one in both edit
                            // and new states.
                            EstableceDataContextSecundarios(Background);
                            break;
                        }

                    // A new record keeps its current context and main data; only the secondary
                    // data is reloaded.
                    case Comun.EstadosAplicacion.Nuevo:
                        {
                            EstableceDataContextSecundarios(Background);
                            break;
                        }

                    // Without an index the main data is reloaded from a fresh context, but
                    // secondary data and UI rules are left alone.
                    case Comun.EstadosAplicacion.AplicacionSinIndice:
                        {
                            Contexto = ObtieneBD();
                            DCPrincipal(Background, FuerzaNuevo: false, Refrescar: true);
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                if (DelegadoErrorNoControlado is object)
                    DelegadoErrorNoControlado.Invoke(this, ex);
                DXMessageBox.Show(ex.Message, "Error");
            }
            finally
            {
                RefrescoSolicitado = false;
            }
        }

        /// <summary>
        /// Reports the failure through the error callback, then rethrows it wrapped with the same
        /// message. When called from RefrescaUC, the callback therefore fires again there for the
        /// wrapper.
        /// </summary>
        internal Comun.EstadosAplicacion DCPrincipal(bool BackGround = false, bool FuerzaNuevo = false, bool Refrescar = false)
        {
            try
            {
                return EstableceDCPrincipal(BackGround, FuerzaNuevo, Refrescar);
            }
            catch (Exception ex)
            {
                if (DelegadoErrorNoControlado is object)
                    DelegadoErrorNoControlado.Invoke(this, ex);
                throw new Exception(ex.Message, ex);
            }
        }

        public ContenedorTsAplicacion ContenedorTsAplicacion
        {
            get
            {
                return _ContenedorTsAplicacion;
            }
        }

        public bool ModoSuperUsuario
        {
            get => _ModoSuperUsuario;

            set => _ModoSuperUsuario = value;
        }

        /// <summary>
        /// Error keys follow "TSGC-&lt;NumeroObjeto&gt;:&lt;RowHandle&gt;:&lt;column key&gt;". For
        /// example, object 3, row 5 and key Precio give "TSGC-3:5:Precio". The row key is cleared
        /// first, then each message is added and appended with a CRLF. An empty table sets an empty
        /// row error.
        /// </summary>
        public void AgregaErroresTSGC(tsGridControl tsgc, Hashtable MensajesError, DevExpress.Xpf.Grid.GridRowValidationEventArgs e)
        {
            ErroresValidacion.LimpiarErrores("TSGC-" + tsgc.PropiedadesTS.NumeroObjeto.ToString() + ":" + e.RowHandle.ToString());
            string MensajesErrorColumnas = "";
            foreach (DictionaryEntry ms in MensajesError)
            {
                ErroresValidacion.AgregaError(new ErrorValidacion("TSGC-" + tsgc.PropiedadesTS.NumeroObjeto.ToString() + ":" + e.RowHandle.ToString() + ":" + ms.Key, tsgc, ms.Value, null, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical), e);
                MensajesErrorColumnas += ms.Value + "\r\n";
            }

            e.SetError(MensajesErrorColumnas);
        }

        internal void LanzaBuscarNuevoRegistro(bool CerrarPanel)
        {
            // Tipo_ucControlBusqueda must be a tsAplicacion type with a public parameterless
            // constructor, or the creation or cast throws.
            var ucControlBusqueda = (tsAplicacion)Activator.CreateInstance(Tipo_ucControlBusqueda);
            // The new screen opens in the same document group with the same callbacks and
            // parameters before this panel is removed.
            ucControlBusqueda.AbreAplicacionEnPestaña(GrupoDocumentos, DelegadoAyuda, DelegadoDiseño, DelegadoErrorNoControlado, OtrosParametros);
            if (CerrarPanel)
                Comun.dm.DockController.RemovePanel(docpanel);
        }

        internal void LanzaGuardarYBuscarNuevoRegistro()
        {
            // Same as LanzaBuscarNuevoRegistro with CerrarPanel false: this screen stays open.
            var ucControlBusqueda = (tsAplicacion)Activator.CreateInstance(Tipo_ucControlBusqueda);
            ucControlBusqueda.AbreAplicacionEnPestaña(GrupoDocumentos, DelegadoAyuda, DelegadoDiseño, DelegadoErrorNoControlado, OtrosParametros);
        }

        private void EstableceDCSecundarios(bool BackGround = false)
        {
            try
            {
                try
                {
                    // The container is disabled while loading, and the finally re-enables it even
                    // when loading or the visibility checks fail.
                    ContenedorTsAplicacion.IsEnabled = false;
                    EstableceDataContextSecundarios(BackGround);
                    // Visible only when ItemsSource is set, its late-bound Count is not 0 and
                    // Impresion is granted. For example, a two-item list with Impresion shows it,
                    // and a null source hides it. A source without Count throws into the catch
                    // below.
                    ContenedorTsAplicacion.bePlantilla.IsVisible = !(!(ContenedorTsAplicacion.cbPlantillaAImprimir.ItemsSource is object) || Conversions.ToBoolean(Operators.CompareObjectEqual(NewLateBinding.LateGet(ContenedorTsAplicacion.cbPlantillaAImprimir.ItemsSource, null, "Count", new object[] { }, null, null, null), 0, false)) || !PermisosConcedidos.Impresion);
                    ContenedorTsAplicacion.btImprimirPlantilla.IsVisible = !(!(ContenedorTsAplicacion.cbPlantillaAImprimir.ItemsSource is object) || Conversions.ToBoolean(Operators.CompareObjectEqual(NewLateBinding.LateGet(ContenedorTsAplicacion.cbPlantillaAImprimir.ItemsSource, null, "Count", new object[] { }, null, null, null), 0, false)) || !PermisosConcedidos.Impresion);
                    // Actions ignore permissions and depend only on the list having items.
                    ContenedorTsAplicacion.beAcciones.IsVisible = !(!(ContenedorTsAplicacion.cbAcciones.ItemsSource is object) || Conversions.ToBoolean(Operators.CompareObjectEqual(NewLateBinding.LateGet(ContenedorTsAplicacion.cbAcciones.ItemsSource, null, "Count", new object[] { }, null, null, null), 0, false)));
                    ContenedorTsAplicacion.btAcciones.IsVisible = !(!(ContenedorTsAplicacion.cbAcciones.ItemsSource is object) || Conversions.ToBoolean(Operators.CompareObjectEqual(NewLateBinding.LateGet(ContenedorTsAplicacion.cbAcciones.ItemsSource, null, "Count", new object[] { }, null, null, null), 0, false)));
                }
                catch (Exception ex2)
                {
                    if (DelegadoErrorNoControlado is object)
                        DelegadoErrorNoControlado.Invoke(this, ex2);
                    DXMessageBox.Show(ex2.Message, "Error");
                }
            }
            finally
            {
                ContenedorTsAplicacion.IsEnabled = true;
            }
        }

        internal void LanzaTeclaFuncionPulsada(object sender, KeyEventArgs e)
        {
            // With no subscribers the key press is ignored.
            TeclaFuncionPulsadaEvent?.Invoke(sender, e);
        }

        /// <summary>
        /// Each save on the context makes the other open screens refresh.
        /// </summary>
        private void Contexto_GuardandoCambios(object sender, EventArgs e)
        {
            RefrescaAplicaciones();
        }

        public void RefrescaAplicaciones()
        {
            // Nothing happens before the screen is placed in a document group. After that docpanel
            // must exist, because its Tag gives the record id sent with the group's parent and the
            // search type.
            if (GrupoDocumentos is object)
                Comun.RefrescaAplicaciones(GrupoDocumentos.Parent, null, Conversions.ToString(docpanel.Tag), Tipo_ucControlBusqueda);
        }
    }
}
