// Stand-in for the CAD host's menu file API (not the real product). A menu file is plain XML:
// <CustomizationSection Name="..."><PartialCuiFile>path</PartialCuiFile>...</CustomizationSection>
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.AutoCAD.Customization
{
    /// <summary>
    /// The paths of the partial menus a main menu file lists.
    /// </summary>
    public class PartialCuiFileCollection : List<string>
    {
    }

    /// <summary>
    /// A menu file: its base name and the partial menus it lists. A missing file reads as empty.
    /// </summary>
    public class CustomizationSection
    {
        private readonly string fileName;

        public CustomizationSection(string fileName, bool readOnly)
        {
            this.fileName = fileName;
            CUIFileBaseName = Path.GetFileNameWithoutExtension(fileName);
            PartialCuiFiles = new PartialCuiFileCollection();
            if (File.Exists(fileName))
            {
                PartialCuiFiles.AddRange(XDocument.Parse(File.ReadAllText(fileName)).Root.Elements("PartialCuiFile").Select(e => e.Value));
            }
        }

        public string CUIFileBaseName { get; private set; }

        public PartialCuiFileCollection PartialCuiFiles { get; private set; }

        /// <summary>
        /// Writes the file back with its current list of partial menus.
        /// </summary>
        internal void Save()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(fileName));
            File.WriteAllText(fileName, new XElement("CustomizationSection", new XAttribute("Name", CUIFileBaseName),
                PartialCuiFiles.Select(f => new XElement("PartialCuiFile", f))) + Environment.NewLine);
        }
    }
}
