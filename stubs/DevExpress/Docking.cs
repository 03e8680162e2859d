// Stand-in for DevExpress WPF docking. Not the real product: groups hold their panels, the
// controller raises the manager's events from Activate and RemovePanel; nothing draws.
using System;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Xpf.Docking.Base;

namespace DevExpress.Xpf.Docking
{
    /// <summary>
    /// Holds only two of the values DevExpress defines, with no counterpart to its
    /// HideToClosedPanelsCollection, and nothing in this stub reads the property.
    /// </summary>
    public enum ClosingBehavior { Default, ImmediatelyRemove }

    public enum ClosePageButtonShowMode { Default, InAllTabPageHeaders }

    public abstract class BaseLayoutItem : ContentControl
    {
        public object Caption { get; set; }
        public ClosingBehavior ClosingBehavior { get; set; }
        /// <summary>The group that holds this item.</summary>
        public new LayoutGroup Parent { get; internal set; }
    }

    public class LayoutItemCollection : ObservableCollection<BaseLayoutItem>
    {
        readonly LayoutGroup owner;
        internal LayoutItemCollection(LayoutGroup owner) { this.owner = owner; }

        protected override void InsertItem(int index, BaseLayoutItem item)
        {
            item.Parent = owner;
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            this[index].Parent = null;
            base.RemoveItem(index);
        }
    }

    [ContentProperty("Items")]
    public class LayoutGroup : BaseLayoutItem
    {
        public LayoutGroup() { Items = new LayoutItemCollection(this); }
        public LayoutItemCollection Items { get; }
        internal DockLayoutManager Manager;
    }

    public class DocumentGroup : LayoutGroup
    {
        public ClosePageButtonShowMode ClosePageButtonShowMode { get; set; }
    }

    public class DocumentPanel : BaseLayoutItem { }

    public class LayoutPanel : BaseLayoutItem { }

    public interface IDockController
    {
        bool Activate(BaseLayoutItem item);
        bool RemovePanel(BaseLayoutItem item);
    }

    class DockController : IDockController
    {
        readonly DockLayoutManager manager;
        internal DockController(DockLayoutManager manager) { this.manager = manager; }

        public bool Activate(BaseLayoutItem item)
        {
            manager.ActiveDockItem = item;
            manager.OnDockItemActivated(item);
            return true;
        }

        /// <summary>Raises DockItemClosing; unless cancelled, takes the item out of its group and raises DockItemClosed.</summary>
        public bool RemovePanel(BaseLayoutItem item)
        {
            var closing = new ItemCancelEventArgs(item);
            manager.OnDockItemClosing(closing);
            if (closing.Cancel) return false;
            item.Parent?.Items.Remove(item);
            if (manager.ActiveDockItem == item) manager.ActiveDockItem = null;
            manager.OnDockItemClosed(item);
            return true;
        }
    }

    [ContentProperty("LayoutRoot")]
    public class DockLayoutManager : Control
    {
        LayoutGroup layoutRoot;

        public DockLayoutManager() { DockController = new DockController(this); }

        public LayoutGroup LayoutRoot
        {
            get => layoutRoot;
            set { layoutRoot = value; if (value != null) value.Manager = this; }
        }

        /// <summary>
        /// There is no ClosedPanels collection here, unlike the DevExpress DockLayoutManager, so a
        /// removed panel cannot be restored from one.
        /// </summary>
        public IDockController DockController { get; }
        public BaseLayoutItem ActiveDockItem { get; internal set; }

        public event EventHandler<ItemCancelEventArgs> DockItemClosing;
        public event EventHandler<DockItemClosedEventArgs> DockItemClosed;
        public event EventHandler<DockItemActivatedEventArgs> DockItemActivated;

        internal void OnDockItemClosing(ItemCancelEventArgs e) => DockItemClosing?.Invoke(this, e);
        internal void OnDockItemClosed(BaseLayoutItem item) => DockItemClosed?.Invoke(this, new DockItemClosedEventArgs(item));
        internal void OnDockItemActivated(BaseLayoutItem item) => DockItemActivated?.Invoke(this, new DockItemActivatedEventArgs(item));

        public void Activate(BaseLayoutItem item) => DockController.Activate(item);
    }

    public static class LayoutItemsHelper
    {
        /// <summary>The manager whose LayoutRoot holds the item, through its parent groups.</summary>
        public static DockLayoutManager GetDockLayoutManager(BaseLayoutItem item)
        {
            while (item?.Parent != null) item = item.Parent;
            return (item as LayoutGroup)?.Manager;
        }
    }
}

namespace DevExpress.Xpf.Docking.Base
{
    public class ItemEventArgs : EventArgs
    {
        public ItemEventArgs(BaseLayoutItem item) { Item = item; }
        public BaseLayoutItem Item { get; }
    }

    public class ItemCancelEventArgs : ItemEventArgs
    {
        public ItemCancelEventArgs(BaseLayoutItem item) : base(item) { }
        public bool Cancel { get; set; }
    }

    public class DockItemClosedEventArgs : ItemEventArgs
    {
        public DockItemClosedEventArgs(BaseLayoutItem item) : base(item) { }
    }

    public class DockItemActivatedEventArgs : ItemEventArgs
    {
        public DockItemActivatedEventArgs(BaseLayoutItem item) : base(item) { }
    }
}
