// Stand-in for DevExpress WPF editors and bars. Not the real product: properties hold their values,
// setting EditValue raises EditValueChanged; nothing draws.
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Markup;

namespace DevExpress.Xpf.Editors
{
    public enum MaskType { None, Numeric }

    public class BaseEdit : Control
    {
        object editValue;
        /// <summary>
        /// A plain EventHandler with empty args, whereas DevExpress passes
        /// EditValueChangedEventArgs carrying the old and new values.
        /// </summary>
        public event EventHandler EditValueChanged;

        public object EditValue
        {
            get => editValue;
            set
            {
                if (Equals(editValue, value)) return;
                editValue = value;
                EditValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public bool IsReadOnly { get; set; }
        public bool ShowBorder { get; set; } = true;
        public Validation.InvalidValueBehavior InvalidValueBehavior { get; set; }
    }

    public class TextEdit : BaseEdit
    {
        public string Mask { get; set; }
        public MaskType MaskType { get; set; }
        public CharacterCasing CharacterCasing { get; set; }

        /// <summary>Selects the whole text; nothing is drawn here, so there is no selection to show.</summary>
        public void SelectAll() { }
    }

    public class ComboBoxEdit : TextEdit
    {
        public bool IsPopupOpen { get; set; }
    }
}

namespace DevExpress.Xpf.Editors.Validation
{
    public enum InvalidValueBehavior { }
}

namespace DevExpress.Xpf.Editors.Settings
{
    public class ComboBoxEditSettings
    {
        public object ItemsSource { get; set; }
    }
}

namespace DevExpress.Xpf.Grid.LookUp
{
    public class LookUpEdit : DevExpress.Xpf.Editors.TextEdit
    {
        public bool IsPopupOpen { get; set; }
    }
}

namespace DevExpress.XtraEditors.DXErrorProvider
{
    public enum ErrorType { None, Critical }
}

namespace DevExpress.Xpf.Bars
{
    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item) { Item = item; }
        public BarItem Item { get; }
    }

    public class BarItem
    {
        public object Content { get; set; }
        public bool IsVisible { get; set; } = true;
        public bool IsEnabled { get; set; } = true;
        /// <summary>
        /// Nothing in this stub raises ItemClick, whereas DevExpress raises it when the item is
        /// clicked.
        /// </summary>
        public event ItemClickEventHandler ItemClick;
    }

    public class BarButtonItem : BarItem { }

    public class BarStaticItem : BarItem { }

    public class BarEditItem : BarItem
    {
        public object EditSettings { get; set; }
        public object EditValue { get; set; }
    }

    [ContentProperty("Items")]
    public class BarSubItem : BarItem
    {
        public List<BarItem> Items { get; } = new List<BarItem>();
    }

    [ContentProperty("Items")]
    public class Bar : Control
    {
        public bool Visible { get; set; } = true;
        public List<BarItem> Items { get; } = new List<BarItem>();
    }
}
