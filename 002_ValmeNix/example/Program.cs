using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace ValmeNix.Example
{
    /// <summary>
    /// The host's part, as the document-management client does it: loads the module on a folder that plays the
    /// datasource, then calls one menu handler or fires one hook.
    /// Usage: ValmeNix.Example.exe datasource-folder command [document or folder paths, relative to the datasource]
    /// Commands: add, edit, purge, instructions, projectinstructions, toggleversions, toggledescription, states,
    /// setcommonfolder, log (a line of text), open (hook 3003), action (hook 3053).
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            Load(args[0]);
            if (args[1] == "log")
                return ValmeNix.WriteToLog(args[2]);
            int[] projects = new int[args.Length - 2], documents = new int[args.Length - 2];
            for (int i = 2; i < args.Length; i++)
                Ids(args[i], out projects[i - 2], out documents[i - 2]);
            uint uiCount = (uint) projects.Length;
            switch (args[1])
            {
                case "add": return ValmeNix.DocCmdResourceListAdd(uiCount, projects, documents);
                case "edit": return ValmeNix.DocCmdResourceListEdit(uiCount, projects, documents);
                case "purge": return ValmeNix.DocCmdResourceListPurge(uiCount, projects, documents);
                case "instructions": return ValmeNix.DocCmdShowInstructions(uiCount, projects, documents);
                case "projectinstructions": return ValmeNix.ProjCmdShowInstructions(projects[0]);
                case "setcommonfolder": return ValmeNix.ToolCommandSetCommonFolder();
                case "open": return StartApplication(projects[0], documents[0]);
                case "action": return ExecuteDocumentAction(projects[0], documents[0]);
                case "toggleversions": ValmeNix.ToggleUserVersionDisplay(); break;
                case "toggledescription": ValmeNix.ToggleDescriptionDisplay(); break;
            }

            Console.WriteLine("Version display: " + ValmeNix.ToggleVersionState(0, 0) + "; description display: " +
                              ValmeNix.ToggleDescriptionState(0, 0));
            return 1;
        }

        /// <summary>Opens the datasource and calls the module's initialize functions.</summary>
        public static void Load(string sDatasourceFolder)
        {
            PWWrapper.OpenDatasource(sDatasourceFolder);
            ValmeNix.CustomInitialize(0, IntPtr.Zero);
            ValmeNix.CustomInitializeProjectInstructions(0, IntPtr.Zero);
        }

        /// <summary>The ids of the folder, or of the document and its folder, at that path.</summary>
        public static void Ids(string sPath, out int iProjectId, out int iDocumentId)
        {
            iProjectId = PWWrapper.GetProjectIdFromNamePath(sPath);
            iDocumentId = 0;
            if (iProjectId > 0)
                return;
            iProjectId = PWWrapper.GetProjectIdFromNamePath(Path.GetDirectoryName(sPath));
            if (PWWrapper.aaApi_SelectDocumentsByNameProp(iProjectId, Path.GetFileName(sPath), null, null, null) > 0)
                iDocumentId = PWWrapper.aaApi_GetDocumentId(0);
        }

        /// <summary>Opens the document: copies it out and fires hook 3003 with its start-application parameters.</summary>
        public static int StartApplication(int iProjectId, int iDocumentId)
        {
            string sFile = PWWrapper.CopyOutDocument(iProjectId, iDocumentId) ?? "";
            HookCallback.AASTART_APPLPARAM param = new HookCallback.AASTART_APPLPARAM
            {
                lpctstrApplCmd = Marshal.StringToHGlobalUni(Path.GetExtension(sFile).TrimStart('.')),
                lpctstrApplArgs = Marshal.StringToHGlobalUni(""),
                lpctstrFileName = Marshal.StringToHGlobalUni(sFile),
                lProjectId = iProjectId,
                lDocumentId = iDocumentId
            };
            IntPtr pParam = Marshal.AllocHGlobal(Marshal.SizeOf(param));
            Marshal.StructureToPtr(param, pParam, false);
            int iResult = 0;
            return PWWrapper.Hooks[3003](3003, (int) PWWrapper.HookTypes.AAPREHOOK, pParam, 0, ref iResult);
        }

        /// <summary>Fires hook 3053 for one document: the header followed by a pointer to its AaDocItem.</summary>
        public static int ExecuteDocumentAction(int iProjectId, int iDocumentId)
        {
            HookCallback.AAEXEC_ACTION_PARAM header = new HookCallback.AAEXEC_ACTION_PARAM {iDocumentCount = 1};
            HookCallback.AaDocItem item = new HookCallback.AaDocItem {lProjectId = iProjectId, lDocumentId = iDocumentId};
            IntPtr pItem = Marshal.AllocHGlobal(Marshal.SizeOf(item));
            Marshal.StructureToPtr(item, pItem, false);
            IntPtr pParam = Marshal.AllocHGlobal(Marshal.SizeOf(header) + IntPtr.Size);
            Marshal.StructureToPtr(header, pParam, false);
            Marshal.WriteIntPtr(pParam, Marshal.SizeOf(header), pItem);
            int iResult = 0;
            return PWWrapper.Hooks[3053](3053, (int) PWWrapper.HookTypes.AAPREHOOK, pParam, 0, ref iResult);
        }
    }
}
