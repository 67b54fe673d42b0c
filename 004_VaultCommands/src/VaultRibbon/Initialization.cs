/*
 * Registers an AutoCAD extension that loads a Vault partial menu from the folder of the main menu
 * and then prepares the ribbon's vault tab. If the ribbon or that tab is not built yet at load
 * time, the work waits on the Idle event and retries each time until the tab appears. Once the tab
 * exists, handlers are attached for workspace changes and for the end of customization mode, and
 * an optional automatic login runs. Both handlers call CreateRibbon, which activates the vault
 * tab, disables its session buttons and hides one panel. The static ribbonControl field is shared
 * state and is refreshed before those ribbon edits.
 */
using System;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.Windows;
using VaultCommands;
using Autodesk.AutoCAD.Customization;
using Autodesk.DataManagement.Client.Framework.Vault;
using Autodesk.DataManagement.Client.Framework.Vault.Currency;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
using System.IO;
using System.Data;
using System.Windows;
using HyDrawVault_utility;
using VaultLocalization;

// This line is not mandatory, but improves loading performances
[assembly: ExtensionApplication(typeof(VaultRibbon.Initialization))]
namespace VaultRibbon
{
    public class Initialization : IExtensionApplication
    {
        /// <summary>
        /// Created in SetUINEvents and cleared in Terminate; the object is stored here but never
        /// called through this field.
        /// </summary>
        private VaultEventHandler VaultEHandler;
        ResManager resmanager = new ResManager();
        /// <summary>
        /// Captured when the type is first used, which can be before the ribbon exists, so
        /// SetUINEvents assigns it again before VaultRibbon reads it.
        /// </summary>
        private static RibbonControl ribbonControl = ComponentManager.Ribbon;

        public void Initialize()
        {
            utility ut = null;
            try
            {
                ut = new utility();

                // MENUNAME holds the main menu path without an extension, so a value such as
                // Support\acad becomes Support\acad.cuix.
                string mainMenuFile = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("MENUNAME").ToString() + ".cuix";

                CustomizationSection mainMenu = new CustomizationSection(mainMenuFile, false);

                // Removing the base name and extension leaves the folder, e.g. Support\acad.cuix
                // gives Support\, to which the vault menu name is appended.
                string menuFolder = mainMenuFile.Replace(mainMenu.CUIFileBaseName + ".cuix", "");

                PartialCuiFileCollection partialMenus = mainMenu.PartialCuiFiles;

                string vaultMenuFile = menuFolder + "HyDrawCADVault.cuix";

                // A missing file only produces a message; the ribbon setup below still runs.
                if (!File.Exists(vaultMenuFile))
                {
                    System.Windows.MessageBox.Show(resmanager.GetString("HyDrawCADVaultCuixFileDoesNotExistAtTheLocation") + " : " + vaultMenuFile, resmanager.GetString("HydrawVault"));
                }
                else
                {
                    // An already registered partial menu is unloaded and loaded again so its
                    // contents are read afresh from disk.
                    if (partialMenus.Contains(vaultMenuFile))
                    {
                        AcAp.UnloadPartialMenu(vaultMenuFile);
                        AcAp.LoadPartialMenu(vaultMenuFile);
                    }
                    else if (!partialMenus.Contains(vaultMenuFile))
                    {
                        AcAp.LoadPartialMenu(vaultMenuFile);
                    }
                }
            }
            catch (System.Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, resmanager.GetString("HydrawVault"));
            }
            finally
            {
                ut = null;
            }

            // This block is separate from the menu loading, so it runs even when that step failed
            // or found no file.
            try
            {
                // Force the menu to reload
                if (ComponentManager.Ribbon == null)
                {
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle += VaultUIUpdate;
                }
                else if (ComponentManager.Ribbon.FindTab("VAULT_CUI.RBNU_240_789FF") == null)
                {
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle += VaultUIUpdate;
                }
                else
                {
                    // SetUINEvents touches the active document only when one is open, so the
                    // events are wired with or without a drawing.
                    if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument != null)
                    {
                        SetUINEvents();
                    }
                    else
                    {
                        SetUINEvents();
                    }

                    utility ut1 = new utility();
                    // AutoLogin comes from the utility settings; when it is false no login is
                    // attempted here.
                    if (ut1.AutoLogin)
                    {
                        VaultCommands.VaultCommands.login(false);
                    }
                    ut1 = null;
                }
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Runs on only one path per load: directly from Initialize, or from VaultUIUpdate after
        /// that handler has removed itself, so the event subscriptions are added once.
        /// </summary>
        private void SetUINEvents()
        {
            try
            {
                // Takes the ribbon as it is now, because the static initializer may have stored
                // null.
                ribbonControl = ComponentManager.Ribbon;
                if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument != null)
                {
                    // PushDbmod and PopDbmod save and restore DBMOD around this work, so attaching
                    // handlers does not mark the open drawing as modified.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.PushDbmod();
                }
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged += new SystemVariableChangedEventHandler(TrapWSCurrentChange);
                Autodesk.AutoCAD.ApplicationServices.Application.EndCustomizationMode += new EventHandler(Trapcustomization);
                VaultEHandler = new VaultEventHandler();
                if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument != null)
                {
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.PopDbmod();
                }
            }
            catch
            {
            }
        }

        private void RefreshRibbonMenu()
        {
            try
            {
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Raised for every system variable change; only a WSCURRENT change leads to any ribbon
        /// work.
        /// </summary>
        private void TrapWSCurrentChange(object sender, SystemVariableChangedEventArgs e)
        {
            try
            {
                // Switching workspace rebuilds the ribbon, so the vault tab is reset and then
                // set again for the session and the active drawing.
                if (e.Name.Equals("WSCURRENT"))
                {
                    CreateRibbon();
                    VaultEventHandler.UpdateUIforVault();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Ribbon work is not done inside the EndCustomizationMode callback; it is postponed to the
        /// next Idle event through AppIsIdle.
        /// </summary>
        private void Trapcustomization(object sender, System.EventArgs e)
        {
            try
            {
                Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle += AppIsIdle;
            }
            catch (System.Exception)
            {
                System.Environment.Exit(0);
            }
        }

        // AppIsIdle loads the Vault tabs
        private void AppIsIdle(Object sender, EventArgs e)
        {
            try
            {
                // Removing itself first makes this run once for each end of customization, and the
                // handler is removed even if CreateRibbon then throws.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle -= AppIsIdle;
                CreateRibbon();
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Stays subscribed while the tab is missing. If the ribbon is still null, FindTab throws,
        /// the exception is swallowed, and the check repeats on the next Idle event.
        /// </summary>
        private void VaultUIUpdate(Object sender, EventArgs e)
        {
            try
            {
                if (ComponentManager.Ribbon.FindTab("VAULT_CUI.RBNU_240_789FF") != null)
                {
                    // Detached before SetUINEvents so later Idle events do not attach the same
                    // handlers again.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle -= VaultUIUpdate;
                    SetUINEvents();

                    utility ut = new utility();
                    if (ut.AutoLogin)
                    {
                        VaultCommands.VaultCommands.login(false);
                    }
                    ut = null;
                }
            }
            catch (Autodesk.AutoCAD.Runtime.Exception)
            {
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Also available as a typed command. Any error is swallowed, so a failure leaves the
        /// ribbon as it was.
        /// </summary>
        [CommandMethod("CreateRibbon")]
        public void CreateRibbon()
        {
            try
            {
                this.VaultRibbon();
            }
            catch
            {
            }
        }

        private void ReArrangeVaultRibbon()
        {
            RibbonTab rTabVault = null;
            rTabVault = ribbonControl.Tabs[0];
            rTabVault.IsActive = true;
        }

        /// <summary>
        /// Sets the vault tab to its logged-out layout. A missing tab, panel or button throws and
        /// is silently caught, keeping whatever changes were already made.
        /// </summary>
        private void VaultRibbon()
        {
            try
            {
                string vaultRibbonPanelID = "RBNU_240_84CD8";
                string vaultRibbonTabID = "VAULT_CUI.RBNU_240_789FF";
                RibbonTab rTabVault = null;

                rTabVault = ribbonControl.FindTab(vaultRibbonTabID);
                // The tab is made active before its items are looked up, and is then found again
                // by the same id.
                if (!rTabVault.IsActive)
                {
                    rTabVault.IsActive = true;
                }
                rTabVault = ribbonControl.FindTab(vaultRibbonTabID);
                RibbonPanel vaultRibbonPanel = rTabVault.FindPanel(vaultRibbonPanelID);

                // A direct cast throws InvalidCastException if an item is not a RibbonButton; a
                // null result throws only when its IsEnabled is set below.
                RibbonButton ripLogin = (RibbonButton)rTabVault.FindItem("ID_VALUTLOGIN");
                RibbonButton ripLogout = (RibbonButton)rTabVault.FindItem("ID_VAULTLOGOUT");
                RibbonButton ripOpen = (RibbonButton)rTabVault.FindItem("ID_VAULTOPEN");
                RibbonButton ripCheckIn = (RibbonButton)rTabVault.FindItem("ID_VAULTCHECKIN");
                RibbonButton ripCheckOut = (RibbonButton)rTabVault.FindItem("ID_VAULTCHECKOUT");
                RibbonButton ripUndoCheckOut = (RibbonButton)rTabVault.FindItem("ID_VAULTUNDOCHECKOUT");
                RibbonButton ripRefresh = (RibbonButton)rTabVault.FindItem("ID_VAULTREFRESH");
                RibbonButton ripChangeCateg = (RibbonButton)rTabVault.FindItem("ID_VAULTCHANGECATEGORY");
                RibbonButton ripChangeState = (RibbonButton)rTabVault.FindItem("ID_VAULTCHANGESTATE");
                RibbonButton ripGetRev = (RibbonButton)rTabVault.FindItem("ID_VAULTGETREVISION");
                RibbonButton ripRevise = (RibbonButton)rTabVault.FindItem("ID_VAULTREVISE");
                RibbonButton ripRevisionTable = (RibbonButton)rTabVault.FindItem("ID_VAULTREVISIONTABLE");
                RibbonButton ripOptions = (RibbonButton)rTabVault.FindItem("ID_VAULTOPTIONS");

                // The chained assignment sets every listed button to false; login, open and
                // options are not touched, so they keep their current state.
                ripLogout.IsEnabled =
                    ripCheckIn.IsEnabled = 
                    ripCheckOut.IsEnabled = 
                    ripUndoCheckOut.IsEnabled = 
                    ripRefresh.IsEnabled =
                    ripChangeCateg.IsEnabled = 
                    ripChangeState.IsEnabled = 
                    ripGetRev.IsEnabled = 
                    ripRevise.IsEnabled = 
                    ripRevisionTable.IsEnabled = false;

                // The panel is hidden only after all the buttons are disabled, so an earlier
                // exception leaves it visible.
                vaultRibbonPanel.IsVisible = false;
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Called when AutoCAD unloads the extension; it only drops the handler reference.
        /// </summary>
        public void Terminate()
        {
            VaultEHandler = null;
        }

        /// <summary>
        /// When the ribbon exists, hooks Tab_Activated onto the tab whose Id is id_TabTools and
        /// then unsubscribes itself; when the ribbon is null it does nothing and keeps its
        /// subscription.
        /// </summary>
        private void ComponentManager_ItemInitialized(object sender, RibbonItemEventArgs e)
        {
            System.Windows.MessageBox.Show("ComponentManager_ItemInitialized");

            if (ComponentManager.Ribbon != null)
            {
                if (ComponentManager.Ribbon.FindTab("VAULT_CUI.RBNU_240_789FF") != null)
                {
                    RibbonTab rTab = null;

                    rTab = ribbonControl.FindTab("VAULT_CUI.RBNU_240_789FF");

                    if (rTab.IsActive)
                    {
                    }

                }

                // Every tab is checked, so each tab with that Id gets its own Activated handler.
                foreach (RibbonTab rTab in ComponentManager.Ribbon.Tabs)
                {
                    if (rTab.Id == "id_TabTools")
                    {
                        rTab.Activated += new EventHandler(Tab_Activated);
                    }
                }
                // Unsubscribe from the Component Manager initialization event
                ComponentManager.ItemInitialized -= new
                    EventHandler<RibbonItemEventArgs>(ComponentManager_ItemInitialized);
            }

        }

        /// <summary>
        /// Reads the id from the ribbon's ActiveTab at the time of the event, not from the sender.
        /// </summary>
        private void Tab_Activated(object sender, System.EventArgs e)
        {
            System.Windows.Forms.MessageBox.Show("Tab " +
                ComponentManager.Ribbon.ActiveTab.Id +
                " Activated!");

        }
    }
}
