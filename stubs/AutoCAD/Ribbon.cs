// Stand-in for the CAD host's ribbon API (not the real product): tabs, panels and buttons built
// from the <RibbonTab>/<RibbonPanel>/<RibbonButton> elements of partial menu files.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Windows
{
    /// <summary>
    /// Gives the ribbon and tells when its items have been built.
    /// </summary>
    public static class ComponentManager
    {
        private static readonly RibbonControl ribbon = new RibbonControl();

        public static RibbonControl Ribbon
        {
            get { return ribbon; }
        }

        public static event EventHandler<RibbonItemEventArgs> ItemInitialized;

        internal static void RaiseItemInitialized()
        {
            EventHandler<RibbonItemEventArgs> handler = ItemInitialized;
            if (handler != null) handler(ribbon, new RibbonItemEventArgs());
        }
    }

    public class RibbonItemEventArgs : EventArgs
    {
    }

    /// <summary>
    /// The ribbon: the tabs of the loaded partial menus.
    /// </summary>
    public class RibbonControl
    {
        private readonly List<RibbonTab> tabs = new List<RibbonTab>();

        public List<RibbonTab> Tabs
        {
            get { return tabs; }
        }

        public RibbonTab ActiveTab { get; internal set; }

        public RibbonTab FindTab(string id)
        {
            return tabs.FirstOrDefault(t => t.Id == id);
        }

        /// <summary>
        /// Builds the tabs of a partial menu file, replacing tabs of the same id.
        /// </summary>
        internal void Load(string fileName)
        {
            XElement root = XDocument.Parse(File.ReadAllText(fileName)).Root;
            Unload(fileName);
            foreach (XElement tab in root.Elements("RibbonTab"))
            {
                tabs.RemoveAll(t => t.Id == (string)tab.Attribute("Id"));
                tabs.Add(new RibbonTab
                {
                    Id = (string)tab.Attribute("Id"),
                    Text = (string)tab.Attribute("Text"),
                    Source = fileName,
                    Panels = tab.Elements("RibbonPanel").Select(p => new RibbonPanel
                    {
                        Id = (string)p.Attribute("Id"),
                        Text = (string)p.Attribute("Text"),
                        Buttons = p.Elements("RibbonButton").Select(b => new RibbonButton
                        {
                            Id = (string)b.Attribute("Id"),
                            Text = (string)b.Attribute("Text"),
                            Command = (string)b.Attribute("Command")
                        }).ToList()
                    }).ToList()
                });
            }
            ComponentManager.RaiseItemInitialized();
        }

        /// <summary>
        /// Removes the tabs that a partial menu file built.
        /// </summary>
        internal void Unload(string fileName)
        {
            tabs.RemoveAll(t => t.Source == fileName);
            if (!tabs.Contains(ActiveTab)) ActiveTab = null;
        }
    }

    public class RibbonTab
    {
        internal string Text;
        internal string Source;
        internal List<RibbonPanel> Panels = new List<RibbonPanel>();

        public string Id { get; internal set; }

        /// <summary>
        /// Setting it true makes this the ribbon's active tab and raises Activated.
        /// </summary>
        public bool IsActive
        {
            get { return ComponentManager.Ribbon.ActiveTab == this; }
            set
            {
                if (value == IsActive) return;
                ComponentManager.Ribbon.ActiveTab = value ? this : null;
                EventHandler handler = Activated;
                if (value && handler != null) handler(this, EventArgs.Empty);
            }
        }

        public event EventHandler Activated;

        public RibbonPanel FindPanel(string id)
        {
            return Panels.FirstOrDefault(p => p.Id == id);
        }

        /// <summary>
        /// The item with this id on any panel of the tab, or null.
        /// </summary>
        public RibbonItem FindItem(string id)
        {
            return Panels.SelectMany(p => p.Buttons).FirstOrDefault(b => b.Id == id);
        }
    }

    public class RibbonPanel
    {
        internal string Text;
        internal List<RibbonButton> Buttons = new List<RibbonButton>();

        public RibbonPanel()
        {
            IsVisible = true;
        }

        public string Id { get; internal set; }

        public bool IsVisible { get; set; }
    }

    public class RibbonItem
    {
        internal string Text;

        public RibbonItem()
        {
            IsEnabled = true;
        }

        public string Id { get; internal set; }

        public bool IsEnabled { get; set; }
    }

    /// <summary>
    /// A button and the command it runs.
    /// </summary>
    public class RibbonButton : RibbonItem
    {
        internal string Command;
    }
}
