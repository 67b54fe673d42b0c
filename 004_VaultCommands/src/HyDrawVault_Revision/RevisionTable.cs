using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using HyDrawVault_utility;
using VaultAPI_Interface;
using File = Autodesk.Connectivity.WebServices.File;

namespace HyDrawVault_Revision
{
    /// <summary>
    /// Builds the revision table of the active drawing from the vault's versions of its file,
    /// narrowed by the Options form's Filter and Content settings.
    /// </summary>
    public class RevisionTable
    {
        #region Public Methods

        /// <summary>
        /// True when the active vault has revision-table columns set up.
        /// </summary>
        public bool CheckCreateRevisionTable()
        {
            Connection conn = VaultCommands.VaultCommands.m_connection;
            return conn != null && AutodeskVault.GetRevisionTableColumns(conn).Count > 0;
        }

        /// <summary>
        /// One record per version of the file, oldest first.
        /// </summary>
        public List<File> GetAllFilesForRevisionTable(Connection conn, FileIteration iteration)
        {
            return AutodeskVault.GetAllFileVersions(conn, iteration.EntityMasterId);
        }

        /// <summary>
        /// Filter tab: with LatestVersionOfEachRevision only the newest version of each revision
        /// stays.
        /// </summary>
        public List<File> FilterFileFromFilterTab(List<File> files)
        {
            if (!new utility().LatestVersionOfEachRevision)
                return files;
            return files.Where(f => !files.Any(o => o.FileRevLabel == f.FileRevLabel && o.VerNum > f.VerNum)).ToList();
        }

        /// <summary>
        /// Content tab: only versions in one of the chosen states stay; no states chosen keeps all.
        /// </summary>
        public List<File> FilterFileFromContentTab(Connection conn, List<File> files)
        {
            List<string> states = new utility().ContentStates.Split('^').Where(s => s != "").ToList();
            return states.Count == 0 ? files : files.Where(f => states.Contains(f.StateName)).ToList();
        }

        /// <summary>
        /// One row per record, one column per column the vault sets up.
        /// </summary>
        public DataTable GetRevisionDataTable(Connection conn, List<File> files)
        {
            DataTable table = new DataTable("Revisions");
            List<string> columns = AutodeskVault.GetRevisionTableColumns(conn);
            foreach (string column in columns)
                table.Columns.Add(column);
            foreach (File file in files)
                table.Rows.Add(columns.Select(c => (object)CellValue(file, c)).ToArray());
            return table;
        }

        /// <summary>
        /// Adds a table of the rows, headed by the column names, to the active drawing's current
        /// space.
        /// </summary>
        public void CreateTable(DataTable dtrevision)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            using (doc.LockDocument())
            using (Transaction trans = doc.Database.TransactionManager.StartTransaction())
            {
                Table table = new Table();
                table.SetSize(dtrevision.Rows.Count + 1, dtrevision.Columns.Count);
                for (int c = 0; c < dtrevision.Columns.Count; c++)
                {
                    table.Cells[0, c].TextString = dtrevision.Columns[c].ColumnName;
                    for (int r = 0; r < dtrevision.Rows.Count; r++)
                        table.Cells[r + 1, c].TextString = Convert.ToString(dtrevision.Rows[r][c]);
                }
                BlockTableRecord space = (BlockTableRecord)trans.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                space.AppendEntity(table);
                trans.AddNewlyCreatedDBObject(table, true);
                trans.Commit();
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// The value of a column named Revision, Version, Comment, Date, User or State; "" for any
        /// other name.
        /// </summary>
        private static string CellValue(File file, string column)
        {
            switch (column)
            {
                case "Revision": return file.FileRevLabel;
                case "Version": return file.VerNum.ToString();
                case "Comment": return file.Comment;
                case "Date": return file.CkInDate.ToShortDateString();
                case "User": return file.CreateUserName;
                case "State": return file.StateName;
                default: return "";
            }
        }

        #endregion
    }
}
