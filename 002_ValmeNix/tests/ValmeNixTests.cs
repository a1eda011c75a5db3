/*
 * Exercises the module end to end through the example host's entry points on a datasource folder
 * built for each test. Every test instance gets a new random temporary root. Helpers write that
 * folder's files, resolve paths to ids, build resource lists with the Add command, capture console
 * output, and drive modal dialogs from a WinForms timer. The PWWrapper statics, the console and
 * the startup log file are shared process-wide, and each helper resets what it depends on before
 * it reads.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ValmeNix.Example;
using Xunit;

namespace ValmeNix.Tests
{
    /// <summary>Each test calls the module as the host does (the example program's host part) on a datasource folder it makes.</summary>
    public class ValmeNixTests : IDisposable
    {
        /// <summary>
        /// The last segment, DS, becomes the active datasource name, which is the Datasource value
        /// the lists hold; Dispose deletes the GUID parent.
        /// </summary>
        private readonly string m_sRoot = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "DS");
        /// <summary>
        /// The same path is used by every test, so Open deletes it before each call to keep earlier
        /// content from being read.
        /// </summary>
        private static readonly string s_sStartupLog = Path.Combine(Path.GetTempPath(), "BELRETORAcadStartup.log");

        /// <summary>Makes the datasource from "path" or "path=content" entries and loads the module on it.</summary>
        private void Datasource(params string[] files)
        {
            foreach (string sEntry in files)
            {
                // Only the first '=' separates path from content:
                // "Rich/.project=PROJECT_Project_Number=P-1" writes "PROJECT_Project_Number=P-1"
                // into Rich/.project. An entry without '=' gets the content "x".
                string sFile = Path.Combine(m_sRoot, sEntry.Split('=')[0]);
                Directory.CreateDirectory(Path.GetDirectoryName(sFile));
                File.WriteAllText(sFile, sEntry.Contains("=") ? sEntry.Substring(sEntry.IndexOf('=') + 1) : "x");
            }

            // Load has to follow the file writes, because opening the datasource reads .settings
            // only at that moment.
            Program.Load(m_sRoot);
        }

        private static int[] Ids(string sPath)
        {
            int iProjectId, iDocumentId;
            // A folder path gives its project id and document 0; a file path gives its folder's id
            // and its document id.
            Program.Ids(sPath, out iProjectId, out iDocumentId);
            return new[] {iProjectId, iDocumentId};
        }

        /// <summary>Writes a resource list of these documents with Resource List Add and puts it into the datasource at sListPath.</summary>
        private void AddList(string sListPath, params string[] documents)
        {
            // Add appends to this file, so it is deleted first to make the list hold exactly these
            // documents.
            File.Delete(Path.Combine(PWWrapper.GetWorkingDirectory(), "ResourceList.xml"));
            int[][] ids = documents.Select(Ids).ToArray();
            // The ids go in as two parallel arrays, in the same form the host passes to the menu
            // commands.
            ValmeNix.DocCmdResourceListAdd((uint) documents.Length, ids.Select(i => i[0]).ToArray(), ids.Select(i => i[1]).ToArray());
            // File.Copy does not overwrite, so sListPath must be new. Once copied into the
            // datasource, the list becomes a document of that folder.
            File.Copy(Path.Combine(PWWrapper.GetWorkingDirectory(), "ResourceList.xml"), Path.Combine(m_sRoot, sListPath));
        }

        /// <summary>Opens the document as the host does; returns the log and what the CAD startup stand-in was handed.</summary>
        private static string Open(string sDocument)
        {
            File.Delete(s_sStartupLog);
            int[] ids = Ids(sDocument);
            // Output is captured so the caller can assert on the module's log lines.
            string sLog = Log(() => Program.StartApplication(ids[0], ids[1]));
            return sLog + (File.Exists(s_sStartupLog) ? File.ReadAllText(s_sStartupLog) : "");
        }

        private static string Log(Action call)
        {
            TextWriter console = Console.Out;
            StringWriter log = new StringWriter();
            Console.SetOut(log);
            try
            {
                call();
            }
            finally
            {
                // Restored in finally, so a throwing call still gives the console back to later
                // tests.
                Console.SetOut(console);
            }

            return log.ToString();
        }

        /// <summary>Runs the call; a timer finds the form it opens, notes its title and text boxes, drives or closes it.</summary>
        private static string Dialog(Action call, Action<Form> drive = null)
        {
            string sShown = null;
            // This WinForms timer ticks through the message loop that a modal ShowDialog runs, so
            // Tick fires while call() is blocked in the dialog. If no form opens, Tick never runs
            // and the result is null.
            Timer timer = new Timer {Interval = 100};
            timer.Tick += (sender, e) =>
            {
                if (Application.OpenForms.Count == 0)
                    return;
                timer.Stop();
                // The last open form is taken to be the one the call just opened.
                Form form = Application.OpenForms[Application.OpenForms.Count - 1];
                // The title and the text-box texts are joined with '|'. For example, a dialog
                // titled "Set Common Folder" with one empty text box gives "Set Common Folder|".
                sShown = form.Text + "|" + string.Join("|", form.Controls.OfType<TextBox>().Select(t => t.Text));
                if (drive != null)
                    drive(form);
                else
                    form.Close();
            };
            timer.Start();
            call();
            timer.Stop();
            return sShown;
        }

        private static void Click(Form form, string sButton)
        {
            // Clicking a button that has a DialogResult set ends the modal ShowDialog.
            form.Controls.OfType<Button>().First(b => b.Text == sButton).PerformClick();
        }

        private string Working(string sPath)
        {
            return Path.Combine(m_sRoot, ".working", sPath);
        }

        public void Dispose()
        {
            // Deletes the GUID folder, together with the datasource and its working copies.
            Directory.Delete(Path.GetDirectoryName(m_sRoot), true);
        }

        [Fact]
        public void OpeningADocumentCopiesOutItsResourceListForTheCadStartup()
        {
            // The key=value line in Rich/.project makes Rich the rich project and supplies the
            // property the log is checked for.
            Datasource("Rich/.project=PROJECT_Project_Number=P-1", "Rich/Area/plan.dwg", "Library/a.dwg", "Library/b.dwg");
            AddList("Rich/Area/ResourceList.xml", "Library/a.dwg", "Library/b.dwg");
            string sLog = Open("Rich/Area/plan.dwg");
            Assert.Contains("PROJECT_Project_Number: 'P-1'", sLog);
            Assert.Contains("Found 'Rich\\Area\\ResourceList'", sLog);
            // Takes the text between the last two quotes in the log; the next assert requires it
            // to be the startup arguments.
            string sTempFile = sLog.Split('\'').Reverse().ElementAt(1);
            Assert.Contains("application 'acad', arguments '" + sTempFile + "'", sLog);
            Assert.Equal(new[] {Working("Library/a.dwg"), Working("Library/b.dwg")}, File.ReadAllLines(sTempFile));
            Assert.True(File.Exists(Working("Library/b.dwg")));
        }

        [Fact]
        public void EditRemovesAListedDocumentAndPurgeDeletesTheCopies()
        {
            Datasource("Rich/.project", "Rich/plan.dwg", "Library/a.dwg", "Library/b.dwg");
            AddList("Rich/ResourceList.xml", "Library/a.dwg", "Library/b.dwg");
            int[] list = Ids("Rich/ResourceList.xml");
            // Cancel must leave the list unchanged; then index 0 (Library\a) is removed and OK
            // writes the list back into the document.
            Dialog(() => ValmeNix.DocCmdResourceListEdit(1, new[] {list[0]}, new[] {list[1]}), form => Click(form, "Cancel"));
            Assert.Contains("Library\\a", File.ReadAllText(Path.Combine(m_sRoot, "Rich/ResourceList.xml")));
            Dialog(() => ValmeNix.DocCmdResourceListEdit(1, new[] {list[0]}, new[] {list[1]}), form =>
            {
                form.Controls.OfType<ListBox>().First().SelectedIndex = 0;
                Click(form, "Remove");
                Click(form, "OK");
            });
            Assert.DoesNotContain("Library\\a", File.ReadAllText(Path.Combine(m_sRoot, "Rich/ResourceList.xml")));

            // After the edit, opening copies out only b, since a is no longer listed.
            Open("Rich/plan.dwg");
            Assert.False(File.Exists(Working("Library/a.dwg")));
            Assert.True(File.Exists(Working("Library/b.dwg")));
            ValmeNix.DocCmdResourceListPurge(1, new[] {list[0]}, new[] {list[1]});
            Assert.False(File.Exists(Working("Library/b.dwg")));
        }

        [Fact]
        public void TheCommonFolderIsChosenByPathAndSearchedForApplicationNamedLists()
        {
            Datasource("Rich/.project", "Rich/Other/detail.dwg", "Library/a.dwg", "Library/b.dwg");
            AddList("Library/dwg.xml", "Library/a.dwg");
            File.Copy(Path.Combine(m_sRoot, "Library/dwg.xml"), Path.Combine(m_sRoot, "Library/ResourceList.xml"));
            // No common folder is set yet, so the text box starts empty; OK then stores Library's
            // id.
            string sShown = Dialog(() => ValmeNix.ToolCommandSetCommonFolder(), form =>
            {
                form.Controls.OfType<TextBox>().First().Text = "Library";
                Click(form, "OK");
            });
            Assert.Equal("Set Common Folder|", sShown);
            Assert.Equal(Ids("Library")[0], PWWrapper.GetPWNumericSetting(ValmeNix.BELVEMEX_COMMON_FOLDER_SETTING));

            // An unknown path is entered, and the test expects the stored setting to still be
            // Library's id.
            Assert.Equal("Set Common Folder|Library", Dialog(() => ValmeNix.ToolCommandSetCommonFolder(), form =>
            {
                form.Controls.OfType<TextBox>().First().Text = "No\\Such\\Folder";
                Click(form, "OK");
            }));
            Assert.Equal(Ids("Library")[0], PWWrapper.GetPWNumericSetting(ValmeNix.BELVEMEX_COMMON_FOLDER_SETTING));

            string sLog = Open("Rich/Other/detail.dwg");
            Assert.Contains("Found 'Library\\dwg'", sLog);
            // The common folder search is expected to find dwg.xml and stop before looking for
            // ResourceList.
            Assert.DoesNotContain("Searching in 'Library' for 'ResourceList'", sLog);
            Assert.True(File.Exists(Working("Library/a.dwg")));
        }

        [Fact]
        public void ProjectInstructionsAreShownByTheDocumentActionAndTheMenuCommands()
        {
            Datasource("Rich/.project", "Rich/ProjectInstructions.txt=Use layer 0.", "Rich/Area/plan.dwg", "Loose/x.dwg");
            int[] plan = Ids("Rich/Area/plan.dwg");
            // All three entry points are expected to show the same instructions dialog.
            Assert.Equal("Rich\\ProjectInstructions|Use layer 0.", Dialog(() => Program.ExecuteDocumentAction(plan[0], plan[1])));
            Assert.Equal("Rich\\ProjectInstructions|Use layer 0.", Dialog(() => ValmeNix.DocCmdShowInstructions(1, new[] {plan[0]}, new[] {plan[1]})));
            Assert.Equal("Rich\\ProjectInstructions|Use layer 0.", Dialog(() => ValmeNix.ProjCmdShowInstructions(plan[0])));

            // Loose has no rich project, so the test expects only the title, with no text-box
            // text.
            Assert.Equal("Project Instructions|", Dialog(() => ValmeNix.ProjCmdShowInstructions(Ids("Loose")[0])));
            int[] loose = Ids("Loose/x.dwg");
            Assert.Contains("Document is not in a rich project.", Log(() => Program.ExecuteDocumentAction(loose[0], loose[1])));
        }

        [Fact]
        public void TogglesFlipTheirBitAndStatesFollowThem()
        {
            // A single file of two lines: user3 is PWUF_DATASOURCE_PROXY and user2 is
            // PWUF_DISPLAY_BME_COLUMNS, which starts at 1.
            Datasource(".settings=user3=1\nuser2=1", "Rich/a.dwg");
            ValmeNix.ToggleUserVersionDisplay();
            Assert.Equal(PWWrapper.MenuItemStateFlag.Checked, ValmeNix.ToggleVersionState(0, 0));
            ValmeNix.ToggleUserVersionDisplay();
            Assert.Equal(PWWrapper.MenuItemStateFlag.Show, ValmeNix.ToggleVersionState(0, 0));
            ValmeNix.ToggleDescriptionDisplay();
            Assert.Equal(PWWrapper.MenuItemStateFlag.Checked, ValmeNix.ToggleDescriptionState(0, 0));
            // 5 is the starting 1 with the description bit 0x4 added.
            Assert.Equal(5, PWWrapper.aaApi_GetUserNumericSetting((int) PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS));
            ValmeNix.ToggleDescriptionDisplay();
            Assert.Equal(PWWrapper.MenuItemStateFlag.Show, ValmeNix.ToggleDescriptionState(0, 0));
            // Reloading reads .settings back from disk, and the second toggle is expected to have
            // cleared the bit again.
            Program.Load(m_sRoot);
            Assert.Equal(1, PWWrapper.aaApi_GetUserNumericSetting((int) PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS));

            File.Delete(Path.Combine(m_sRoot, ".settings"));
            Program.Load(m_sRoot);
            ValmeNix.ToggleUserVersionDisplay();
            // With no .settings, user3 reads as 0, and the test expects the version toggle to be
            // grayed out.
            Assert.Equal(PWWrapper.MenuItemStateFlag.GrayedOut, ValmeNix.ToggleVersionState(0, 0));
        }

        [Fact]
        public void TheSearchTakesTheNearestListAndStopsAtTheRichProject()
        {
            // Top holds a list but sits above the rich projects, so no search should ever reach
            // it.
            Datasource("Top/ResourceList.xml", "Top/Rich/.project", "Top/Rich/Area/Sub/plan.dwg", "Top/Rich2/.project",
                "Top/Rich2/plan.dwg", "Lib/a.dwg", "Lib/b.dwg");
            AddList("Top/Rich/ResourceList.xml", "Lib/a.dwg");
            AddList("Top/Rich/Area/ResourceList.xml", "Lib/b.dwg");
            AddList("Top/Rich/Area/dwg.xml", "Lib/a.dwg");
            string sLog = Open("Top/Rich/Area/Sub/plan.dwg");
            // The nearest ResourceList, in Area, wins, so the search stops before dwg.xml and
            // before Rich's list, and a is never copied.
            Assert.Contains("Found 'Top\\Rich\\Area\\ResourceList'", sLog);
            Assert.DoesNotContain("Searching in 'Top\\Rich\\Area' for 'dwg'", sLog);
            Assert.False(File.Exists(Working("Lib/a.dwg")));

            // Rich2 holds no list and is its own rich project, so the search ends there without
            // reaching Top.
            sLog = Open("Top/Rich2/plan.dwg");
            Assert.Contains("Searching in 'Top\\Rich2' for 'dwg'", sLog);
            Assert.DoesNotContain("Searching in 'Top'", sLog);
            Assert.DoesNotContain("Found", sLog);
        }

        [Fact]
        public void OtherDatasourcesAndEmptyListsAreSkippedAndDbcTestAppNamesTheApplication()
        {
            Datasource("Rich/.project", "Rich/Area/plan.dwg", "Rich/Other/plan.dwg", "Lib/a.dwg", "Lib/b.dwg",
                "Rich/Other/ResourceList.xml=<ResourceList/>", "Loose/x.dwg");
            AddList("Rich/Area/ResourceList.xml", "Lib/a.dwg", "Lib/b.dwg");
            string sList = Path.Combine(m_sRoot, "Rich/Area/ResourceList.xml");
            // Lib sorts first among the folders, so it is project 1, and b.dwg is its document 2;
            // the replace moves only Lib\b into datasource Other.
            File.WriteAllText(sList, File.ReadAllText(sList).Replace("Datasource=\"DS\" ProjectId=\"1\" DocumentId=\"2\"", "Datasource=\"Other\" ProjectId=\"1\" DocumentId=\"2\""));
            // The test expects this variable to choose the application name; it is cleared right
            // after the open.
            Environment.SetEnvironmentVariable("DBC_TEST_APP", "mcad");
            string sLog = Open("Rich/Area/plan.dwg");
            Environment.SetEnvironmentVariable("DBC_TEST_APP", null);
            Assert.Contains("Skipped 'Lib\\b' of datasource 'Other'.", sLog);
            Assert.Contains("application 'mcad'", sLog);
            Assert.True(File.Exists(Working("Lib/a.dwg")));
            Assert.False(File.Exists(Working("Lib/b.dwg")));

            sLog = Open("Rich/Other/plan.dwg");
            // An empty list is still found, but nothing is copied out, so no startup hook is
            // expected.
            Assert.Contains("Found 'Rich\\Other\\ResourceList'", sLog);
            Assert.DoesNotContain("SetApplicationStartupHook", sLog);
            // Loose has no .project anywhere up its path.
            Assert.Contains("Document is not in a rich project.", Open("Loose/x.dwg"));
        }
    }
}
