/*
 * Adds AutoCAD commands that link the active drawing to a Vault server. The commands cover logging
 * in and out, check-in, check-out, undoing a checkout, refresh, opening from the vault, category,
 * state and revision changes, revision tables and help. Each command that needs the server uses
 * the static connection, and shows the login form when that connection is null. Most commands then
 * find the Vault file iteration for the active document's folder and name with
 * AutodeskVault.getFileIteration. They branch on whether that file is missing, checked out or
 * locked, and check the matching ribbon button with RibbonButtonEnabled. Commands that replace the
 * local copy close the drawing, change the file on disk through AutodeskVault, reopen it, and then
 * let VaultCUI or VaultEventHandler.UpdateUIforVault set which ribbon buttons are enabled.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;
using System.Data;
using System.IO;
using System.Text;
using HyDrawVault_utility;
using System.ComponentModel;
using System.Xml.Linq;

//The following directives are for AutoCAD
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Autodesk.AutoCAD.DatabaseServices;

//The following directives are for Vault
using Autodesk.Connectivity.WebServices;
using VaultOpen;
using System.Linq;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using Autodesk.DataManagement.Client.Framework.Vault;
using System.Security.Claims;
using System.Security.Principal;
using Autodesk.AutoCAD.ApplicationServices.Core;
using HyDrawVault_Check_In_Check_Out;
using VaultCommands;
using Vault_Options;
using VaultAPI_Interface;
using Add_Change_Category;
using VaultAdd_Change_State;
using HyDrawVault_Login_Logout;
using HyDrawVault_Revision;
using Autodesk.Windows;
using VaultLocalization;
using Autodesk.DataManagement.Client.Framework.Vault.Forms;
using Entity = Autodesk.Connectivity.WebServices.Entity;
using File = System.IO.File;
using Folder = Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities.Folder;
using FileIteration = Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities.FileIteration;
using Exception = System.Exception;

#pragma warning disable CS0108

/*This is the Vault Addin code behind which has methods for all the functionalities possible with the Vault for HyDraw Add-in
 * */
namespace VaultCommands
{
    #region Vault_Code


    /// <summary>
    /// Holds the command handlers. AutoCAD creates instances of the class to run its non-static
    /// command methods, so instance fields such as resmanager belong to each instance. The
    /// connection, the ribbon helpers and the path helpers are static, so every instance shares
    /// them and callers can use them without an instance. A null m_connection is the signal,
    /// checked at the top of most commands, that no session is open. GetEstablishedConnection sets
    /// it and the logout command clears it.
    /// </summary>
    public class VaultCommands
    {        
        /// <summary>
        /// Looks up the message and caption text shown to the user, by key, with GetString.
        /// </summary>
        ResManager resmanager = new ResManager();
        /// <summary>        
        /// Open Connection            
        /// </summary>        
        public static Connection m_connection;



        #region Login

        /// <summary>
        /// To Login with the Vault
        /// </summary>
        [CommandMethod("VaultLogin")]
        public void HyDrawVaultLogin()
        {
            //Check if already logged, then show the message box, else open the Login form
            GetEstablishedConnection();

            // GetEstablishedConnection has just rebuilt m_connection from the stored settings, so
            // a non-null value means a session already exists and the login form is not shown.
            if (m_connection != null)
            {
                MessageBox.Show(resmanager.GetString("YouAreAlreadyLoggedIn"), resmanager.GetString("LogIn"));
                return;
            }

            // Passing true asks for the login form to be shown. The result is ignored. login
            // already refreshes the ribbon on success, so this call also refreshes it after a
            // failed or cancelled login.
            login(true);
            VaultEventHandler.UpdateUIforVault();
        }

        /// <summary>
        /// login to Vault
        /// </summary>
        public static bool login(bool showloginform)
        {
            // Looks for an existing session first; the forms library is initialized and the login
            // form built only when none is found. The argument is passed straight to the form.
            GetEstablishedConnection();

            if (m_connection == null)
            {
                // The Vault forms library is initialized before the login form is created, and the
                // form is shown as an AutoCAD modal dialog with its opacity set to 0.
                Autodesk.DataManagement.Client.Framework.Vault.Forms.Library.Initialize();
                FLogin login = new FLogin(showloginform);
                login.Opacity = 0;
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(login);
                login = null;
            }
            // The connection is read again after the form closes, so m_connection reflects any
            // session opened while the form was up. The method returns true, and refreshes the
            // ribbon, only when a connection is then found.
            GetEstablishedConnection();
            if (m_connection != null)
            {
                VaultEventHandler.UpdateUIforVault();
                return true;
            }
            return false;
        }

        /// <summary>
        /// To Logout with  the Vault
        /// </summary>
        [CommandMethod("VaultLogout")]
        public void HyDrawVaultLogout()
        {
            // Only the cached field is tested here; unlike the login command, it is not refreshed
            // from the stored settings first.
            if (m_connection == null)
            {
                MessageBox.Show(resmanager.GetString("YouAreAlreadyLoggedOut"), resmanager.GetString("LogOut"));
                return;
            }
            try
            {
                {
                    // Steps run in this order: log out the session, close every connection, show
                    // the logout form, clear m_connection, and switch the ribbon to its logged-out
                    // layout. An exception at any step skips the remaining ones and is shown to
                    // the user, so m_connection can stay set after a failed logout.
                    AutodeskVault.Logout(m_connection);
                    AutodeskVault.CloseAllConnections();
                    FLogout logout = new FLogout();
                    Application.ShowModalDialog(logout);
                    logout = null;
                    m_connection = null;
                    VaultCUI("LOGOUT");
                }                
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, resmanager.GetString("HydrawVault"));
            }
        }

        #endregion Login

        #region About Vault

        /// <summary>
        /// To show the About Window of HyDraw Vault plugin
        /// </summary>
        [CommandMethod("VaultAbout")]
        public void HyDrawVaultAbout()
        {
            // Any exception from building or showing the About form is ignored.
            try
            {
                FAboutVault frm = new FAboutVault();
                frm.ShowDialog();
            }
            catch (Exception)
            {
            }
        }

        #endregion About Vault

        #region Check In

        /// <summary>
        /// Check in the currently open file to Vault
        /// </summary>
        [CommandMethod("VaultCheckIn", CommandFlags.Session)]
        public void HyDrawVaultCheckIn()
        {
            // The login guard used by every vault command: a null connection brings up the login
            // form, and the command ends when no session results.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }

            // CommandFlags.Session makes the command run in the application context, which lets
            // the branches below lock, close and reopen documents. doc is the drawing that was
            // active when the command started.
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            // A read-only drawing cannot be saved in place, so check-in stops before any vault
            // lookup or save prompt.
            if (doc.IsReadOnly)
            {
                MessageBox.Show(resmanager.GetString("FileIsWriteProtected"), resmanager.GetString("HydrawVault"));
                return;
            }

            // The ribbon button's enabled state is the permission check. If the vault tab or the
            // button cannot be found, the action is blocked as well.
            if (RibbonButtonEnabled("ID_VAULTCHECKIN") == false)
            {
                MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), resmanager.GetString("HydrawVault"));
                return;
            }

            // CheckFileForSave is false for a drawing that has never been saved under a name or
            // that has unsaved changes. The user must answer Yes to save before check-in
            // continues, and No or Cancel ends the command.
            if (CheckFileForSave() == false)
            {
                DialogResult dlgResult = MessageBox.Show(resmanager.GetString("FileMustBeSavedBeforeItCanBeCheckedIn") + " " + resmanager.GetString("SaveAndContinue"), resmanager.GetString("HydrawVault"), MessageBoxButtons.YesNoCancel);

                if (dlgResult == DialogResult.No || dlgResult == DialogResult.Cancel)
                    return;

                if (dlgResult == DialogResult.Yes)
                {
                    //Save işlemi
                    //If File is Save or Save as then save
                    //If Drawing then Save As
                    object drawingTitle = Application.GetSystemVariable("DWGTITLED");
                    //Open the Save As dialog with the Autocad drawing as default file name
                    if (Convert.ToInt16(drawingTitle) != 0)
                    {
                        // A drawing that already has a name is saved to its own path under a
                        // document lock. A DXF drawing is written to a temporary DXF in the same
                        // folder instead of over the open file. Any exception is shown and ends
                        // the command.
                        try
                        {
                            if (!doc.IsReadOnly)
                            {
                                // In session context, writes to a document's database need an
                                // explicit document lock, which the using block releases when it
                                // ends.
                                using (doc.LockDocument())
                                {
                                    if (Path.GetExtension(doc.Name) == ".dxf")
                                    {
                                        // The argument 16 is the number of decimal places written
                                        // to the DXF. The temporary name is fixed, so each DXF
                                        // save in this folder writes over the same file.
                                        doc.Database.DxfOut(Path.GetDirectoryName(doc.Name) + "\\tempDXFVaultfile.dxf", 16, DwgVersion.Current);
                                    }
                                    else
                                    {
                                        // Saving to doc.Name keeps the drawing where it is. The
                                        // true argument asks AutoCAD to rename the previous file
                                        // as a backup.
                                        doc.Database.SaveAs(doc.Name, true, DwgVersion.Current, doc.Database.SecurityParameters);
                                    }

                                }
                            }
                            else
                            {
                                MessageBox.Show(resmanager.GetString("FileIsWriteProtected"), resmanager.GetString("HydrawVault"));
                                return;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, resmanager.GetString("HydrawVault"));
                            return;
                        }
                    }
                    else
                    {
                        // An untitled drawing gets a Save As dialog that starts in My Documents
                        // and offers DWG, DWS, DWT and DXF, with DWG chosen first. Cancelling the
                        // dialog or returning an empty name ends the command.
                        SaveFileDialog saveAsDialog = new SaveFileDialog();
                        saveAsDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                        saveAsDialog.Title = resmanager.GetString("SaveDrawingAs");
                        saveAsDialog.CheckPathExists = true;
                        saveAsDialog.DefaultExt = "dwg";
                        saveAsDialog.Filter = resmanager.GetString("Drawing") + " (*.dwg)|*.dwg|" + resmanager.GetString("Standards") + " (*.dws)|*.dws|" + resmanager.GetString("DrawingTemplate") + " (*.dwt)|*.dwt|" + resmanager.GetString("DXF") + " (*.dxf)|*.dxf";
                        saveAsDialog.FilterIndex = 1;
                        saveAsDialog.RestoreDirectory = true;
                        saveAsDialog.FileName = doc.Name;
                        DialogResult result = saveAsDialog.ShowDialog();

                        if (result == DialogResult.OK)
                        {
                            string fileName = saveAsDialog.FileName;

                            if (fileName == String.Empty)
                                return;

                            // The DXF test matches either the open file's extension or '.dxf'
                            // anywhere in the chosen name after lower-casing. For example, a
                            // chosen name of Plan.DXF becomes plan.dxf and so takes the DXF path.
                            if (Path.GetExtension(doc.Name) == ".dxf" || saveAsDialog.FileName.ToLower().Contains(".dxf"))
                            {
                                // FILEDIA is stored, set to 0 while the DXF is written, the
                                // drawing is closed without saving and the new file is opened,
                                // then restored to its stored value. doc is replaced by the
                                // reopened document, so the steps below work on the DXF.
                                object fileDialog = Application.GetSystemVariable("FILEDIA");
                                Application.SetSystemVariable("FILEDIA", 0);
                                doc.Database.DxfOut(saveAsDialog.FileName, 16, DwgVersion.Current);
                                doc.CloseAndDiscard();
                                DocumentCollection acDocMgr = Application.DocumentManager;
                                doc = acDocMgr.Open(saveAsDialog.FileName, false);
                                Application.SetSystemVariable("FILEDIA", fileDialog);

                            }
                            else
                            {
                                // Other choices are saved with SaveAs to the chosen path, and doc
                                // keeps referring to the same open document.
                                doc.Database.SaveAs(saveAsDialog.FileName, true, DwgVersion.Current, doc.Database.SecurityParameters);
                            }
                        }
                        else
                            return;
                    }
                }

            }

            // An unnamed document leaves both strings empty, and the vault lookup below is then
            // made with an empty folder and file name.
            string fileName1 = string.Empty;
            string folderName = string.Empty;
            //Get the Name and Path of the opened file
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                fileName1 = System.IO.Path.GetFileName(doc.Name);
                folderName = System.IO.Path.GetDirectoryName(doc.Name);
            }

            // SelectedFileInfo is null when the drawing is not in the vault. Otherwise its
            // IsLocked and IsCheckedOut flags pick one of the four branches below.
            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, fileName1.Trim(), m_connection);
            bool dwgInrootFolder = false;
            Folder rootfolder = m_connection.FolderManager.RootFolder;

            // The working folder mapped to the vault root decides whether the drawing lies inside
            // the local workspace, which changes the form shown for a new file.
            string localpath = AutodeskVault.GetLocalWorkingFolder(m_connection, rootfolder.ToString());
            // When the working folder string is exactly one character longer than the drawing's
            // folder, its last character is dropped. For example, C:\Work\ (8 characters) against
            // C:\Work (7) becomes C:\Work, so a drawing stored directly in the working folder
            // passes the prefix test below.
            if (localpath.Length - folderName.Length == 1)
            {
                localpath = localpath.Remove(localpath.Length - 1, 1);
            }

            // The file counts as inside the working folder when its folder path starts with the
            // working folder path, in any case, subfolders included.
            if (folderName.StartsWith(localpath, StringComparison.OrdinalIgnoreCase))
                dwgInrootFolder = true;

            // Wraps AutoCAD's main window so the forms below open as its children; it is released
            // once they are shown.
            IntPtr windowHandle = Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle;
            NativeWindow window = new NativeWindow();
            window.AssignHandle(windowHandle);

            long versioncount = 0;

            // A drawing not yet in the vault. Outside the working folder, FAddNewFolder is shown
            // non-modally with the folder dictionary. Inside it, FCheckIn is shown as a modal
            // child of the AutoCAD window with the full path and a null iteration.
            if (SelectedFileInfo == null)
            {
                versioncount = 0;
                if (!dwgInrootFolder)
                {
                    // The folder dictionary is built from the connection with the argument 1, the
                    // same call the Open command uses.
                    Dictionary<string, String> dictionary = AutodeskVault.AddFolderInDictionaryforopen(1, m_connection);
                    FAddNewFolder folderform = new FAddNewFolder(dwgInrootFolder, dictionary, m_connection, window);
                    folderform.Show(window);
                    folderform = null;
                }
                else
                {                    
                    FCheckIn folderform = new FCheckIn(doc.Name, true, dwgInrootFolder, m_connection, window, SelectedFileInfo);
                    folderform.ShowDialog(window);
                    folderform = null;
                }
            }
            else if (!SelectedFileInfo.IsLocked && SelectedFileInfo.IsCheckedOut)
            {
                //It is checked out in the Vault
                versioncount = AutodeskVault.getFileVersionCount(m_connection, SelectedFileInfo.EntityMasterId);

                //CheckIn
                using (doc.LockDocument())
                {
                    // Same save as the titled-drawing path: a DXF goes to the temporary DXF next
                    // to it, and any other drawing is saved in place, before the check-in form
                    // opens.
                    if (Path.GetExtension(doc.Name) == ".dxf")
                    {
                        doc.Database.DxfOut(Path.GetDirectoryName(doc.Name) + "\\tempDXFVaultfile.dxf", 16, DwgVersion.Current);
                    }
                    else
                    {
                        doc.Database.SaveAs(doc.Name, true, DwgVersion.Current, doc.Database.SecurityParameters);
                    }
                }
                //Open form to select/Add properties etc.

                FCheckIn folderform = new FCheckIn("",true, false, m_connection, window, SelectedFileInfo);
                // Unlike the new-file branch, FCheckIn gets an empty path, false for the
                // working-folder flag, and the found iteration, and it is shown modally over the
                // wrapped AutoCAD window.
                folderform.ShowDialog(window);
                folderform = null;
            }
            else if (SelectedFileInfo.IsLocked)
            {
                // Reached for any locked file, whether it is checked out or not, because the
                // branch above only takes unlocked files.
                MessageBox.Show(resmanager.GetString("FileIsLockedInTheVault"), resmanager.GetString("HydrawVault"));
                window.ReleaseHandle();
                return;
            }
            else
            {
                // Reached only for a file that is neither locked nor checked out, which means it
                // is already checked in. As in the locked case, the window handle is released
                // before returning.
                MessageBox.Show(resmanager.GetString("FileIsAlreadyCheckedIntoTheVault"), resmanager.GetString("HydrawVault"));
                window.ReleaseHandle();
                return;
            }
            window.ReleaseHandle();
        }

        /// <summary>
        /// Sets the ribbon after a check-in when the active drawing is still the one named
        /// prevfilename and its vault version count has grown beyond prevcount. For example,
        /// prevcount 3 and a new count of 4 give CHECKIN when the file is no longer checked out,
        /// and CHECKOUT when it still is. An unnamed or different drawing, a file missing from the
        /// vault, or an unchanged count leaves the ribbon as it is.
        /// </summary>
        private void Updatecheckincui(long prevcount, string prevfilename)
        {
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (acDoc != null)
            {
                string FileName = string.Empty;
                string folderName = string.Empty;
                //Get the Name and Path of the opened file
                if (!string.IsNullOrWhiteSpace(acDoc.Name))
                {
                    FileName = System.IO.Path.GetFileName(acDoc.Name);
                    folderName = System.IO.Path.GetDirectoryName(acDoc.Name);
                }
                else
                    return;

                // The comparison is ordinal and case-sensitive, so Plan.dwg and plan.dwg count as
                // different files and the method returns early.
                if (!FileName.Equals(prevfilename))
                    return;

                FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);

                if (SelectedFileInfo != null)
                {
                    int Count = AutodeskVault.getFileVersionCount(m_connection, SelectedFileInfo.EntityMasterId);

                    if (Count > prevcount)
                    {
                        if (!SelectedFileInfo.IsCheckedOut)
                            VaultCUI("CHECKIN");
                        else
                            VaultCUI("CHECKOUT");
                    }
                }

            }
        }



        #endregion Check In

        #region Check Out

        /// <summary>
        /// Method to checkout a file
        /// </summary>
        [CommandMethod("VaultCheckOut", CommandFlags.Session)]
        public void HyDrawVaultCheckOut()
        {
            // The same login guard as check-in: the command ends when no session can be
            // established.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }
            // The save state is read before anything changes. It is later combined with
            // NumberOfSaves to decide whether the user must be asked about local work.
            bool drawingsavestate = CheckFileForSave();

            string FileName = string.Empty;
            string folderName = string.Empty;
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            //Get the Name and Path of the opened file
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                FileName = System.IO.Path.GetFileName(doc.Name);
                folderName = System.IO.Path.GetDirectoryName(doc.Name);
            }

            // Three outcomes: not in the vault, already checked out, or available. Only an
            // available file goes on to the lock and ribbon checks.
            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);

            if (SelectedFileInfo == null)
                MessageBox.Show(resmanager.GetString("FileNotFoundInVault"), resmanager.GetString("CheckOut"));
            else if (SelectedFileInfo.IsCheckedOut)
                MessageBox.Show(resmanager.GetString("FileIsAlreadyCheckedOut"), resmanager.GetString("CheckOut"));
            else
            {
                //Vault Object

                if (SelectedFileInfo.IsLocked)
                {
                    MessageBox.Show(resmanager.GetString("FileIsLockedInTheVault"), resmanager.GetString("HydrawVault"));
                    return;
                }
                if (RibbonButtonEnabled("ID_VAULTCHECKOUT") == false)
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), resmanager.GetString("CheckOut"));
                    return;
                }
                else
                {
                    DocumentCollection AcDocumentManager = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
                    Document AcOpenDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    // GetLocalFilePath reads the active document, so the path is taken now, before
                    // any branch below closes the drawing.
                    string localPath = GetLocalFilePath();
                    // The overwrite question is asked when the drawing has unsaved changes or has
                    // been saved at least once since it was opened (NumberOfSaves above 0). A
                    // drawing opened and left untouched skips it.
                    if (!drawingsavestate || doc.Database.NumberOfSaves > 0)
                    {
                        DialogResult dlgResult = MessageBox.Show(resmanager.GetString("YourFileHasUnsavedChangesDoYouWantToOverwriteDataFromVault"), resmanager.GetString("CheckOut"), MessageBoxButtons.YesNoCancel);
                        // Cancel leaves the drawing open as it is, and the file is not checked
                        // out.
                        if (dlgResult == DialogResult.Cancel)
                        {
                            //Do Not Checkout Document.
                        }
                        else if (dlgResult == DialogResult.Yes)
                        {
                            //Ovewrite Local File.
                            AcOpenDocument.CloseAndDiscard();
                            // Overwrite path: the drawing has just been closed without saving, the
                            // local file loses its read-only attribute so it can be deleted, and
                            // the vault copy is checked out and downloaded. The file is then
                            // reopened writable as the active and current document.
                            if (System.IO.File.Exists(localPath))
                            {
                                System.IO.File.SetAttributes(localPath, System.IO.FileAttributes.Normal);
                                System.IO.File.Delete(localPath);
                            }
                            AutodeskVault.checkoutanddownloadfiles(m_connection, SelectedFileInfo, "");
                            Document newDocument = AcDocumentManager.Open(localPath, false);
                            AcDocumentManager.MdiActiveDocument = newDocument;
                            AcDocumentManager.CurrentDocument = newDocument;
                            return;
                        }
                        else if (dlgResult == DialogResult.No)
                        {
                            //Save local file as new file
                            if (AcOpenDocument.IsReadOnly)
                            {
                                // Keep-local path for a read-only drawing: the local file's
                                // read-only attribute is cleared so the save below can write over
                                // it. The drawing is then saved, closed, checked out and reopened
                                // writable.
                                if (System.IO.File.Exists(localPath))
                                {
                                    File.SetAttributes(localPath, FileAttributes.Normal);
                                }

                                // For a DXF, the content goes to tempDXFVaultfile.dxf in the
                                // drawing's folder. After the document is closed, that file
                                // replaces the original under its own name: for example, Plan.dxf
                                // is deleted and tempDXFVaultfile.dxf is renamed Plan.dxf.
                                bool isdxf = false;
                                if (System.IO.Path.GetExtension(doc.Name) == ".dxf")
                                {
                                    AcOpenDocument.Database.DxfOut(System.IO.Path.GetDirectoryName(AcOpenDocument.Name) + "\\tempDXFVaultfile.dxf", 16, DwgVersion.Current);
                                    isdxf = true;
                                }
                                else
                                {
                                    AcOpenDocument.Database.SaveAs(AcOpenDocument.Name, DwgVersion.Current);
                                }
                                // The document is closed and disposed before the DXF file on disk
                                // is replaced, and the reopen further down uses the local path
                                // taken earlier.
                                AcOpenDocument.CloseAndDiscard();
                                AcOpenDocument.Dispose();
                                if (isdxf)
                                {
                                    if (File.Exists(Path.Combine(folderName, FileName)))
                                    {
                                        File.Delete(Path.Combine(folderName, FileName));
                                    }
                                    File.Move(Path.Combine(folderName, "tempDXFVaultfile.dxf"), Path.Combine(folderName, FileName));
                                }                                
                                // The iteration is looked up again after the local file changed.
                                // The file is then checked out with checkoutfiles rather than
                                // checkoutanddownloadfiles, and the saved local file is opened.
                                SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);
                                AutodeskVault.checkoutfiles(m_connection, SelectedFileInfo, "");
                                Document newDocument = AcDocumentManager.Open(localPath, false);
                                AcDocumentManager.MdiActiveDocument = newDocument;
                                AcDocumentManager.CurrentDocument = newDocument;
                                return;
                            }
                            else
                            {
                                // A writable drawing is checked out where it is, without closing
                                // or reopening it, and the ribbon is refreshed.
                                AutodeskVault.checkoutfiles(m_connection, SelectedFileInfo, "");
                                VaultEventHandler.UpdateUIforVault();
                            }
                        }

                    }
                    else
                    {
                        // No local changes to protect: a read-only drawing is closed, checked out
                        // and reopened writable from the local path, while a writable one is
                        // checked out in place.
                        if (AcOpenDocument.IsReadOnly)
                        {
                            AcOpenDocument.CloseAndDiscard();
                            AcOpenDocument.Dispose();
                            SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);
                            AutodeskVault.checkoutfiles(m_connection, SelectedFileInfo, "");
                            Document newDocument = AcDocumentManager.Open(localPath, false);
                            AcDocumentManager.MdiActiveDocument = newDocument;
                            AcDocumentManager.CurrentDocument = newDocument;
                        }
                        else
                        {
                            AutodeskVault.checkoutfiles(m_connection, SelectedFileInfo, "");
                            VaultEventHandler.UpdateUIforVault();
                        }

                    }

                }

            }

        }

        /// <summary>
        /// This method will be called to refresh once the CheckIn-Checkout dialog box is closed eventhough
        /// there is not change in file content
        /// </summary>
        public static void HyDrawVaultCheckOut_ChangeInCheckInState()
        {
            // The full name is kept before the document is closed, because the reopen below needs
            // it.
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            string DocumentName = doc.Name;
            //Get the Name and Path of the opened file
            string FileName = string.Empty;
            string folderName = string.Empty;
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                FileName = System.IO.Path.GetFileName(doc.Name);
                folderName = System.IO.Path.GetDirectoryName(doc.Name);
            }
            // Under a ProtectedAutoWrite lock, the file's read-only attribute is cleared so it can
            // be reopened writable, any running command is cancelled, and the document is closed
            // without saving.
            using (doc.LockDocument(DocumentLockMode.ProtectedAutoWrite, null, null, false))
            {
                File.SetAttributes(doc.Name, FileAttributes.Normal);
                // A running command other than CD is cancelled by sending two Ctrl+C characters
                // (char 3). An empty CommandInProgress means no command is running, and nothing is
                // sent.
                if (doc.CommandInProgress != "" && doc.CommandInProgress != "CD")
                    doc.SendStringToExecute(Convert.ToString((char)3) + Convert.ToString((char)3), true, false, false);
                if (doc.IsReadOnly)
                    doc.CloseAndDiscard();
                doc.CloseAndDiscard();
                doc.Dispose();
            }
            DocumentCollection AcDocumentManager = Application.DocumentManager;
            // The same path is reopened writable and made the active and current document. Only
            // then is the file looked up in the vault and checked out.
            Document AcOpenDocument = AcDocumentManager.Open(DocumentName, false);
            AcDocumentManager.MdiActiveDocument = AcOpenDocument;
            AcDocumentManager.CurrentDocument = AcOpenDocument;
            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);
            AutodeskVault.checkoutfiles(m_connection, SelectedFileInfo, "");
        }

        #endregion Check Out

        #region Undo Check Out

        /// <summary>
        /// Takes the file out of the checkout state
        /// </summary>
        [CommandMethod("VAULTUNDOCHECKOUT", CommandFlags.Session)]
        public void HyDrawVaultUndoCheckOut()
        {
            // The same login guard as the other commands.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }
            // The save state, NumberOfSaves and a checksum comparison together decide whether
            // undoing the checkout could lose local work.
            bool drawingsavestate = CheckFileForSave();

            string FileName = string.Empty;
            string foldername = string.Empty;

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            //Get the Name and Path of the opened file
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                FileName = System.IO.Path.GetFileName(doc.Name);
                foldername = System.IO.Path.GetDirectoryName(doc.Name);
            }

            //Vault Object
            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(foldername, FileName.Trim(), m_connection);
            bool actionconf = true;
            if (SelectedFileInfo == null)
                MessageBox.Show(resmanager.GetString("FileNotFoundInVault"), resmanager.GetString("UndoCheckOut"));
            else if (!SelectedFileInfo.IsCheckedOut)
                MessageBox.Show(resmanager.GetString("YouDoNotHaveTheFileCheckedOut"), resmanager.GetString("UndoCheckOut"));
            else
            {
                // The CRC32 of the local file is compared with the checksum the vault holds for
                // the iteration, and equal values mark the local copy as unchanged. Any failure,
                // such as an empty or unreadable path, leaves IsFileSame false, so the user is
                // asked.
                string localpath = GetLocalFilePath();
                bool IsFileSame = false;
                try
                {
                    Checksum chk = new Checksum();
                    int checkin_checksum = chk.CalcCRC32(localpath);
                    if (SelectedFileInfo.Checksum == checkin_checksum)
                    {
                        IsFileSame = true;
                    }
                }
                catch
                {

                }
                // The question is asked when the drawing is unsaved, was saved since opening, or
                // differs from the vault copy. Only an untouched drawing whose checksum matches
                // skips it.
                if (!drawingsavestate || doc.Database.NumberOfSaves > 0 || !IsFileSame)
                {
                    DialogResult dlgResult = MessageBox.Show(resmanager.GetString("YourFileHasUnsavedChangesDoYouWantToOverwriteDataFromVault"), resmanager.GetString("UndoCheckOut"), MessageBoxButtons.YesNoCancel);

                    if (dlgResult == DialogResult.Cancel)
                        actionconf = false;

                    // Yes undoes the checkout with true and replaces the local file with the vault
                    // copy, which is opened read-only.
                    if (dlgResult == DialogResult.Yes)
                    {

                        AutodeskVault.UndoCheckOut(m_connection, SelectedFileInfo, true);

                        CloseCurrent_And_OpenLatestVaultFile(doc);
                    }

                    else if (dlgResult == DialogResult.No)
                    {
                        {
                            // No undoes the checkout with false, saves the open drawing locally (a
                            // DXF to the temporary file), and sets the ribbon to the INVALIDFILE
                            // layout, so the drawing stays open with its local changes.
                            AutodeskVault.UndoCheckOut(m_connection, SelectedFileInfo, false);
                            if (System.IO.Path.GetExtension(doc.Name) == ".dxf")
                            {
                                doc.Database.DxfOut(System.IO.Path.GetDirectoryName(doc.Name) + "\\tempDXFVaultfile.dxf", 16, DwgVersion.Current);
                            }
                            else
                            {
                                doc.Database.SaveAs(doc.Name, true, DwgVersion.Current, doc.Database.SecurityParameters);
                            }
                        }
                        VaultCUI("INVALIDFILE");
                    }
                }
                else
                {
                    // Nothing local would be lost: the checkout is undone with false and the
                    // drawing is replaced by the vault copy, opened read-only.
                    AutodeskVault.UndoCheckOut(m_connection, SelectedFileInfo, false);

                    CloseCurrent_And_OpenLatestVaultFile(doc);

                }
            }
        }

        /// <summary>
        /// Closes the drawing without saving and reopens the same local file read-only as the
        /// active and current document. The local path is resolved before the close, because
        /// GetLocalFilePath reads the active document.
        /// </summary>
        private void CloseCurrent_And_OpenCurrentInReadOnly(Document doc)
        {

            string FileName = System.IO.Path.GetFileName(doc.Name);
            string FolderName = System.IO.Path.GetDirectoryName(doc.Name);
            string localPath = GetLocalFilePath();

            DocumentCollection AcDocumentManager = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;

            doc.CloseAndDiscard();
            Document AcOpenDocument = AcDocumentManager.Open(localPath, true);
            AcDocumentManager.MdiActiveDocument = AcOpenDocument;
            AcDocumentManager.CurrentDocument = AcOpenDocument;
        }

        #endregion Undo Check Out

        #region Refresh

        /// <summary>
        /// Refreshes the open file in AutoCAD
        /// </summary>
        [CommandMethod("VaultRefresh", CommandFlags.Session)]
        public void HyDrawRefresh()
        {
            // The same login guard as the other commands.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            //Get the Name and Path of the opened file
            string folderName = string.Empty;
            string fileName = string.Empty;
            string openFileName = doc.Name;
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                folderName = System.IO.Path.GetDirectoryName(doc.Name);
                fileName = System.IO.Path.GetFileName(doc.Name);
            }

            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, fileName.Trim(), m_connection);

            // Refresh needs a file that is in the vault and an enabled refresh button. Either
            // failure ends the command before anything is closed.
            if (SelectedFileInfo == null)
            {
                MessageBox.Show(resmanager.GetString("FileNotFoundInVault"), resmanager.GetString("FileStatus"));
                return;
            }
            else if (!RibbonButtonEnabled("ID_VAULTREFRESH"))
            {
                MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), "Refresh");
                return;
            }


            // Unsaved changes, or saves made since opening, need confirmation because the drawing
            // is closed without saving below. No and Cancel both end the command.
            if (CheckFileForSave() == false || doc.Database.NumberOfSaves > 0)
            {
                DialogResult refreshDialogResult = MessageBox.Show(resmanager.GetString("YourFileHasUnsavedChangesDoYouWantToOverwriteDataFromVault"), resmanager.GetString("FileStatus"), MessageBoxButtons.YesNoCancel);
                if (refreshDialogResult == DialogResult.No || refreshDialogResult == DialogResult.Cancel)
                    return;
            }


            DocumentCollection docMain = Application.DocumentManager;

            // The drawing is closed without saving before the download writes the local file.
            // openFileName, taken earlier, is what gets reopened.
            doc.CloseAndDiscard();

            // The latest iteration of the open revision is downloaded when one is found. Otherwise
            // the iteration matching the local file is downloaded.
            FileIteration targetfileiteration = AutodeskVault.GetlatestFileIterationOfCurrentOpenRevision(m_connection, SelectedFileInfo);
            if (targetfileiteration == null)
            {
                AutodeskVault.Downloadfiles(m_connection, SelectedFileInfo);
            }
            else
                AutodeskVault.Downloadfiles(m_connection, targetfileiteration);

            Document reopened;

            // The checkout state comes from SelectedFileInfo as read before the download. A file
            // checked out on this machine is made writable and opened for editing. Any other file
            // is marked read-only on disk and opened read-only.
            if (SelectedFileInfo.CheckedOutMachine == Environment.MachineName)
            {
                File.SetAttributes(openFileName, FileAttributes.Normal);
                reopened = Application.DocumentManager.Open(openFileName,false);
            }
            else
            {
                File.SetAttributes(openFileName, FileAttributes.ReadOnly);
                reopened = Application.DocumentManager.Open(openFileName,true);
            }

            docMain.MdiActiveDocument = reopened;
            docMain.CurrentDocument = reopened;
            VaultEventHandler.UpdateUIforVault();
        }


        #endregion

        #region Open

        /// <summary>
        /// To open the file from Vault
        /// </summary>
        [CommandMethod("VaultOpen", CommandFlags.Session)]
        public void HyDrawVaultOpen()
        {
            // log receives progress messages and the folder-load time throughout the command.
            log("open start");
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }
            log("login success");
            // The stopwatch times only the folder dictionary build, and the elapsed milliseconds
            // are passed to log.
            System.Diagnostics.Stopwatch s1 = System.Diagnostics.Stopwatch.StartNew();
            Dictionary<string, String> dictionary = AutodeskVault.AddFolderInDictionaryforopen(1, m_connection);
            s1.Stop();

            log("FolderTime :- " + s1.ElapsedMilliseconds.ToString());

            // OpenVault gets the folder dictionary and the connection. After the dialog closes,
            // the references are dropped, the ribbon is refreshed, and focus returns to the
            // AutoCAD main window.
            OpenVault openwindow = new OpenVault(dictionary, m_connection);
            log("Open Object created");

            openwindow.ShowDialog();
            log("open dialogue shown");
            dictionary = null;
            openwindow = null;
            VaultEventHandler.UpdateUIforVault();
            log("UpdateUIforVault");
            Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Focus();
            log(" command completed");

        }
        #endregion Open

        #region Explorer
        /// <summary>
        /// To Open window in the Vault Explorer
        /// </summary>
        [CommandMethod("VAULTEXPLORER", CommandFlags.Session)]
        public void HyDrawVaultExplorer()
        {
        }
        #endregion Explorer

        #region Go to Workspace

        /// <summary>
        /// To Go the Local Workspace
        /// </summary>
        [CommandMethod("VAULTGOTOWORKSPACE", CommandFlags.Session)]
        public void HyDrawVaultGoToWorkspace()
        {
            // The same login guard as the other commands.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            string fullpath = Path.GetFullPath(doc.Name);
            string folderName = Path.GetDirectoryName(doc.Name);
            string fileName = Path.GetFileName(doc.Name);

            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, fileName.Trim(), m_connection);

            // The working folder mapped to the vault root is the fallback location when the
            // drawing is not in the vault or its own folder no longer exists.
            Folder rootfolder = m_connection.FolderManager.RootFolder;

            string localpath = AutodeskVault.GetLocalWorkingFolder(m_connection, rootfolder.ToString());

            // Not in the vault: the working folder is opened when it exists. Otherwise the error
            // names the parent of the working folder path.
            if (SelectedFileInfo == null)
            {
                if (Directory.Exists(localpath))
                {
                    ProcessStart(localpath);
                }
                else
                {
                    MessageBox.Show(resmanager.GetString("FolderNotFound") + ": " + Path.GetDirectoryName(localpath), resmanager.GetString("VaultAddInError"));
                }
            }
            else
            {
                // In the vault: the drawing's own folder is opened with a trailing backslash, with
                // the working folder as a fallback. If neither exists, the error names the parent
                // of the drawing's folder.
                if (Directory.Exists(folderName))
                {
                    ProcessStart(folderName + "\\");
                }
                else if (Directory.Exists(localpath))
                {
                    ProcessStart(localpath);
                }
                else
                {
                    MessageBox.Show(resmanager.GetString("FolderNotFound") + ": " + Path.GetDirectoryName(folderName), resmanager.GetString("VaultAddInError"));
                }
            }
            VaultEventHandler.UpdateUIforVault();
        }

        /// <summary>
        /// Opens the given folder or link with the shell
        /// </summary>
        public void ProcessStart(string strUrl)
        {
            // UseShellExecute hands the string to the Windows shell, so a folder path opens in the
            // file explorer and a link opens in the default handler for it.
            ProcessStartInfo startInfo = new ProcessStartInfo() { FileName = strUrl, UseShellExecute = true };
            Process.Start(startInfo);
        }

        #endregion Go to Workspace

        #region Change Category

        /// <summary>
        /// Method to add/Change Category of the file
        /// </summary>
        [CommandMethod("VaultChangeCategory", CommandFlags.Session)]
        public void HyDrawVaultChangeCategory()
        {
            // The same login guard as the other commands.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }

            // The save state is read before the vault lookup and only matters for the
            // unsaved-changes check below.
            bool drawingsavestate = CheckFileForSave();
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            string FileName = string.Empty;
            string folderName = string.Empty;
            //Get the Name and Path of the opened file
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                FileName = System.IO.Path.GetFileName(doc.Name);
                folderName = System.IO.Path.GetDirectoryName(doc.Name);
            }

            //Vault Object

            try
            {
                // Checks run in order: missing or checked out, then locked, then unsaved while
                // VaultEventHandler.CheckOutMessageShown is set, then the ribbon button. The first
                // three refresh the ribbon before returning; the button check does not.
                FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);
                if ((SelectedFileInfo == null) || (SelectedFileInfo.IsCheckedOut)) //File not checked in.
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformedFileShouldBeCheckedIn"), resmanager.GetString("ChangeCategory"));
                    VaultEventHandler.UpdateUIforVault();
                    return;
                }
                else if (SelectedFileInfo.IsLocked) //File is locked
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformedFileIsInLockedState"), resmanager.GetString("ChangeCategory"));
                    VaultEventHandler.UpdateUIforVault();
                    return;
                }
                else if (!SelectedFileInfo.IsCheckedOut && !drawingsavestate && VaultEventHandler.CheckOutMessageShown) //Unsaved changes on filedocument. 
                {
                    MessageBox.Show(resmanager.GetString("FileRequiresToBeSavedAndCheckedIn"), resmanager.GetString("ChangeCategory"));
                    VaultEventHandler.UpdateUIforVault();
                    return;
                }
                else if (RibbonButtonEnabled("ID_VAULTCHANGECATEGORY") == false)
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), resmanager.GetString("ChangeCategory"));
                    return;
                }

                // The form gets the connection and the checked-in iteration. An exception from the
                // lookup, the checks or the form is reported with a fixed check-in-state message
                // instead of the exception text.
                ChangeCategory frmchangecategory = new ChangeCategory(m_connection, SelectedFileInfo);
                frmchangecategory.ShowDialog();
                frmchangecategory = null;
                
            }
            catch (Exception)
            {
                MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformedPleaseCheckFileIsInCheckedInState"), resmanager.GetString("ChangeCategory"));
            }

        }
        #endregion

        #region ChangeState

        /// <summary>
        /// Method to change state of the file
        /// </summary>
        [CommandMethod("VaultChangeState", CommandFlags.Session)]
        public void HyDrawVaultChangeState()
        {
            // The same login guard as the other commands.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            string FileName = string.Empty;
            string folderName = string.Empty;
            //Get the Name and Path of the opened file
            if (!string.IsNullOrWhiteSpace(doc.Name))
            {
                FileName = System.IO.Path.GetFileName(doc.Name);
                folderName = System.IO.Path.GetDirectoryName(doc.Name);
            }

            try
            {
                FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);
                if (SelectedFileInfo == null)
                {
                    MessageBox.Show(resmanager.GetString("FileDoesNotExistInTheVault"), resmanager.GetString("ChangeStateCAP"));
                    return;
                }
                else if (SelectedFileInfo.IsCheckedOut)
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformedFileShouldBeCheckedIn"), resmanager.GetString("ChangeStateCAP"));
                    return;
                }
                else
                {
                    //Changestate message is not shown for other Vault client so the changestate is not allowed
                    //whenn the local copy is not latestversion
                    FileIteration targetfileiteration = AutodeskVault.GetlatestFileIterationOfCurrentOpenRevision(m_connection, SelectedFileInfo);

                    // A null latest iteration skips the version comparison, and the command goes
                    // on to the ribbon check.
                    if (targetfileiteration != null)
                    {
                        //check to see if the local copy is not the latest version
                        if (targetfileiteration.VersionNumber != SelectedFileInfo.VersionNumber)
                        {
                            // For example, a local version 5 against a latest version 7 of the
                            // same revision stops the command here.
                            MessageBox.Show(resmanager.GetString("TheLocalCopyIsNotTheSameAsTheLatestVersionInVault"), resmanager.GetString("ChangeStateCAP"));
                            return;
                        }
                    }

                    if (RibbonButtonEnabled("ID_VAULTCHANGESTATE") == false)
                    {
                        MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), resmanager.GetString("ChangeStateCAP"));
                        return;
                    }

                    // Only a file that is in the vault, checked in, current with the latest
                    // version of its revision and enabled on the ribbon reaches the form.
                    ChangeState frmChangeState = new ChangeState(m_connection, SelectedFileInfo);
                    frmChangeState.ShowDialog();
                    frmChangeState = null;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, resmanager.GetString("ChangeStateCAP"));
            }
            // The ribbon is refreshed even when a check fails or an exception is shown.
            VaultEventHandler.UpdateUIforVault();
        }

        #endregion

        #region Revision

        /// <summary>
        /// Method to call the revision form.
        /// </summary>
        [CommandMethod("VaultRevise")]
        public void HyDrawVaultRevise()
        {
            // Revise: the file must be saved, be in the vault, be checked in and have its button
            // enabled. A failure is shown to the user.
            try
            {
                if (m_connection == null)
                {
                    if (login(true) == false) return;
                }

                // The save state is read before the vault lookup and is also passed to the revise
                // form.
                bool drawingsavestate = CheckFileForSave();
                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                string FileName = string.Empty;
                string folderName = string.Empty;
                //Get the Name and Path of the opened file
                if (!string.IsNullOrWhiteSpace(doc.Name))
                {
                    FileName = System.IO.Path.GetFileName(doc.Name);
                    folderName = System.IO.Path.GetDirectoryName(doc.Name);
                }
                FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, FileName.Trim(), m_connection);

                // The unsaved check comes before the not-found check and applies only while
                // VaultEventHandler.CheckOutMessageShown is set. An unsaved drawing is therefore
                // reported as needing a save even when it is not in the vault.
                if (!drawingsavestate && VaultEventHandler.CheckOutMessageShown) //Unsaved changes on filedocument.
                {
                    MessageBox.Show(resmanager.GetString("FileRequiresToBeSavedAndCheckedIn"), resmanager.GetString("Revise"));
                    return;
                }
                if (SelectedFileInfo == null)
                {
                    MessageBox.Show(resmanager.GetString("FileNotFoundInVault"), resmanager.GetString("Revise"));
                    return;
                }
                if (SelectedFileInfo.IsCheckedOut)
                {
                    MessageBox.Show(resmanager.GetString("CannotExecuteTheOperationWhenFileIsInCheckOutState"), resmanager.GetString("Revise"));
                    return;
                }
                else if (RibbonButtonEnabled("ID_VAULTREVISE") == false)
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), resmanager.GetString("Revise"));
                    return;
                }

                // The form gets the latest iteration of the open revision instead of the local
                // iteration, together with the save state and the file name, and is shown as an
                // AutoCAD modal dialog with opacity 0.
                FileIteration targetfileiteration = AutodeskVault.GetlatestFileIterationOfCurrentOpenRevision(m_connection, SelectedFileInfo);
                frmRevise frmrevise = new frmRevise(m_connection, targetfileiteration, drawingsavestate, FileName);
                frmrevise.Opacity = 0;
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmrevise);
                frmrevise = null;

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, resmanager.GetString("Revise"));
            }
        }

        /// <summary>
        /// Method to call the Get Revision Form
        /// </summary>
        [CommandMethod("VaultGetRevision", CommandFlags.Session)]
        public void HyDrawVaultGetRevision()
        {
            // The catch at the end ignores every exception, so any failure in this command ends it
            // without a message.
            try
            {
                if (m_connection == null)
                {
                    if (login(true) == false) return;
                }
                // Here the ribbon check comes first, before the document is read or the vault is
                // queried.
                if (RibbonButtonEnabled("ID_VAULTGETREVISION") == false)
                {
                    MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformed"), resmanager.GetString("HyDrawVault"));
                    return;
                }

                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                // The drawing counts as saved only when it is titled, unmodified and not saved
                // since it was opened. For example, a drawing saved once after opening has
                // NumberOfSaves 1, which gives false.
                bool drawingsavestate = CheckFileForSave() && doc.Database.NumberOfSaves <= 0;
                //Get the Name and Path of the opened file
                string fileName = string.Empty;
                string folderName = string.Empty;
                if (!string.IsNullOrWhiteSpace(doc.Name))
                {
                    fileName = System.IO.Path.GetFileName(doc.Name);
                    folderName = System.IO.Path.GetDirectoryName(doc.Name);
                }

                // The iteration is null when the drawing is not in the vault, and it is passed to
                // the form as it is, along with the local path, name, save state and document.
                FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(folderName, fileName.Trim(), m_connection);
                string sourcelocalpath = GetLocalFilePath();

                FGetRevision frmgetrevision = new FGetRevision(m_connection, SelectedFileInfo, sourcelocalpath,fileName, drawingsavestate, doc);
                frmgetrevision.Opacity = 0;
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmgetrevision);
                // After the dialog, the file at the local path is opened only when the form sets
                // OpenDownloadedFile and the file exists. The form's OpenInReadOnly decides the
                // read-only flag.
                if (frmgetrevision.OpenDownloadedFile)
                {
                    if (File.Exists(sourcelocalpath))
                    {
                        DocumentCollection docmgr = Application.DocumentManager;
                        Document acDoc = docmgr.Open(sourcelocalpath, frmgetrevision.OpenInReadOnly);
                        docmgr.MdiActiveDocument = acDoc;
                        docmgr.CurrentDocument = acDoc;
                    }
                }
                frmgetrevision = null;
            }
            catch
            {

            }
        }



        #endregion

        #region Options

        /// <summary>
        /// Method to call the Options form
        /// </summary>
        [CommandMethod("VaultOptions", CommandFlags.Session)]
        public void HydrawVaultOptions()
        {
            // No login guard here, so the form can receive a null connection. The form is disposed
            // in finally whether or not showing it threw, and the ribbon is refreshed afterwards.
            Vault_Options.Vault_Options window = null;

            try
            {
                window = new Vault_Options.Vault_Options(m_connection);
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(window);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, resmanager.GetString("HydrawVault"));
            }
            finally
            {
                if (window != null)
                {
                    window.Dispose();
                    window = null;
                }
            }
            VaultEventHandler.UpdateUIforVault();
        }

        #endregion

        /// <summary>
        /// Method to Create revision table
        /// </summary>
        [CommandMethod("VAULTREVISIONTABLE", CommandFlags.Session)]
        public void HyDrawVaultRevisionTable()
        {
            // The same login guard as the other commands.
            if (m_connection == null)
            {
                if (login(true) == false) return;
            }

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            //Get the Name and Path of the opened file
            string fileName = string.Empty;
            string directoryName = string.Empty;
            if (!String.IsNullOrWhiteSpace(doc.Name))
            {
                directoryName = System.IO.Path.GetDirectoryName(doc.Name);
                fileName = System.IO.Path.GetFileName(doc.Name);
            }

            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(directoryName, fileName.Trim(), m_connection);

            // Checks run in order: in the vault, not locked, has a revision scheme, and checked
            // out on this machine. The last test uses the non-short-circuit &, so both
            // IsCheckedOut and CheckedOutMachine are always read. Only a file passing all four
            // reaches the table build.
            if (SelectedFileInfo == null)
            {
                MessageBox.Show(resmanager.GetString("FileNotFoundInVault"), resmanager.GetString("FileStatus"));
                return;
            }
            else if (SelectedFileInfo.IsLocked)
            {
                MessageBox.Show(resmanager.GetString("ThisActionCanNotBePerformedFileIsLockedInVault"), resmanager.GetString("FileStatus"));
                return;
            }
            else if (SelectedFileInfo.RevisionInfo.IsNullRevision)
            {
                MessageBox.Show("'" + fileName + "' " + resmanager.GetString("HasNotBeenAssignedARevisionScheme"), resmanager.GetString("FileStatus"));
                return;
            }
            else if (SelectedFileInfo.IsCheckedOut & SelectedFileInfo.CheckedOutMachine == Environment.MachineName)
            {
                //Check if there are records of Revision Objects, if not Inform the user that there are no Revision Records .

                RevisionTable rt = new RevisionTable();
                try
                {


                    // CheckCreateRevisionTable gates the build. The file list for the iteration is
                    // gathered, filtered by the filter tab settings and then by the content tab
                    // settings, turned into a DataTable, and drawn only when it has at least one
                    // row.
                    if (rt.CheckCreateRevisionTable())
                    {
                        List<Autodesk.Connectivity.WebServices.File> files = rt.GetAllFilesForRevisionTable(m_connection, SelectedFileInfo);
                        files = rt.FilterFileFromFilterTab(files);
                        files = rt.FilterFileFromContentTab(m_connection, files);
                        DataTable dtrevision = rt.GetRevisionDataTable(m_connection, files);
                        if (dtrevision.Rows.Count > 0)
                            rt.CreateTable(dtrevision);
                        else
                            MessageBox.Show(resmanager.GetString("TheRequiredRevisionRecordsAreNotFoundAsPerYourSettingsOrRevisionNotAvailableForTheSelectedDrawingFile"), resmanager.GetString("CreateRevisionTable"));
                    }
                    else
                    {
                        MessageBox.Show(resmanager.GetString("TheActiveVaultHasNotBeenConfiguredWithRequiredIntegrationSettingsPleaseContactYourAdministrator"),resmanager.GetString("CreateRevisionTable"));
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, resmanager.GetString("CreateRevisionTable"));
                }
            }
            else
                MessageBox.Show(resmanager.GetString("FileIsNotCheckedOutToCurrentUserPleaseCheckOutTheFile"), resmanager.GetString("FileStatus"));
        }

        /// <summary>
        /// Method to call update file properties form
        /// </summary>
        [CommandMethod("VAULTUPDATEPROPERTY", CommandFlags.Session)]
        public void HyDrawVaultUpdateProperty()
        {
        }

        /// <summary>
        /// Method to call the Vault help
        /// </summary>
        [CommandMethod("VAULTHELP", CommandFlags.Session)]
        public void HyDrawVaultHelp()
        {
            // A failure, such as an empty link, is shown to the user.
            try
            {
                // ReadVaultusermanual always assigns URL, either to the link or to an empty
                // string, before ProcessStart is called.
                string URL = string.Empty;
                //Get the link from the settings file
                ReadVaultusermanual(out URL);
                //Show the User Manual
                ProcessStart(URL);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, resmanager.GetString("HydrawVault"));
            }
        }

        /// <summary>
        /// Reads the help link from VaultVersion.xml in the HyDraw Bin folder under the
        /// application's base directory, taking the value of the first VaultUserManual element. A
        /// missing file, unreadable XML or no such element yields an empty string, because First
        /// throws when nothing matches and the catch falls through.
        /// </summary>
        private void ReadVaultusermanual(out string UserManualLink)
        {
            string vaultusermanualPath = "VaultVersion.xml";
            string vaultusermanualFile = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyDraw Bin", vaultusermanualPath);
            if (System.IO.File.Exists(vaultusermanualFile))
            {
                try
                {
                    XDocument doc = XDocument.Load(vaultusermanualFile);
                    UserManualLink = doc.Descendants("VaultUserManual").First().Value;
                    doc = null;
                    return;
                }
                catch { }
            }

            UserManualLink = "";
        }


                        
        /// <summary>
        /// Reads VaultUserManual from the utility settings into HelpLink and always returns true.
        /// If reading throws, HelpLink keeps the value the caller passed in.
        /// </summary>
        private bool GetUserManualFromConfigurationFile(ref string HelpLink)
        {
            try
            {
                HyDrawVault_utility.utility Hyutility = new HyDrawVault_utility.utility();
                HelpLink = Hyutility.VaultUserManual;
            }
            catch { }
            return true;
        }

        #region Misc Methods
        /// <summary>
        /// Replaces the open drawing with the vault copy and reopens it read-only. The name, folder
        /// and local path are read before the close, because GetLocalFilePath uses the active
        /// document. If the local file cannot be deleted, a message is shown and nothing is
        /// downloaded or reopened, so no drawing for that file is left open.
        /// </summary>
        private void CloseCurrent_And_OpenLatestVaultFile(Document acDoc)
        {
            string drawingfilename = System.IO.Path.GetFileName(acDoc.Name);
            string drawingfilename_folderpath = System.IO.Path.GetDirectoryName(acDoc.Name);
            string localPath = GetLocalFilePath();
                      

            DocumentCollection AcDocumentManager = Application.DocumentManager;

            acDoc.CloseAndDiscard();

            if (File.Exists(localPath))
            {
                try
                {


                    // The read-only attribute is cleared first, because File.Delete refuses to
                    // remove a read-only file.
                    System.IO.File.SetAttributes(localPath, System.IO.FileAttributes.Normal);
                    System.IO.File.Delete(localPath);
                }
                catch (Exception)
                {
                    MessageBox.Show(resmanager.GetString("TheProgramWasUnableToUpdateItWithTheVaultVersionBecauseTheFileIsInUse"), resmanager.GetString("UndoCheckOut"));
                    return;
                }
            }
            // The iteration is looked up again from the drawing's folder and name instead of being
            // taken from the caller, then downloaded to the local path.
            FileIteration SelectedFileInfo = AutodeskVault.getFileIteration(drawingfilename_folderpath, drawingfilename.Trim(), m_connection);
            AutodeskVault.Downloadfiles(m_connection, SelectedFileInfo);

            Document AcOpenDocument = AcDocumentManager.Open(localPath, true);
            AcDocumentManager.MdiActiveDocument = AcOpenDocument;
            AcDocumentManager.CurrentDocument = AcOpenDocument;
        }

        /// <summary>
        /// Function to save the File before performing Check-In.
        /// </summary>
        public bool CheckFileForSave()
        {
            //Based on this Valiable, get the DirtyStatus status, if Title already Saved, no action     
            object drawingTitle = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DWGTITLED");
            // DWGTITLED is 0 for a drawing that has never been saved under a name, such as a new
            // drawing, so it counts as unsaved whatever its changes.
            if (Convert.ToInt16(drawingTitle) == 0)
                return false;
            else
            {
                // DBMOD is nonzero when the drawing has changed since it was last saved. For
                // example, a named drawing with DBMOD 1 returns false, and one with DBMOD 0
                // returns true.
                object objDbMod = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DBMOD");

                if (Convert.ToInt16(objDbMod) != 0)
                    return false; // Your drawing not saved;
                else
                    return true; // Your drawing is Saved;
            }
        }



        /// <summary>
        /// To Get Established Connection based on Hydraw Utility variables
        /// </summary>
        public static void GetEstablishedConnection()
        {
            // Rebuilds m_connection from the stored settings on every call, overwriting the field
            // with whatever GetExistingConnection returns, so a missing session sets it to that
            // result instead of leaving an older value.
            utility readValuesFromRegistry = new utility();
            string username = readValuesFromRegistry.UserName.Trim();
            string password = readValuesFromRegistry.Password.Trim();
            // The server and version settings are '^'-separated lists, and only the last entry of
            // each is used. For example, srvA^srvB gives srvB; a value without '^' is used whole,
            // and an empty value gives an empty string.
            List<string> serverslist = readValuesFromRegistry.ServerName.Split('^').ToList();
            List<string> versionlist = readValuesFromRegistry.VaultVersion.Split('^').ToList();
            string servername = serverslist[serverslist.Count - 1];
            string vaultversion = versionlist[versionlist.Count - 1];
            bool windowsauth = readValuesFromRegistry.WindowsAuthentication;
            readValuesFromRegistry = null;
            if (windowsauth)
                username = WindowsIdentity.GetCurrent().Name;
            m_connection = AutodeskVault.GetExistingConnection(servername, vaultversion, username, password, windowsauth);
        }

        /// <summary>
        /// To Send Command to AutoCAD
        /// </summary>
        private void SendCommand(string Name)
        {
            // Cancels any running command with two Ctrl+C characters (char 3), then queues Name
            // followed by a carriage return (char 13) on the active document's command line. The
            // second call also echoes the command.
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute(Convert.ToString((char)3) + Convert.ToString((char)3), true, false, false);
            doc.SendStringToExecute(Name + Convert.ToString((char)13), true, false, true);
        }




        /// <summary>
        /// To Get the Local File Path
        /// </summary>
        public static string GetLocalFilePath()
        {
            // Resolves the active document's name through HostApplicationServices.FindFile. Any
            // exception, such as no active document, returns an empty string. Callers must call it
            // while the drawing they mean is still the active one.
            string LocalFilePath = string.Empty;
            try
            {
                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                HostApplicationServices hst = HostApplicationServices.Current;
                LocalFilePath = hst.FindFile(doc.Name, doc.Database, FindFileHint.Default);
            }
            catch
            {

            }
            return LocalFilePath;
        }

        /// <summary>
        /// Returns true only when the vault tab is loaded, an item with ButtonID is found on it,
        /// and that item is enabled. The commands use this as their permission check, so the ribbon
        /// state set by VaultCUI and the event handler decides which actions run.
        /// </summary>
        public static bool RibbonButtonEnabled(string ButtonID)
        {
            // The same tab ID is used by VaultCUI. The found item is cast to RibbonButton, so an
            // item of another type would throw here.
            string ribbonTabHydraw = "VAULT_CUI.RBNU_240_789FF";
            RibbonTab vaultTab;
            RibbonControl ribbon = ComponentManager.Ribbon;
            RibbonButton button = null;
            vaultTab = ribbon.FindTab(ribbonTabHydraw);
            // A tab that is not loaded leaves the button null.
            if (vaultTab != null)
                button = (RibbonButton)vaultTab.FindItem(ButtonID);

            if (button != null && button.IsEnabled == true)
            {
                return true;
            }

            return false;
        }



        /// <summary>
        /// Sets the enabled state of the vault ribbon buttons, and the visibility of the login
        /// panel, for a named state: LOGIN, LOGOUT, CHECKIN, CHECKOUT, CHECKEDOUT_ANOTHERLOCATION,
        /// LOCKED, OLDREVISION or INVALIDFILE. A missing tab or an unknown state name changes
        /// nothing.
        /// </summary>
        public static void VaultCUI(string command)
        {
            string ribbonTabHydraw = "VAULT_CUI.RBNU_240_789FF";
            string ribbonPanelHydrawVaultLogIn = "RBNU_240_84CD8";

            RibbonTab vaultTab;
            RibbonControl ribbon = ComponentManager.Ribbon;
            vaultTab = ribbon.FindTab(ribbonTabHydraw);
            if (vaultTab != null)
            {
                // Each control is found by the exact ID written here, and RibbonButtonEnabled uses
                // the same IDs for its checks.
                RibbonButton rbHydrawVaultLogin = (RibbonButton)vaultTab.FindItem("ID_VALUTLOGIN");
                RibbonButton rbHydrawVaultLogout = (RibbonButton)vaultTab.FindItem("ID_VAULTLOGOUT");
                RibbonButton rbHydrawVaultOpen = (RibbonButton)vaultTab.FindItem("ID_VAULTOPEN");
                RibbonButton rbHydrawVaultRefresh = (RibbonButton)vaultTab.FindItem("ID_VAULTREFRESH");

                RibbonButton rbHydrawVaultCheckIn = (RibbonButton)vaultTab.FindItem("ID_VAULTCHECKIN");
                RibbonButton rbHydrawVaultCheckOut = (RibbonButton)vaultTab.FindItem("ID_VAULTCHECKOUT");
                RibbonButton rbHydrawVaultUndoCheckOut = (RibbonButton)vaultTab.FindItem("ID_VAULTUNDOCHECKOUT");

                // This panel is shown for most states and hidden for LOGOUT and INVALIDFILE.
                RibbonPanel rbHydrawVaultLogInPanel = vaultTab.FindPanel(ribbonPanelHydrawVaultLogIn);
                RibbonButton rbHydrawVaultChangeCategory = (RibbonButton)vaultTab.FindItem("ID_VAULTCHANGECATEGORY");
                RibbonButton rbHydrawVaultChangeState = (RibbonButton)vaultTab.FindItem("ID_VAULTCHANGESTATE");
                RibbonButton rbHydrawVaultGetRevision = (RibbonButton)vaultTab.FindItem("ID_VAULTGETREVISION");
                RibbonButton rbHydrawVaultRevise = (RibbonButton)vaultTab.FindItem("ID_VAULTREVISE");
                RibbonButton rbHydrawVaultRevisionTable = (RibbonButton)vaultTab.FindItem("ID_VAULTREVISIONTABLE");
                RibbonButton rbHydrawVaultOptions = (RibbonButton)vaultTab.FindItem("ID_VAULTOPTIONS");
                switch (command)
                {
                    // LOGIN enables logout, open, check-in and options, and disables the actions
                    // that need a vault file. Check-in is turned back off when the active drawing
                    // is read-only.
                    case "LOGIN":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultCheckIn.IsEnabled = true;
                        if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.IsReadOnly)
                        {
                            rbHydrawVaultCheckIn.IsEnabled = false;
                        }
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = true;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultUndoCheckOut.IsEnabled = false;
                        rbHydrawVaultRefresh.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultChangeState.IsEnabled = false;
                        rbHydrawVaultGetRevision.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        break;
                    // LOGOUT leaves only login, open and options enabled and hides the panel.
                    case "LOGOUT":
                        rbHydrawVaultLogin.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultOptions.IsEnabled = true;

                        rbHydrawVaultLogout.IsEnabled = false;
                        rbHydrawVaultCheckIn.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultUndoCheckOut.IsEnabled = false;
                        rbHydrawVaultRefresh.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultChangeState.IsEnabled = false;
                        rbHydrawVaultGetRevision.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        rbHydrawVaultLogInPanel.IsVisible = false;
                        break;
                    // CHECKIN enables check-out, change category, change state, revise, refresh
                    // and get revision, and turns off check-in, undo checkout and the revision
                    // table.
                    case "CHECKIN":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultRefresh.IsEnabled = true;
                        rbHydrawVaultCheckOut.IsEnabled = true;
                        rbHydrawVaultChangeCategory.IsEnabled = true;
                        rbHydrawVaultChangeState.IsEnabled = true;
                        rbHydrawVaultGetRevision.IsEnabled = true;
                        rbHydrawVaultRevise.IsEnabled = true;
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = true;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckIn.IsEnabled = false;
                        rbHydrawVaultUndoCheckOut.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        break;
                    // CHECKOUT is the reverse for the file actions: check-in, undo checkout and
                    // the revision table are enabled, while check-out, category, state and revise
                    // are off.
                    case "CHECKOUT":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultRefresh.IsEnabled = true;
                        rbHydrawVaultCheckIn.IsEnabled = true;
                        rbHydrawVaultUndoCheckOut.IsEnabled = true;
                        rbHydrawVaultGetRevision.IsEnabled = true;
                        rbHydrawVaultRevisionTable.IsEnabled = true;
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = true;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultChangeState.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        break;
                    // Checked out at another location: undo checkout, refresh and get revision
                    // stay available, while check-in, check-out and the editing actions are off.
                    case "CHECKEDOUT_ANOTHERLOCATION":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultRefresh.IsEnabled = true;
                        rbHydrawVaultUndoCheckOut.IsEnabled = true;
                        rbHydrawVaultGetRevision.IsEnabled = true;
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = true;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckIn.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultChangeState.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        break;
                    // LOCKED enables the same buttons as OLDREVISION, plus change state.
                    case "LOCKED":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultRefresh.IsEnabled = true;
                        rbHydrawVaultGetRevision.IsEnabled = true;
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = true;
                        rbHydrawVaultChangeState.IsEnabled = true;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckIn.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultUndoCheckOut.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        break;
                    case "OLDREVISION":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultRefresh.IsEnabled = true;
                        rbHydrawVaultGetRevision.IsEnabled = true;
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = true;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckIn.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultUndoCheckOut.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultChangeState.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        break;
                    // INVALIDFILE also disables refresh and get revision and hides the panel,
                    // leaving only logout, open and options enabled.
                    case "INVALIDFILE":
                        rbHydrawVaultLogout.IsEnabled = true;
                        rbHydrawVaultOpen.IsEnabled = true;
                        rbHydrawVaultRefresh.IsEnabled = false;
                        rbHydrawVaultGetRevision.IsEnabled = false;
                        rbHydrawVaultOptions.IsEnabled = true;
                        rbHydrawVaultLogInPanel.IsVisible = false;

                        rbHydrawVaultLogin.IsEnabled = false;
                        rbHydrawVaultCheckIn.IsEnabled = false;
                        rbHydrawVaultCheckOut.IsEnabled = false;
                        rbHydrawVaultUndoCheckOut.IsEnabled = false;
                        rbHydrawVaultChangeCategory.IsEnabled = false;
                        rbHydrawVaultChangeState.IsEnabled = false;
                        rbHydrawVaultRevise.IsEnabled = false;
                        rbHydrawVaultRevisionTable.IsEnabled = false;
                        break;
                }

            }
        }
        public static void log(string str)
        {
            try
            {
            }
            catch (Exception)
            {
            }
        }

        #endregion Misc Methods
    }

    #endregion Vault_Code
}
