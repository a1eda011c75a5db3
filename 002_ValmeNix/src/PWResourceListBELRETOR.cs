/*
 * Keeps per-user resource lists and shows ProjectInstructions documents. Adding appends one entry
 * at a time to ResourceList.xml in the working folder; reading, editing, purging and copying out
 * work on a list that is already a document, first copied out to a local file. ReadEntries turns
 * that list into project and document id pairs for this datasource, and PurgeFilesFromXML and
 * CopyOutFilesFromXML act on each pair. ShowMyProjectInstructions walks up the folder tree through
 * the host's parent-project selection, no higher than the rich project, and hands the first match
 * to ShowProjectInstructions. Most methods catch exceptions and only log the message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;

namespace ValmeNix
{
    /// <summary>
    /// Resource lists: XML documents holding one element per listed document,
    /// &lt;ResourceList&gt;&lt;Document Datasource="" ProjectId="" DocumentId="" NamePath=""/&gt;&lt;/ResourceList&gt;,
    /// and the ProjectInstructions documents.
    /// </summary>
    public static class PWResourceListBELRETOR
    {
        /// <summary>
        /// Appends the document to the user's resource list, ResourceList.xml in the working folder, creating it when
        /// there is none.
        /// </summary>
        public static void WriteDocumentDetailsToXML(int iProjectId, int iDocumentId, string sDatasource)
        {
            // The file is loaded and saved again on each call, so entries build up across calls
            // until something deletes the file.
            string sFile = Path.Combine(PWWrapper.GetWorkingDirectory(), "ResourceList.xml");
            XmlDocument xmlDoc = new XmlDocument();
            // Without the file, entries start from an empty root; a file that exists but is not
            // valid XML throws from Load, which nothing here catches.
            if (File.Exists(sFile))
                xmlDoc.Load(sFile);
            else
                xmlDoc.LoadXml("<ResourceList/>");
            XmlElement xmlEntry = xmlDoc.CreateElement("Document");
            xmlEntry.SetAttribute("Datasource", sDatasource);
            xmlEntry.SetAttribute("ProjectId", iProjectId.ToString());
            xmlEntry.SetAttribute("DocumentId", iDocumentId.ToString());
            // NamePath is only for display, in the edit dialog and in the log; readers of the list
            // use the two ids.
            xmlEntry.SetAttribute("NamePath", PWWrapper.GetDocumentNamePath(iProjectId, iDocumentId));
            xmlDoc.DocumentElement.AppendChild(xmlEntry);
            xmlDoc.Save(sFile);
            BPSUtilities.WriteLog("Added '" + xmlEntry.GetAttribute("NamePath") + "' to '" + sFile + "'.");
        }

        /// <summary>The project and document ids that the resource list names in this datasource; others are skipped.</summary>
        private static List<int[]> ReadEntries(int iProjectId, int iDocumentId, string sDatasource)
        {
            List<int[]> entries = new List<int[]>();
            string sFile = PWWrapper.CopyOutDocument(iProjectId, iDocumentId);
            // If the list document cannot be copied out, sFile is null and the XPathDocument
            // constructor throws; every caller catches and logs that.
            foreach (XPathNavigator xpEntry in new XPathDocument(sFile).CreateNavigator().Select("/ResourceList/Document"))
            {
                // The datasource name must match exactly, by ordinal case-sensitive comparison. A
                // non-numeric id makes int.Parse throw, which ends the whole read and not just
                // that entry.
                if (xpEntry.GetAttribute("Datasource", "") == sDatasource)
                    entries.Add(new[] {int.Parse(xpEntry.GetAttribute("ProjectId", "")), int.Parse(xpEntry.GetAttribute("DocumentId", ""))});
                else
                    BPSUtilities.WriteLog("Skipped '" + xpEntry.GetAttribute("NamePath", "") + "' of datasource '" +
                                          xpEntry.GetAttribute("Datasource", "") + "'.");
            }

            return entries;
        }

        /// <summary>Shows the resource list's entries; OK writes the edited list back into the document.</summary>
        public static void DisplayAndEditResourceList(int iProjectId, int iDocumentId)
        {
            try
            {
                string sFile = PWWrapper.CopyOutDocument(iProjectId, iDocumentId);
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(sFile);
                // Index i in this list and index i in the list box are the same entry; Remove
                // depends on keeping the two aligned.
                List<XmlElement> entries = xmlDoc.SelectNodes("/ResourceList/Document").Cast<XmlElement>().ToList();
                using (Form form = new Form {Text = "Resource List " + PWWrapper.GetDocumentNamePath(iProjectId, iDocumentId)})
                {
                    ListBox lbEntries = new ListBox {Dock = DockStyle.Fill};
                    lbEntries.Items.AddRange(entries.Select(e => e.GetAttribute("NamePath")).ToArray<object>());
                    Button btnRemove = new Button {Text = "Remove", Dock = DockStyle.Bottom};
                    btnRemove.Click += (sender, e) =>
                    {
                        int iIndex = lbEntries.SelectedIndex;
                        // SelectedIndex is -1 when nothing is selected.
                        if (iIndex < 0)
                            return;
                        // The node, the parallel list and the list box item are removed at the
                        // same index, which keeps all three aligned for the next removal.
                        xmlDoc.DocumentElement.RemoveChild(entries[iIndex]);
                        entries.RemoveAt(iIndex);
                        lbEntries.Items.RemoveAt(iIndex);
                    };
                    Button btnOK = new Button {Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK};
                    Button btnCancel = new Button {Text = "Cancel", Dock = DockStyle.Bottom, DialogResult = DialogResult.Cancel};
                    form.Controls.AddRange(new Control[] {lbEntries, btnRemove, btnOK, btnCancel});
                    form.AcceptButton = btnOK;
                    form.CancelButton = btnCancel;
                    // On Cancel or close, the removals exist only in memory and neither the local
                    // file nor the document changes.
                    if (form.ShowDialog() == DialogResult.OK)
                    {
                        // The local copy must be saved before it is written back, because
                        // UpdateDocumentFile copies from that file.
                        xmlDoc.Save(sFile);
                        PWWrapper.UpdateDocumentFile(iProjectId, iDocumentId, sFile);
                    }
                }
            }
            catch (Exception e)
            {
                // The user sees nothing; the failure appears only in the log.
                BPSUtilities.WriteLog(e.Message);
            }
        }

        /// <summary>Purges the local copy of every document the list names in this datasource.</summary>
        public static void PurgeFilesFromXML(int iProjectId, int iDocumentId, string sDatasource)
        {
            try
            {
                foreach (int[] entry in ReadEntries(iProjectId, iDocumentId, sDatasource))
                {
                    // PurgeDocumentCopy is false when there is no local copy, so only copies that
                    // were really deleted get logged.
                    if (PWWrapper.PurgeDocumentCopy(entry[0], entry[1]))
                        BPSUtilities.WriteLog("Purged '" + PWWrapper.GetDocumentNamePath(entry[0], entry[1]) + "'.");
                }
            }
            catch (Exception e)
            {
                BPSUtilities.WriteLog(e.Message);
            }
        }

        /// <summary>
        /// Copies out every document the list names in this datasource and writes their local paths into a new
        /// temporary file, sTempFile. False when the list cannot be read or nothing was copied out.
        /// </summary>
        public static bool CopyOutFilesFromXML(int iProjectId, int iDocumentId, string sDatasource, ref string sTempFile)
        {
            try
            {
                List<string> lsFiles = new List<string>();
                foreach (int[] entry in ReadEntries(iProjectId, iDocumentId, sDatasource))
                {
                    string sFile = PWWrapper.CopyOutDocument(entry[0], entry[1]);
                    // A null path means the ids no longer resolve to a document; such entries are
                    // dropped without a log line.
                    if (sFile != null)
                    {
                        BPSUtilities.WriteLog("Copied out '" + sFile + "'.");
                        lsFiles.Add(sFile);
                    }
                }

                // When this returns false, sTempFile keeps the value the caller passed in.
                if (lsFiles.Count == 0)
                    return false;
                // GetTempFileName creates a new empty file on each call; the file then gets one
                // local path per line, in list order.
                sTempFile = Path.GetTempFileName();
                File.WriteAllLines(sTempFile, lsFiles);
                return true;
            }
            catch (Exception e)
            {
                BPSUtilities.WriteLog(e.Message);
                return false;
            }
        }

        /// <summary>Copies out the ProjectInstructions document and shows its text; true when shown.</summary>
        public static bool ShowProjectInstructions(int iProjectId, int iDocumentId)
        {
            try
            {
                string sFile = PWWrapper.CopyOutDocument(iProjectId, iDocumentId);
                if (sFile == null)
                    return false;
                using (Form form = new Form {Text = PWWrapper.GetDocumentNamePath(iProjectId, iDocumentId)})
                {
                    form.Controls.Add(new TextBox
                    {
                        Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill,
                        Text = File.ReadAllText(sFile)
                    });
                    // Modal. The method returns true however the dialog was closed.
                    form.ShowDialog();
                }

                return true;
            }
            catch (Exception e)
            {
                BPSUtilities.WriteLog(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Shows the ProjectInstructions document found from this folder up to its rich project, or tells the user
        /// that there is none.
        /// </summary>
        public static void ShowMyProjectInstructions(int iProjectId)
        {
            // 0 means the folder has no rich project; the loop then searches only the starting
            // folder.
            int iRichProject = PWWrapper.GetRichProjectId(iProjectId);
            // After the first pass, the next folder is read from the selection that
            // aaApi_SelectParentProject filled in the break test below, so that call has to run
            // last in the loop.
            for (int iSearchProjId = iProjectId; ; iSearchProjId = PWWrapper.aaApi_GetProjectId(0))
            {
                BPSUtilities.WriteLog("Searching in '" + PWWrapper.GetProjectNamePath2(iSearchProjId) + "' for ProjectInstructions.");
                // Matches a document named ProjectInstructions with any extension, and index 0
                // takes the first match. The method returns whether or not the document could be
                // shown.
                if (PWWrapper.aaApi_SelectDocumentsByNameProp(iSearchProjId, null, "ProjectInstructions", null, null) > 0)
                {
                    ShowProjectInstructions(iSearchProjId, PWWrapper.aaApi_GetDocumentId(0));
                    return;
                }

                // Short-circuit order matters, because the parent is selected only when the search
                // continues. Example: starting in Rich\Area with rich project Rich, the loop
                // searches Rich\Area, selects Rich as its parent, then searches Rich and stops
                // there.
                if (iSearchProjId == iRichProject || iRichProject <= 0 || 1 != PWWrapper.aaApi_SelectParentProject(iSearchProjId))
                    break;
            }

            MessageBox.Show("No ProjectInstructions document was found for '" + PWWrapper.GetProjectNamePath2(iProjectId) + "'.",
                "Project Instructions");
        }
    }
}
