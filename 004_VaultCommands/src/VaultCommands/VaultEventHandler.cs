/*
 * Keeps the Vault ribbon state in step with the Vault status of the active AutoCAD drawing, and
 * warns when someone edits a read-only Vault drawing. The constructor hooks system variable,
 * document collection and ribbon events. Those handlers, and the end of a QSAVE or SAVEAS, call
 * UpdateUIforVault, which looks up the drawing's Vault file iteration and passes a state name to
 * VaultCommands.VaultCUI. That lookup also sets the static fileiter, which the database handlers
 * read. While a read-only drawing has a Vault iteration, the first entity change shows a "not
 * checked out" message and the handlers then unhook themselves. A drawing whose named objects
 * dictionary has an "AddEditType" xrecord in its extension dictionary counts as open for editing,
 * and most paths skip the UI update for it.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Data;
using System.Windows.Forms;

using System.Security.Principal;
using System.Security.Claims;
using VaultAPI_Interface;

namespace VaultCommands
{
    public class VaultEventHandler
    {
        /// <summary>
        /// Supplies the localized title and text of the "not checked out" message box.
        /// </summary>
        VaultLocalization.ResManager resmanager = new VaultLocalization.ResManager();

        /// <summary>
        /// The document whose database and command events this handler watches. It is reassigned on
        /// document creation, on becoming current and on workspace changes, so it tracks the most
        /// recently handled document.
        /// </summary>
        private Document oDocument;
        /// <summary>
        /// Result of the last getFileIteration call in UpdateUIforVault. It is null when that
        /// lookup found no Vault file, and the database handlers read null as "not a Vault drawing"
        /// and unhook. An early return in UpdateUIforVault leaves the previous value in place.
        /// </summary>
        private static FileIteration fileiter;

        /// <summary>
        /// Limits the warning to one message per hook-up. It becomes true after the first warning
        /// and is reset to false only when a read-only Vault drawing is created or becomes current.
        /// </summary>
        public static bool CheckOutMessageShown = false;

        /// <summary>
        /// Database_ObjectModified ignores changes made while one of these commands is running. The
        /// running command name is lowercased before the lookup, so every entry must be lowercase.
        /// </summary>
        public List<string> CommandsToHandle = new List<string>() { "plot", "publish", "pagesetup", "preview", "save", "saveas", "qsave", "close", "bclose", "bquit", "closeall", "quit", "exit", "mview", "layout_control" };

        /// <summary>
        /// Failures while subscribing are swallowed, so a partly wired handler stays silent rather
        /// than stopping the load.
        /// </summary>
        public VaultEventHandler()
        {
            try
            {
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged += new SystemVariableChangedEventHandler(acApp_SystemVariableChanged);

                DocumentCollection docs = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;

                docs.DocumentBecameCurrent += new DocumentCollectionEventHandler(OnDocumentBecameCurrent);
                docs.DocumentCreated += new DocumentCollectionEventHandler(OnDocumentCreated);
                docs.DocumentToBeDestroyed += new DocumentCollectionEventHandler(OnDocumentToBeDestroyed);
                docs.DocumentToBeDeactivated += new DocumentCollectionEventHandler(OnDocumentToBeDeactivated);

                // Only a document already open at load time is hooked here. Documents opened later
                // are hooked by OnDocumentCreated.
                if (docs.MdiActiveDocument != null)
                {
                    oDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                    oDocument.CommandEnded += new CommandEventHandler(OnCommandEnded);

                    // The read-only hook does not check fileiter here. If the drawing proves not
                    // to be in Vault, the handlers unhook themselves on their first call.
                    if (oDocument.IsReadOnly == true)
                    {
                        oDocument.Database.ObjectModified += new ObjectEventHandler(Database_ObjectModified);
                        oDocument.Database.ObjectErased += new ObjectErasedEventHandler(Database_ObjectErased);
                    }
                }

                // The ribbon may not exist yet at load time. ItemInitialized gives a later chance
                // to find the Vault tab.
                Autodesk.Windows.ComponentManager.ItemInitialized += new EventHandler<Autodesk.Windows.RibbonItemEventArgs>(ComponentManager_ItemInitialized);
            }
            catch
            {

            }
        }

        /// <summary>
        /// A WSCURRENT change (workspace switch) re-applies the Vault ribbon state, unless the
        /// active drawing is open for editing.
        /// </summary>
        private void acApp_SystemVariableChanged(object sender, SystemVariableChangedEventArgs e)
        {
            if (e.Name == "WSCURRENT")
            {
                if (IsOpenForEditing() == false)
                {
                    if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument != null)
                    {
                        oDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    }

                    UpdateUIforVault();
                }

            }
        }

        /// <summary>
        /// Follows the same pattern as Database_ObjectModified, for newly appended entities, but
        /// without the command-name filter.
        /// </summary>
        private void ObjectAppendedEventHandler(object sender, ObjectEventArgs e)
        {
            try
            {
                if (e.DBObject is Entity)
                {
                    // An entity whose XData, in string form, contains "HyDrawConDot" is always
                    // ignored and never triggers a warning.
                    if (e.DBObject.XData != null)
                    {
                        if (e.DBObject.XData.ToString().Contains("HyDrawConDot"))
                        {
                            return;
                        }
                    }

                    // A missing, inactive or writable document, or a drawing with no Vault
                    // iteration, needs no warning, so the handler detaches itself.
                    if ((oDocument == null || oDocument.IsActive == false || oDocument.IsReadOnly == false) || (fileiter == null))
                    {
                        oDocument.Database.ObjectAppended -= new ObjectEventHandler(ObjectAppendedEventHandler);
                        oDocument.Database.ObjectErased -= new ObjectErasedEventHandler(Database_ObjectErased);
                    }
                    else
                    {
                        // Appended AssocNetwork and DrawOrderTable objects are passed over, and
                        // the handler stays attached for later appends.
                        if (e.DBObject.GetType().ToString() != "Autodesk.AutoCAD.DatabaseServices.AssocNetwork" && e.DBObject.GetType().ToString() != "Autodesk.AutoCAD.DatabaseServices.DrawOrderTable")
                        {
                            if (CheckOutMessageShown == false)
                            {
                                MessageBox.Show(resmanager.GetString("FileIsNotCheckedOutPleaseCheckoutTheFileBeforeMakingAnyChanges"), resmanager.GetString("FileNotCheckedOut"));
                            }

                            CheckOutMessageShown = true;

                            // Unhooks after the first warning, so later edits in the same session
                            // of this document go unwarned.
                            oDocument.Database.ObjectAppended -= new ObjectEventHandler(ObjectAppendedEventHandler);
                            oDocument.Database.ObjectErased -= new ObjectErasedEventHandler(Database_ObjectErased);
                        }

                        return;
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Warns once when an entity in a read-only Vault drawing is modified by a user command.
        /// </summary>
        private void Database_ObjectModified(object sender, ObjectEventArgs e)
        {
            try
            {
                if (e.DBObject is Entity)
                {
                    // An empty CommandInProgress means no command is running, so the change is
                    // ignored.
                    if (string.IsNullOrWhiteSpace(oDocument.CommandInProgress.ToString()))
                    {
                        return;
                    }

                    if (e.DBObject.XData != null)
                    {
                        if (e.DBObject.XData.ToString().Contains("HyDrawConDot"))
                        {
                            return;
                        }
                    }

                    if ((oDocument == null || oDocument.IsActive == false || oDocument.IsReadOnly == false) || (fileiter == null))
                    {
                        oDocument.Database.ObjectModified -= new ObjectEventHandler(Database_ObjectModified);
                        oDocument.Database.ObjectErased -= new ObjectErasedEventHandler(Database_ObjectErased);
                    }
                    else
                    {
                        // Changes made by plotting, saving, closing or layout commands are not
                        // user edits, so they return early and leave the handler attached.
                        if (CommandsToHandle.Contains(oDocument.CommandInProgress.ToString().ToLowerInvariant()))
                        {
                            return;
                        }

                        if (e.DBObject.GetType().ToString().ToLowerInvariant() != "Autodesk.AutoCAD.DatabaseServices.AssocNetwork".ToLowerInvariant() && e.DBObject.GetType().ToString() != "Autodesk.AutoCAD.DatabaseServices.DrawOrderTable".ToLowerInvariant())
                        {
                            if (CheckOutMessageShown == false)
                            {
                                MessageBox.Show(resmanager.GetString("FileIsNotCheckedOutPleaseCheckoutTheFileBeforeMakingAnyChanges"), resmanager.GetString("FileNotCheckedOut"));
                            }

                            CheckOutMessageShown = true;

                            // Both handlers are removed after the warning. OnDocumentBecameCurrent
                            // or OnDocumentCreated hooks them again and resets
                            // CheckOutMessageShown.
                            oDocument.Database.ObjectModified -= new ObjectEventHandler(Database_ObjectModified);
                            oDocument.Database.ObjectErased -= new ObjectErasedEventHandler(Database_ObjectErased);
                        }

                        // When the object type is excluded, the method returns without unhooking,
                        // so later modifications are still checked.
                        return;
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Unlike Database_ObjectModified, this applies no command or object-type filter. Erasing
        /// any untagged entity in a read-only Vault drawing triggers the warning.
        /// </summary>
        private void Database_ObjectErased(object sender, ObjectErasedEventArgs e)
        {
            try
            {
                if (e.DBObject is Entity)
                {
                    if (e.DBObject.XData != null)
                    {
                        if (e.DBObject.XData.ToString().Contains("HyDrawConDot"))
                        {
                            return;
                        }
                    }

                    // The drawing is writable, inactive or not in Vault, so the modify and erase
                    // handlers are removed.
                    if ((oDocument == null || oDocument.IsActive == false || oDocument.IsReadOnly == false) || (fileiter == null))
                    {
                        oDocument.Database.ObjectModified -= new ObjectEventHandler(Database_ObjectModified);
                        oDocument.Database.ObjectErased -= new ObjectErasedEventHandler(Database_ObjectErased);
                    }
                    else
                    {
                        if (CheckOutMessageShown == false)
                        {
                            MessageBox.Show(resmanager.GetString("FileIsNotCheckedOutPleaseCheckoutTheFileBeforeMakingAnyChanges"), resmanager.GetString("FileNotCheckedOut"));
                        }

                        CheckOutMessageShown = true;

                        oDocument.Database.ObjectModified -= new ObjectEventHandler(Database_ObjectModified);
                        oDocument.Database.ObjectErased -= new ObjectErasedEventHandler(Database_ObjectErased);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Fires for every ribbon item that initializes. The first call that finds the ribbon built
        /// attaches Activated to the Vault tab, matched by its id, and then unsubscribes. If the
        /// tab is missing at that moment, it is never hooked.
        /// </summary>
        private void ComponentManager_ItemInitialized(object sender, Autodesk.Windows.RibbonItemEventArgs e)
        {
            if (Autodesk.Windows.ComponentManager.Ribbon != null)
            {
                foreach (Autodesk.Windows.RibbonTab tab in Autodesk.Windows.ComponentManager.Ribbon.Tabs)
                {
                    if (tab.Id == "VAULT_CUI.RBNU_240_789FF")
                    {
                        tab.Activated += VaultTab_Activated;
                        break;
                    }
                }

                Autodesk.Windows.ComponentManager.ItemInitialized -= new EventHandler<Autodesk.Windows.RibbonItemEventArgs>(ComponentManager_ItemInitialized);
            }
        }

        /// <summary>
        /// On the first activation while the drawing is not open for editing, the UI is refreshed
        /// and this handler detaches itself. While the drawing is open for editing, the handler
        /// stays attached for the next activation.
        /// </summary>
        private void VaultTab_Activated(object sender, EventArgs e)
        {
            if (IsOpenForEditing() == false)
            {
                UpdateUIforVault();

                Autodesk.Windows.RibbonTab tab = Autodesk.Windows.ComponentManager.Ribbon.FindTab("VAULT_CUI.RBNU_240_789FF");
                tab.Activated -= VaultTab_Activated;
            }
        }

        /// <summary>
        /// UpdateUIforVault must run before the read-only check, because it refreshes fileiter for
        /// the newly current drawing that the check relies on.
        /// </summary>
        private void OnDocumentBecameCurrent(object sender, DocumentCollectionEventArgs e)
        {
            if (e.Document == null)
            {
                return;
            }
            else
            {
                try
                {
                    if (IsOpenForEditing() == false)
                    {
                        if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument != null)
                        {
                            oDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                        }

                        UpdateUIforVault();

                        if (fileiter != null && oDocument.IsReadOnly == true)
                        {
                            // Re-arms the one-time warning each time a read-only Vault drawing
                            // becomes current.
                            CheckOutMessageShown = false;

                            oDocument.Database.ObjectModified += new ObjectEventHandler(Database_ObjectModified);
                            oDocument.Database.ObjectErased += new ObjectErasedEventHandler(Database_ObjectErased);
                        }
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// IsOpenForEditing and UpdateUIforVault read the MdiActiveDocument, not e.Document.
        /// CommandEnded is hooked on every new document, even one open for editing.
        /// </summary>
        private void OnDocumentCreated(object sender, DocumentCollectionEventArgs e)
        {
            if (e.Document == null)
            {
                return;
            }
            else
            {
                try
                {
                    oDocument = e.Document;

                    oDocument.CommandEnded += new CommandEventHandler(OnCommandEnded);

                    if (IsOpenForEditing() == false)
                    {
                        UpdateUIforVault();
                    }

                    // This hooks the modify and erase warnings only when the new drawing is
                    // read-only and the shared fileiter holds a Vault iteration.
                    if (fileiter != null && oDocument.IsReadOnly == true)
                    {
                        CheckOutMessageShown = false;

                        oDocument.Database.ObjectModified += new ObjectEventHandler(Database_ObjectModified);
                        oDocument.Database.ObjectErased += new ObjectErasedEventHandler(Database_ObjectErased);
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Detaches CommandEnded before the document goes away, so no save event arrives from it
        /// afterwards.
        /// </summary>
        private void OnDocumentToBeDestroyed(object sender, DocumentCollectionEventArgs e)
        {
            if (e.Document == null)
            {
                return;
            }
            else
            {
                try
                {
                    Document doc = e.Document;

                    doc.CommandEnded -= new CommandEventHandler(OnCommandEnded);
                }
                catch { }
            }
        }
        /// <summary>
        /// Subscribed in the constructor, but it takes no action.
        /// </summary>
        private void OnDocumentToBeDeactivated(object sender, DocumentCollectionEventArgs e)
        {
        }

        public static void writelog(string str)
        {

            try
            {


            }
            catch (System.Exception ex)
            {
            }
        }

        /// <summary>
        /// Chooses one state name in this order. No connection gives LOGOUT, and an unsaved or
        /// unmatched file gives LOGIN. A file checked out on this machine gives CHECKOUT, and one
        /// checked out elsewhere gives CHECKEDOUT_ANOTHERLOCATION. Otherwise the method checks the
        /// newest iteration of the open revision: no result gives INVALIDFILE, an older version
        /// gives OLDREVISION, and a locked tip gives LOCKED. Any other tip gives CHECKIN. Errors
        /// are swallowed, leaving the ribbon as it was.
        /// </summary>
        public static void UpdateUIforVault()
        {
            try
            {
                VaultCommands.GetEstablishedConnection();
                if (VaultCommands.m_connection == null)
                {
                    VaultCommands.VaultCUI("LOGOUT");
                    return;
                }
                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                string fileName = string.Empty;
                string folderName = string.Empty;
                // A name with no directory part, such as Drawing1.dwg, leaves folderName empty and
                // so gives the LOGIN state.
                if (!string.IsNullOrWhiteSpace(doc.Name))
                {
                    fileName = Path.GetFileName(doc.Name);
                    folderName = Path.GetDirectoryName(doc.Name);
                }
                if (folderName == "")
                {
                    VaultCommands.VaultCUI("LOGIN");
                    return;
                }
                // Overwrites the shared iteration that the database handlers use to decide whether
                // to warn.
                fileiter = VaultAPI_Interface.AutodeskVault.getFileIteration(folderName, fileName.Trim(), VaultCommands.m_connection);
                if (fileiter == null)
                {
                    VaultCommands.VaultCUI("LOGIN");
                }
                else if (fileiter.CheckedOutMachine == Environment.MachineName)
                {
                    // Example: when CheckedOutMachine equals Environment.MachineName, the drawing
                    // is checked out here and CHECKOUT is chosen. A different, non-empty machine
                    // with IsCheckedOut true leads to CHECKEDOUT_ANOTHERLOCATION.
                    VaultCommands.VaultCUI("CHECKOUT");
                }
                else
                {
                    if (fileiter.IsCheckedOut)
                    {
                        VaultCommands.VaultCUI("CHECKEDOUT_ANOTHERLOCATION");
                    }
                    else
                    {
                        // The file is not checked out anywhere, so its standing is judged against
                        // the newest iteration of the revision that is open.
                        FileIteration latestFileIteration = VaultAPI_Interface.AutodeskVault.GetlatestFileIterationOfCurrentOpenRevision(VaultCommands.m_connection, fileiter);

                        if (latestFileIteration == null)
                        {
                            VaultCommands.VaultCUI("INVALIDFILE");
                        }
                        else
                        {
                            if (latestFileIteration.IsLatestVersion)
                            {
                                // The latest version that is not the tip of its revision sets no
                                // state, so the ribbon keeps its previous state.
                                if (latestFileIteration.RevisionInfo.IsTipVersionOfCurrentRevision)
                                {
                                    if (fileiter.CheckedOutMachine == Environment.MachineName)
                                    {
                                        VaultCommands.VaultCUI("CHECKOUT");
                                    }
                                    else
                                    {
                                        if (latestFileIteration.IsLocked)
                                        {
                                            VaultCommands.VaultCUI("LOCKED");
                                        }
                                        else
                                        {
                                            // This is the only place the flag is set, and this
                                            // method never clears it.
                                            PublicModule.oLatestFile = true;

                                            VaultCommands.VaultCUI("CHECKIN");
                                        }
                                    }
                                }
                            }
                            else
                            {
                                VaultCommands.VaultCUI("OLDREVISION");
                            }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns true only when the "AddEditType" xrecord can be read from the active drawing. A
        /// missing record or any error gives false.
        /// </summary>
        public bool IsOpenForEditing()
        {
            try
            {
                ResultBuffer result = ReadDocumentXData("AddEditType");

                if (result != null)
                {
                    return true;
                }

                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Reads the named xrecord from the extension dictionary of the active drawing's named
        /// objects dictionary. Without an active document or that dictionary the result is null,
        /// and any failure aborts the transaction and also returns null.
        /// </summary>
        public ResultBuffer ReadDocumentXData(string XRecordName)
        {   
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            ResultBuffer result = null;

            if (acDoc != null)
            {
                // The OpenCloseTransaction only opens objects for read here, and the commit just
                // closes them.
                using (OpenCloseTransaction trans = acDoc.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    try
                    {
                        DBDictionary nod = (DBDictionary)trans.GetObject(acDoc.Database.NamedObjectsDictionaryId, OpenMode.ForRead);

                        ObjectId sdId = nod.ExtensionDictionary;
                        
                        if (sdId != ObjectId.Null)
                        {
                            DBDictionary sysData = (DBDictionary)trans.GetObject(sdId, OpenMode.ForRead);
                            result =  ReadDictionary(trans, sysData, XRecordName);                          
                        }

                        trans.Commit();
                        
                    }
                    catch
                    {
                        trans.Abort();
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Returns the Xrecord's data, or null when the key is absent or the entry cannot be read
        /// as an Xrecord.
        /// </summary>
        private ResultBuffer ReadDictionary(OpenCloseTransaction acTrans, DBDictionary DictionaryIn, string XRecordName)
        {
            ResultBuffer result = null;

            try
            {
                if (DictionaryIn.Contains(XRecordName))
                {
                    Xrecord xRec = (Xrecord)acTrans.GetObject(DictionaryIn.GetAt(XRecordName), OpenMode.ForRead);
                    result = xRec.Data;
                }
            }
            catch
            {

            }

            return result;
        }

        /// <summary>
        /// A QSAVE or SAVEAS can give the drawing a new path or file, so the Vault lookup and
        /// ribbon state are redone. Only the tracked document counts, and only while it is active.
        /// </summary>
        private void OnCommandEnded(object sender, CommandEventArgs e)
        {
            try
            {
                if (oDocument == null) return;

                if (oDocument.IsActive == false) return;

                if (e.GlobalCommandName.ToLowerInvariant() == "qsave" || e.GlobalCommandName.ToLowerInvariant() == "saveas")
                {
                    UpdateUIforVault();
                }
            }
            catch { }
        }
    }
}
