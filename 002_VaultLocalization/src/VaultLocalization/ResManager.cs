/*
 * Translates the visible text of a Windows Forms UI from an embedded resource table. Each form
 * title, control text, grid header, tool strip item, tooltip or context menu item is turned into a
 * key by Utility.CreateKey and looked up by GetString. An empty result means no entry, and the
 * original text is then left in place. The constructor pins the resource and thread UI cultures to
 * en-US and builds the ResourceManager that every lookup shares. UpdateFromResourceFile sets the
 * title and walks the control tree, while tooltips and context menus need their own calls.
 */
using System;
using System.Globalization;
using System.Resources;
using System.Reflection;
using System.Windows.Forms;

namespace VaultLocalization
{
    public class ResManager
    {
        private ResourceManager m_resManager;
        Utility mvarUtil = new Utility();   //Class form Utility.cs

        public ResManager()
        {
            VestResources.HyDrawVaultLocalisation.Culture = new CultureInfo("en-US");
            Resources.Culture = new CultureInfo("en-US");
            // ResourceManager.GetString without a culture argument reads the thread's
            // CurrentUICulture, so this line decides which localized set lookups on this thread
            // return.
            System.Threading.Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
            m_resManager = new ResourceManager("VaultLocalization.HyDrawVaultLocalisation", GetType().Assembly);
            // Callers ask for both "HydrawVault" and "HyDrawVault"; a resource file holds one of them.
            m_resManager.IgnoreCase = true;
        }

        public CultureInfo GetCurrentCulture()
        {
            return Resources.Culture;
        }

        public CultureInfo GetEnCurrentCulture()
        {
            // A new instance is returned on each call, unaffected by the culture settings made in
            // the constructor.
            return new CultureInfo("en-US");
        }

        /// <summary>
        /// Update the text of all controls which are having text
        /// </summary>
        /// <param name="controlsColl"></param>
        /// <param name="count"></param>
        private void UpdateTextInAllControls(Control.ControlCollection controlsColl, ref int count)
        {
            string strControlKey = string.Empty;
            string strToolTip = string.Empty;
            string strHText = string.Empty;
            // Every control is recursed into, even when its own text is skipped, so text inside
            // panels and group boxes is translated too. count grows by one per control whose Text
            // is not null.
            foreach (Control childControls in controlsColl)
            {
                if (childControls.Text != null)
                {
                    count = count + 1;
                    // TextBox and NumericUpDown hold values entered by the user, and empty text
                    // has no key, so these keep their text.
                    if (!(((childControls is TextBox) | (childControls is NumericUpDown) | (childControls.Text == ""))))
                    {
                        // A Tag equal to Resources.NA opts a control out of text translation.
                        // Convert.ToString turns a null Tag into an empty string before the
                        // comparison.
                        if (!(Convert.ToString(childControls.Tag) == Resources.NA))
                        {
                            strControlKey = mvarUtil.CreateKey(childControls.Text);
                            strHText = GetString(strControlKey);
                            if (strHText != string.Empty)
                                childControls.Text = strHText;
                        }
                    }
                    // This is checked whether or not the control's own text was translated, so
                    // grid column headers are handled either way.
                    if (childControls is DataGridView)
                    {
                        //If its Grid, iterate through each column, it could have header text
                        DataGridView dgvGrid = (DataGridView)childControls;
                        for (int j = 0; j <= dgvGrid.ColumnCount - 1; j++)
                        {
                            strControlKey = mvarUtil.CreateKey(dgvGrid.Columns[j].HeaderText);
                            strHText = GetString(strControlKey);
                            if (strHText != string.Empty)
                                dgvGrid.Columns[j].HeaderText = strHText;
                        }
                    }
                    // StatusStrip and MenuStrip derive from ToolStrip and are excluded here. Items
                    // other than the three button kinds below keep their text.
                    if (childControls is ToolStrip & !(childControls is StatusStrip) & !(childControls is MenuStrip))
                    {
                        //If its ToolStrip
                        ToolStrip oToolStrip = (ToolStrip)childControls;
                        for (int j = 0; j <= oToolStrip.Items.Count - 1; j++)
                        {
                            if (oToolStrip.Items[j] is ToolStripButton)
                            {
                                ToolStripButton oButton = (ToolStripButton)oToolStrip.Items[j];
                                strControlKey = mvarUtil.CreateKey(oButton.Text);
                                strHText = GetString(strControlKey);
                                if (strHText != string.Empty)
                                    oButton.Text = strHText;

                                // An empty tooltip gives an empty key, since CreateKey("") yields
                                // "". GetString then returns empty without a lookup, so nothing
                                // changes.
                                strToolTip = mvarUtil.CreateKey(oButton.ToolTipText);
                                strHText = GetString(strToolTip);
                                if (strHText != string.Empty)
                                    oButton.ToolTipText = strHText;
                            }
                            if (oToolStrip.Items[j] is ToolStripDropDownButton)
                            {
                                ToolStripDropDownButton oDropDownButton = (ToolStripDropDownButton)oToolStrip.Items[j];
                                strControlKey = mvarUtil.CreateKey(oDropDownButton.Text);
                                strHText = GetString(strControlKey);
                                if (strHText != string.Empty)
                                    oDropDownButton.Text = strHText;

                                strToolTip = mvarUtil.CreateKey(oDropDownButton.ToolTipText);
                                strHText = GetString(strToolTip);
                                if (strHText != string.Empty)
                                    oDropDownButton.ToolTipText = strHText;

                                // Only the first level of drop-down items is visited, so submenus
                                // below those items keep their text.
                                for (int k = 0; k <= oDropDownButton.DropDownItems.Count - 1; k++)
                                {
                                    strControlKey = mvarUtil.CreateKey(oDropDownButton.DropDownItems[k].Text);
                                    strHText = GetString(strControlKey);
                                    if (strHText != string.Empty)
                                        oDropDownButton.DropDownItems[k].Text = strHText;

                                    strToolTip = mvarUtil.CreateKey(oDropDownButton.DropDownItems[k].ToolTipText);
                                    strHText = GetString(strToolTip);
                                    if (strHText != string.Empty)
                                        oDropDownButton.DropDownItems[k].ToolTipText = strHText;
                                }
                            }
                            // A split button is not a ToolStripDropDownButton, so it needs its own
                            // branch, handled the same way.
                            if (oToolStrip.Items[j] is ToolStripSplitButton)
                            {
                                ToolStripSplitButton oSplitButton = (ToolStripSplitButton)oToolStrip.Items[j];
                                strControlKey = mvarUtil.CreateKey(oSplitButton.Text);
                                strHText = GetString(strControlKey);
                                if (strHText != string.Empty)
                                    oSplitButton.Text = strHText;

                                strToolTip = mvarUtil.CreateKey(oSplitButton.ToolTipText);
                                strHText = GetString(strToolTip);
                                if (strHText != string.Empty)
                                    oSplitButton.ToolTipText = strHText;

                                for (int k = 0; k <= oSplitButton.DropDownItems.Count - 1; k++)
                                {
                                    strControlKey = mvarUtil.CreateKey(oSplitButton.DropDownItems[k].Text);
                                    strHText = GetString(strControlKey);
                                    if (strHText != string.Empty)
                                        oSplitButton.DropDownItems[k].Text = strHText;

                                    strToolTip = mvarUtil.CreateKey(oSplitButton.DropDownItems[k].ToolTipText);
                                    strHText = GetString(strToolTip);
                                    if (strHText != string.Empty)
                                        oSplitButton.DropDownItems[k].ToolTipText = strHText;
                                }
                            }
                        }
                    }
                }
                else
                    mvarUtil.WriteLog("UpdateTextInAllControls : Control Ignored " + childControls.ToString());
                //Recursive call to all controls in the collection
                UpdateTextInAllControls(childControls.Controls, ref count);
            }
        }

        /// <summary>
        /// Update the Tools tip text for all the controls
        /// </summary>
        /// <param name="controlscoll"></param>
        public void UpdateToolTipFromResourseFile(Control.ControlCollection controlscoll, ref ToolTip oToolTip)
        {
            string strToolTip, strhText, strControlKey;
            foreach (Control childControl in controlscoll)
            {
                strToolTip = string.Empty;
                // Each control is wrapped on its own, so a failure on one control does not stop
                // its siblings or the descent into its children.
                try
                {
                    if (oToolTip.GetToolTip(childControl) != null)
                    {
                        strToolTip = oToolTip.GetToolTip(childControl);
                        // Blank tooltips are skipped, so no lookup is made for controls without a
                        // tooltip entry.
                        if (strToolTip.Trim() != string.Empty)
                        {
                            strControlKey = mvarUtil.CreateKey(strToolTip);
                            strhText = GetString(strControlKey);
                            if (strhText != string.Empty)
                                oToolTip.SetToolTip(childControl, strhText);
                        }
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    // The same ToolTip component is passed down, so tooltips it holds for nested
                    // controls are translated as well.
                    if (childControl.Controls.Count > 0)
                        UpdateToolTipFromResourseFile(childControl.Controls, ref oToolTip);
                }
                catch (Exception)
                {
                }
            }
        }

        public void UpdateContexControls(ContextMenuStrip oContexControls)
        {
            string strControlKey = string.Empty;
            string strHText = string.Empty;
            // Only top-level menu items are translated, and their sub-items and tooltips stay as
            // they are. A null item text makes CreateKey catch the ToTitleCase failure and return
            // an empty key, so that item is left unchanged.
            for (int i = 0; i <= oContexControls.Items.Count - 1; i++)
            {
                strControlKey = mvarUtil.CreateKey(oContexControls.Items[i].Text);
                strHText = GetString(strControlKey);
                if (strHText != string.Empty)
                    oContexControls.Items[i].Text = strHText;
            }
        }

        /// <summary>
        /// Update Form title
        /// </summary>
        /// <param name="FormTitle"></param>
        public void UpdateFromResourceFile(Control.ControlCollection controlsColl, ref string FormTitle)
        {
            // The title is set before the controls are walked. If the walk throws, the title is
            // already translated, while controls not yet reached keep their text, and the
            // exception goes to WriteLog rather than being rethrown.
            try
            {
                // Counts the controls with text; the walk fills it and it is not read afterwards.
                int i = 0;
                // ''set the title of form
                string strFormKey = GetString(mvarUtil.CreateKey(FormTitle));
                // The caller receives the new title through the ref parameter and must assign it
                // to the form itself.
                if (strFormKey != string.Empty)
                    FormTitle = strFormKey;
                // Loop through all controls and update textbox if a matching key is found
                UpdateTextInAllControls(controlsColl, ref i);
            }
            catch (Exception ex)
            {
                mvarUtil.WriteLog("UpdateFromResourceFile - " + ex.Message);
            }
        }

        /// <summary>
        /// To fetch a string from resource file
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public string GetString(string key)
        {
            string retString = string.Empty;
            try
            {
                // An empty key returns an empty string without querying the resources.
                if (key != "")
                {
                    // The key is cleaned again, so keys not built by CreateKey get the same
                    // treatment. ResourceManager.GetString returns null for a missing name, and
                    // with IgnoreCase set, "AtEndOutTime" and "atendouttime" find the same entry.
                    retString = m_resManager.GetString(FunctionsAndMethods.RemoveSpecialCharsFromKey(key));
                    if (retString == null)//Not entry found in The HyDrawVaultLocalisation ResouceFile
                    {
                        mvarUtil.WriteLog("Value not found for Key - " + key);
                        retString = string.Empty;
                    }
                }
            }
            catch (Exception)
            {
                // Errors from the resource lookup end here with the result still empty, so callers
                // see the same empty string as for an absent key.
                mvarUtil.WriteLog("Value not found for Key - " + key);
            }
            // The result is never null, because callers test only against string.Empty.
            return retString;
        }
        
        /// <summary>
        /// Disposes resource manager object.
        /// </summary>
        ~ResManager()
        {
            // Clears the reference when the instance is finalized; nothing else is released here.
            m_resManager = null;
        }
    }

}
