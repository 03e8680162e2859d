/*
 * Handles the toolbar, keys and status area around one screen, forwarding each action to the
 * tsAplicacion held in _Aplicacion. Saving goes through Guardar, which refuses while validation
 * errors are held and reports failures through Informa. Grid layouts are captured by
 * ObtieneDiseñoActual, serialized as XML, sent as Unicode bytes to the screen's layout delegate,
 * and can be reset from DiseñoOriginal. Function keys outside TeclasDeLaPantalla reach the screen.
 * IniciaAnimacionBlink flashes a notice in the status item with a timer.
 */
#pragma warning disable CA1416

using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using System.Xml.Serialization;

namespace zendaVex
{
    /// <summary>The frame and toolbar around a screen.</summary>
    public partial class ContenedorTsAplicacion : UserControl
    {
        // The keys the screen itself handles in its PreviewKeyDown.
        private static readonly Key[] TeclasDeLaPantalla = { Key.F1, Key.F2, Key.F3, Key.F4, Key.F5, Key.F7, Key.F8 };

        internal readonly tsAplicacion _Aplicacion;

        public ContenedorTsAplicacion(tsAplicacion Aplicacion)
        {
            InitializeComponent();
            _Aplicacion = Aplicacion;
        }

        private void Informa(Exception ex)
        {
            // The error delegate runs before the message box; with no delegate, only the box is
            // shown.
            _Aplicacion.DelegadoErrorNoControlado?.Invoke(_Aplicacion, ex);
            DXMessageBox.Show(ex.Message, "Error");
        }

        /// <summary>Saves the screen's context unless it holds validation errors; true when saved.</summary>
        private bool Guardar()
        {
            if (_Aplicacion.ErroresValidacion.HayErrores)
            {
                DXMessageBox.Show("Corrija los errores antes de guardar", "Atención");
                return false;
            }
            try
            {
                _Aplicacion.Contexto.SaveChanges();
                // A successful save leaves the screen in ModificandoRegistro whatever state it was
                // in; the value is assigned only when it differs.
                if (_Aplicacion.Estado != Comun.EstadosAplicacion.ModificandoRegistro)
                    _Aplicacion.Estado = Comun.EstadosAplicacion.ModificandoRegistro;
                return true;
            }
            catch (Exception ex)
            {
                Informa(ex);
                return false;
            }
        }

        internal void btGuardar_ItemClick(object sender, ItemClickEventArgs e)
        {
            // btBuscar is hidden where there is no search screen to open.
            if (Guardar() && Configuracion.ComportamientoGuardar == ComportamientoGuardarEnum.GUARDAR_CERRAR_BUSCAR && btBuscar.IsVisible)
                _Aplicacion.LanzaBuscarNuevoRegistro(true);
        }

        internal void btGuardarYBuscar_ItemClick(object sender, ItemClickEventArgs e)
        {
            // Unlike btGuardar, this ignores ComportamientoGuardar and whether btBuscar is
            // visible.
            if (Guardar())
                _Aplicacion.LanzaGuardarYBuscarNuevoRegistro();
        }

        internal void btBuscar_ItemClick(object sender, ItemClickEventArgs e)
        {
            _Aplicacion.LanzaBuscarNuevoRegistro(false);
        }

        internal void Nuevo(object sender, ItemClickEventArgs e)
        {
            // The event is raised before the record is loaded, and still fires if the load then
            // throws.
            _Aplicacion.BotonNuevoPulsadoEvent?.Invoke();
            try
            {
                _Aplicacion.Estado = _Aplicacion.DCPrincipal(FuerzaNuevo: true);
                _Aplicacion.EstableceTitulo();
            }
            catch (Exception ex)
            {
                // Failures here are only shown in the box, without reaching
                // DelegadoErrorNoControlado as Informa does.
                DXMessageBox.Show(ex.Message, "Error");
            }
        }

        internal void btActualizar_ItemClick(object sender, ItemClickEventArgs e)
        {
            _Aplicacion.RefrescaUC();
        }

        internal void btImprimirPlantilla_ItemClick(object sender, ItemClickEventArgs e)
        {
            // A null EditValue becomes an empty string through Convert.ToString.
            _Aplicacion.ImprimirPlantillaEvent?.Invoke(Convert.ToString(bePlantilla.EditValue));
        }

        private void btAyuda_ItemClick(object sender, ItemClickEventArgs e)
        {
            _Aplicacion.DelegadoAyuda?.Invoke(_Aplicacion);
        }

        /// <summary>Saves the grids' current layouts as the screen's layout.</summary>
        private void GuardarDiseño_ItemClick(object sender, ItemClickEventArgs e)
        {
            try
            {
                var Escritor = new StringWriter();
                // The XML text is later turned into UTF-16 bytes, the same encoding
                // ConfiguraAplicacion decodes when it loads layouts.
                new XmlSerializer(typeof(DiseñoRejillas)).Serialize(Escritor, ObtieneDiseñoActual());
                // TextoDiseño and Predeterminado are by-ref arguments the delegate requires; their
                // values after the call are not read.
                string TextoDiseño = "";
                bool Predeterminado = true;
                // The layout is stored under the screen's full type name, the same key used when
                // loading.
                _Aplicacion.DelegadoDiseño(_Aplicacion.Contexto, OperacionDiseñoEnum.setDiseñoRejilla, _Aplicacion.GetType().ToString(), ref TextoDiseño, ref Predeterminado, Encoding.Unicode.GetBytes(Escritor.ToString()));
            }
            catch (Exception ex)
            {
                Informa(ex);
            }
        }

        /// <summary>Gives each grid back the layout it had before any saved one was applied.</summary>
        private void RestaurarDiseño_ItemClick(object sender, ItemClickEventArgs e)
        {
            var Originales = _Aplicacion.DiseñoOriginal.Rejillas;
            // Stops at the shorter list and pairs by position, so with 3 grids and 2 saved
            // originals only the first two are restored.
            for (int i = 0; i < _Aplicacion.Lineas.Count && i < Originales.Count; i++)
                _Aplicacion.Lineas[i].RestoreLayoutFromStream(new MemoryStream(Originales[i].Diseño));
        }

        /// <summary>The layouts of the screen's grids, in the order of its Lineas; an unnamed grid
        /// is named as ConfiguraAplicacion names it, so that its saved layout is found.</summary>
        public DiseñoRejillas ObtieneDiseñoActual()
        {
            var Diseños = new DiseñoRejillas();
            for (int i = 0; i < _Aplicacion.Lineas.Count; i++)
            {
                var Rejilla = _Aplicacion.Lineas[i];
                // The name stays on the grid, so for example an unnamed second grid is saved and
                // later found as "tsRejilla-2".
                if (Rejilla.Name == "")
                    Rejilla.Name = "tsRejilla-" + (i + 1);
                var Flujo = new MemoryStream();
                Rejilla.SaveLayoutToStream(Flujo);
                // ToArray copies every byte written, whatever the stream's position.
                Diseños.Rejillas.Add(new DiseñoRejilla { Nombre = Rejilla.Name, Diseño = Flujo.ToArray() });
            }
            return Diseños;
        }

        /// <summary>Function keys that the screen does not handle reach its TeclaFuncionPulsada; F10 comes as Key.System, in SystemKey.</summary>
        private void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            // For example, F10 arrives as Key.System with SystemKey F10, which is in the F1–F24
            // range and not in the list, so it is forwarded.
            var Tecla = e.Key == Key.System ? e.SystemKey : e.Key;
            if (!e.Handled && Tecla >= Key.F1 && Tecla <= Key.F24 && !TeclasDeLaPantalla.Contains(Tecla))
                _Aplicacion.LanzaTeclaFuncionPulsada(sender, e);
        }

        /// <summary>Shows Texto blinking in the status item five times, over whatever the item shows meanwhile.</summary>
        public void IniciaAnimacionBlink(string Texto, Color Color)
        {
            var Aviso = new TextBlock { Text = Texto, Foreground = new SolidColorBrush(Color) };
            // Anterior is captured per call, so overlapping blinks each keep their own previous
            // content.
            object Anterior = null;
            int Pasos = 0;
            var Reloj = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(500) };
            Reloj.Tick += (s, e) =>
            {
                // This is a reference check; if something else replaced the content mid-blink, the
                // next tick stores that as Anterior and shows the notice over it.
                if (siEstado.Content == Aviso)
                    siEstado.Content = Anterior;
                else
                {
                    Anterior = siEstado.Content;
                    siEstado.Content = Aviso;
                }
                // Odd ticks show the notice and even ticks restore. At 500 ms, 10 ticks take five
                // seconds, and the last tick leaves Anterior in place.
                if (++Pasos == 10)
                    Reloj.Stop();
            };
            Reloj.Start();
        }
    }
}
