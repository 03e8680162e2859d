#pragma warning disable CA1416

using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Editors;
using DevExpress.XtraEditors.DXErrorProvider;
using Microsoft.EntityFrameworkCore;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace zendaVex
{
    public abstract partial class tsAplicacion : tsUserControl
    {
        public delegate void OtrosParametrosEstablecidoEventHandler();

        public delegate void ContenedorTsAplicacionEstablecidoEventHandler();

        /// <summary>Locks (true) or releases (false) the screen's record; the answer says whether it was locked.</summary>
        public delegate tsl5.tsBloqueo DelegadoBloqueo(tsAplicacion sender, bool Bloquear);

        #region Eventos
        internal ImprimirPlantillaEventHandler ImprimirPlantillaEvent;
        internal TeclaFuncionPulsadaEventHandler TeclaFuncionPulsadaEvent;
        internal BotonNuevoPulsadoEventHandler BotonNuevoPulsadoEvent;
        internal EstadoCambiadoEventHandler EstadoCambiadoEvent;
        internal OtrosParametrosEstablecidoEventHandler OtrosParametrosEstablecidoEvent;
        internal ContenedorTsAplicacionEstablecidoEventHandler ContenedorTsAplicacionEstablecidoEvent;

        public event EstadoCambiadoEventHandler EstadoCambiado
        {
            add => EstadoCambiadoEvent += value;
            remove => EstadoCambiadoEvent -= value;
        }

        public event OtrosParametrosEstablecidoEventHandler OtrosParametrosEstablecido
        {
            add => OtrosParametrosEstablecidoEvent += value;
            remove => OtrosParametrosEstablecidoEvent -= value;
        }

        public event ContenedorTsAplicacionEstablecidoEventHandler ContenedorTsAplicacionEstablecido
        {
            add => ContenedorTsAplicacionEstablecidoEvent += value;
            remove => ContenedorTsAplicacionEstablecidoEvent -= value;
        }
        #endregion

        #region Campos
        private Comun.EstadosAplicacion _Estado;
        private tsl5.tsBloqueo _BloqueoActivo;
        private DelegadoBloqueo _DelegadoBloqueo;
        private Ayuda _DelegadoAyuda;
        private Diseño _DelegadoDiseño;
        private bool _ModoSuperUsuario;
        private ContenedorTsAplicacion _ContenedorTsAplicacion;
        private DbContext _Contexto;

        public DocumentPanel docpanel { get; private set; }
        public DocumentGroup GrupoDocumentos { get; private set; }
        public string OtrosParametros { get; private set; }
        internal ErrorNoControlado DelegadoErrorNoControlado;
        public Permisos PermisosConcedidos { get; private set; }
        internal List<tsLayoutItem> ControlesTS = new List<tsLayoutItem>();
        internal List<tsGridControl> Lineas = new List<tsGridControl>();
        internal List<object> ObjetosContenedores = new List<object>();
        internal List<ObjetoSeleccionable> ObjetosSeleccionables = new List<ObjetoSeleccionable>();
        public ErroresValidacion ErroresValidacion { get; private set; }
        internal DiseñoRejillas DiseñoOriginal;
        internal bool ValidarControles;
        public bool RefrescoSolicitado { get; set; }
        public bool HabilitarRefresco { get; set; }
        /// <summary>The field or grid that has the focus.</summary>
        protected object ObjetoActual;
        /// <summary>Set by a screen with a default button: Enter is then left to that button.</summary>
        protected bool TieneBotonDefecto;

        /// <summary>
        /// The screen's context. Whenever it is obtained, its saves refresh the other open screens.
        /// </summary>
        public DbContext Contexto
        {
            get => _Contexto;
            private set
            {
                if (_Contexto is object) _Contexto.SavedChanges -= Contexto_GuardandoCambios;
                _Contexto = value;
                if (_Contexto is object && Configuracion.ModoEventosContextoSavingChanges == ModoContextoSavingChangesEnum.SoloDespuesGuardar)
                    _Contexto.SavedChanges += Contexto_GuardandoCambios;
            }
        }
        #endregion

        #region Lo que da la pantalla derivada
        protected abstract DbContext ObtieneBD();
        protected abstract Permisos ObtienePermisos();
        /// <summary>Loads the record (a new one with FuerzaNuevo) and tells the state it leaves the screen in.</summary>
        protected abstract Comun.EstadosAplicacion EstableceDCPrincipal(bool BackGround, bool FuerzaNuevo, bool Refrescar);
        protected abstract void EstableceDataContextSecundarios(bool BackGround);
        public abstract string DescripcionRegistro { get; }
        public abstract string idRegistroAplicacionActual { get; }
        /// <summary>The search screen that F3 and the save buttons open; none hides them.</summary>
        protected Type Tipo_ucControlBusqueda;
        protected DevExpress.Xpf.Grid.GridControl GridSeleccion;
        protected object GridBusqueda;

        /// <summary>Runs once the screen is built.</summary>
        protected virtual void Cargado() { }
        #endregion

        /// <summary>
        /// Walks the content: each tsLayoutItem goes to ControlesTS and its field to
        /// ObjetosSeleccionables, each tsGridControl to Lineas, each other element with children to
        /// ObjetosContenedores. Items and grids are numbered with Contador as they are found; a grid
        /// that is an item's field takes the item's number and goes to Lineas too.
        /// </summary>
        private void ObtieneControlesTS(DependencyObject Objeto, List<tsLayoutItem> ControlesTS, List<object> ObjetosContenedores, List<tsGridControl> Lineas, ref int Contador)
        {
            switch (Objeto)
            {
                case null:
                    break;
                case tsLayoutItem Item:
                    Item.PropiedadesTS.NumeroObjeto = ++Contador;
                    ControlesTS.Add(Item);
                    if (Item.Content is tsGridControl RejillaDelItem)
                    {
                        RejillaDelItem.PropiedadesTS.NumeroObjeto = Contador;
                        Lineas.Add(RejillaDelItem);
                    }
                    if (Item.Content is Control Campo)
                        PreparaCampo(Item, Campo);
                    break;
                case tsGridControl Rejilla:
                    Rejilla.PropiedadesTS.NumeroObjeto = ++Contador;
                    Lineas.Add(Rejilla);
                    Rejilla.GotFocus += (s, e) => ObjetoActual = Rejilla;
                    break;
                default:
                    var Hijos = LogicalTreeHelper.GetChildren(Objeto).OfType<DependencyObject>().ToList();
                    if (Hijos.Count > 0)
                        ObjetosContenedores.Add(Objeto);
                    foreach (var Hijo in Hijos)
                        ObtieneControlesTS(Hijo, ControlesTS, ObjetosContenedores, Lineas, ref Contador);
                    break;
            }
        }

        private void PreparaCampo(tsLayoutItem Item, Control Campo)
        {
            ObjetosSeleccionables.Add(new ObjetoSeleccionable(Campo, Item.PropiedadesTS, Campo.TabIndex));
            Campo.GotFocus += (s, e) => ObjetoActual = Campo;
            if (Campo is BaseEdit Editor)
            {
                Editor.InvalidValueBehavior = Configuracion.ComportamientoValidacion;
                if (Editor is TextEdit Texto)
                    Texto.CharacterCasing = Item.PropiedadesTS.MayusculasMinusculas;
                Editor.EditValueChanged += (s, e) => ValidaCampo(Item, Editor);
            }
        }

        /// <summary>Once validation is on, an empty required field holds an error until it is filled.</summary>
        private void ValidaCampo(tsLayoutItem Item, BaseEdit Editor)
        {
            if (!ValidarControles)
                return;
            string Clave = "TSLI-" + Item.PropiedadesTS.NumeroObjeto.ToString() + ":";
            if (Item.PropiedadesTS.Obligatorio && string.IsNullOrEmpty(Convert.ToString(Editor.EditValue)))
                ErroresValidacion.AgregaError(new ErrorValidacion(Clave, Editor, "El campo " + (Item.Label ?? Item.PropiedadesTS.NombreCampo) + " es obligatorio", null, ErrorType.Critical), null);
            else
                ErroresValidacion.LimpiarErrores(Clave);
        }

        /// <summary>With false every field and grid becomes read-only and the record can no longer be saved or deleted.</summary>
        public void EstableceSoloLectura(bool Modificable)
        {
            foreach (var ctrl in ControlesTS)
                EstableceSoloLectura(ctrl.Content, !Modificable);
            foreach (var tsgc in Lineas)
                tsgc.EstableceSoloLectura(!Modificable);
            ContenedorTsAplicacion.btGuardar.IsEnabled &= Modificable;
            ContenedorTsAplicacion.btGuardarYBuscar.IsEnabled &= Modificable;
            ContenedorTsAplicacion.btEliminar.IsEnabled &= Modificable;
        }

        public void EstableceSoloLectura(object Control, bool SoloLectura)
        {
            switch (Control)
            {
                case BaseEdit Editor:
                    Editor.IsReadOnly = SoloLectura;
                    break;
                case tsGridControl Rejilla:
                    Rejilla.EstableceSoloLectura(SoloLectura);
                    break;
                case UIElement Elemento:
                    Elemento.IsEnabled = !SoloLectura;
                    break;
            }
        }

        /// <summary>The tab caption, or the window title, is the record's description.</summary>
        public void EstableceTitulo()
        {
            if (docpanel is object)
                docpanel.Caption = DescripcionRegistro;
            else if (_ContenedorTsAplicacion.Parent is Window Ventana)
                Ventana.Title = DescripcionRegistro;
        }

        public void EstableceFocoPrimerControl()
        {
            var Primero = ObjetosSeleccionables.FirstOrDefault(os => os.PropiedadesTS.UsualCorreccion);
            if (Primero?.Objeto is UIElement Campo)
                Campo.Focus();
        }
    }
}
