#pragma warning disable CA1416

using DevExpress.Xpf.Core;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Grid;
using DevExpress.XtraEditors.DXErrorProvider;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace zendaVex
{
    public enum OperacionDiseñoEnum
    {
        getDiseñoRejilla,
        setDiseñoRejilla
    }

    /// <summary>The saved layouts of a screen's grids, as XML.</summary>
    public class DiseñoRejillas
    {
        public List<DiseñoRejilla> Rejillas { get; set; } = new List<DiseñoRejilla>();
    }

    public class DiseñoRejilla
    {
        public string Nombre { get; set; }
        public byte[] Diseño { get; set; }
    }

    /// <summary>A field that Enter can move to, in TabIndex order.</summary>
    public class ObjetoSeleccionable
    {
        public ObjetoSeleccionable(object Objeto, PropiedadesTS PropiedadesTS, int TabIndex)
        {
            this.Objeto = Objeto;
            this.PropiedadesTS = PropiedadesTS;
            this.TabIndex = TabIndex;
        }

        public object Objeto { get; }
        public PropiedadesTS PropiedadesTS { get; }
        public int TabIndex { get; }
    }

    /// <summary>A layout item whose field follows the project's settings.</summary>
    public class tsLayoutItem : DevExpress.Xpf.LayoutControl.LayoutItem
    {
        public PropiedadesTS PropiedadesTS { get; set; } = new PropiedadesTS();
    }

    /// <summary>The window a screen opens in when it is not in a tab.</summary>
    public class dxwGenerica : DXWindow { }

    /// <summary>The loading splash: shows the state text it is given.</summary>
    public class SplashScreenJalberen : Window
    {
        public SplashScreenJalberen()
        {
            var Texto = new TextBlock { Margin = new Thickness(20) };
            Texto.SetBinding(TextBlock.TextProperty, new Binding());
            Content = Texto;
            WindowStyle = WindowStyle.None;
            SizeToContent = SizeToContent.WidthAndHeight;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
        }
    }

    public class ErrorValidacion
    {
        public ErrorValidacion(string Clave, object Objeto, object Mensaje, object Campo, ErrorType Tipo)
        {
            this.Clave = Clave;
            this.Objeto = Objeto;
            this.Mensaje = Mensaje;
            this.Campo = Campo;
            this.Tipo = Tipo;
        }

        public string Clave { get; }
        public object Objeto { get; }
        public object Mensaje { get; }
        public object Campo { get; }
        public ErrorType Tipo { get; }
    }

    /// <summary>The screen's validation errors, by key, shown in the messages panel while any is held.</summary>
    public class ErroresValidacion
    {
        private readonly LayoutPanel Panel;

        public ErroresValidacion(LayoutPanel Panel)
        {
            this.Panel = Panel;
            Muestra();
        }

        public List<ErrorValidacion> Errores { get; } = new List<ErrorValidacion>();

        public bool HayErrores => Errores.Count > 0;

        /// <summary>Drops every error whose key is Prefijo or starts with Prefijo and ":", so "TSGC-3:1" keeps "TSGC-3:12:Nombre".</summary>
        public void LimpiarErrores(string Prefijo)
        {
            Errores.RemoveAll(x => x.Clave == Prefijo || x.Clave.StartsWith(Prefijo + ":"));
            Muestra();
        }

        /// <summary>Adds the error in place of one with the same key; a grid row that raised it becomes invalid.</summary>
        public void AgregaError(ErrorValidacion Error, object e)
        {
            Errores.RemoveAll(x => x.Clave == Error.Clave);
            Errores.Add(Error);
            if (e is GridRowValidationEventArgs Fila)
                Fila.IsValid = false;
            Muestra();
        }

        private void Muestra()
        {
            Panel.Content = string.Join(Environment.NewLine, Errores.Select(x => x.Mensaje));
            Panel.Visibility = HayErrores ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}

namespace PKICOAS
{
    public class TSException : Exception
    {
        public TSException(string Mensaje, string Codigo) : base(Mensaje)
        {
            this.Codigo = Codigo;
        }

        public string Codigo { get; }
    }
}
