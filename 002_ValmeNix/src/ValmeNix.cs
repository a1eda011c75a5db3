/*
 * Exposes static entry points that the host document-management client calls through PWWrapper:
 * resource-list and project-instruction menu commands, toggles for version and description display
 * with their menu-state callbacks, a tool command storing a common folder id, and two initializers
 * that register pre-hooks. The hook methods live on the shared HookCallback in g_hooks, and each
 * initializer must run before the host can call its hook. The start-application pre-hook climbs
 * from a document's folder to its rich project looking for a resource list, copies out the files
 * it lists and hands the temp file to a native startup routine. The document-action pre-hook
 * climbs the same way to find and show ProjectInstructions.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.XPath;

namespace ValmeNix
{
    public class ValmeNix
    {
        /// <summary>
        /// Host success code; every command handler returns it whatever its per-document calls did.
        /// </summary>
        private const int IDOK = 1;
        /// <summary>
        /// Negative id under which the common folder id is stored through the PWWrapper numeric
        /// settings; ToolCommandSetCommonFolder writes it and StartApplicationPreHook reads it.
        /// </summary>
        public const int BELVEMEX_COMMON_FOLDER_SETTING = -2500;

        /// <summary>
        /// Single instance whose methods are wrapped into the registered hook delegates.
        /// </summary>
        public static HookCallback g_hooks = new HookCallback();

        /// <summary>
        /// Holding the delegate in a static field keeps it reachable, so the garbage collector
        /// cannot collect it while native code still holds the callback pointer; CustomInitialize
        /// fills it.
        /// </summary>
        public static PWWrapper.GenericHookFunction g_HookFunction = null;
        /// <summary>
        /// Same role for the document-action pre-hook, filled by
        /// CustomInitializeProjectInstructions.
        /// </summary>
        public static PWWrapper.GenericHookFunction g_DocumentActionHookFunction = null;
        public static PWWrapper.GenericHookFunction g_ApplicationStartHook = null;

        // Resource List menu handlers
        public static int DocCmdResourceListAdd(uint uiCount, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plProjArray,
            [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plDocArray)
        {
            // The data source name is looked up once and shared by every selected document;
            // uiCount is the length of both arrays, and entry i of plProjArray is the project of
            // entry i of plDocArray.
            string sDataSource = PWWrapper.GetActiveDatasourceName();
            for (int iCount = 0; iCount < uiCount; iCount++)
            {
                PWResourceListBELRETOR.WriteDocumentDetailsToXML(plProjArray[iCount], plDocArray[iCount], sDataSource);
            }

            return IDOK;
        }

        /// <summary>
        /// Opens the edit view for each selected pair in turn; unlike Add and Purge it needs no
        /// data source name.
        /// </summary>
        public static int DocCmdResourceListEdit(uint uiCount, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plProjArray,
            [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plDocArray)
        {
            for (int iCount = 0; iCount < uiCount; iCount++)
            {
                PWResourceListBELRETOR.DisplayAndEditResourceList(plProjArray[iCount], plDocArray[iCount]);
            }

            return IDOK;
        }

        public static int DocCmdResourceListPurge(uint uiCount, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plProjArray,
            [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plDocArray)
        {
            // Same per-document pattern as Add, passing each pair to PurgeFilesFromXML with the
            // shared data source.
            string sDataSource = PWWrapper.GetActiveDatasourceName();
            for (int iCount = 0; iCount < uiCount; iCount++)
            {
                PWResourceListBELRETOR.PurgeFilesFromXML(plProjArray[iCount], plDocArray[iCount], sDataSource);
            }

            return IDOK;
        }

        // Commands to put on the Project Instructions document command menus
        public static int DocCmdShowInstructions(uint uiCount, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plProjArray,
            [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] int[] plDocArray)
        {
            // Only the first selected document's project is used; an empty selection does nothing
            // but still returns IDOK.
            if (uiCount != 0)
                PWResourceListBELRETOR.ShowMyProjectInstructions(plProjArray[0]);
            return IDOK;
        }

        // Commands to put on the Project Instructions project command menus
        public static int ProjCmdShowInstructions(int iProjectId)
        {
            // Project-menu variant: the host passes the project id directly, so no array indexing
            // is needed.
            PWResourceListBELRETOR.ShowMyProjectInstructions(iProjectId);
            return IDOK;
        }

        #region Toggle Proxy Browser menu commands

        /// <summary>
        /// Any non-zero value becomes 0 and 0 becomes 1, so after one call the setting is always 0
        /// or 1, which ToggleVersionState compares against exactly.
        /// </summary>
        public static int ToggleUserVersionDisplay()
        {
            int iSetting = PWWrapper.aaApi_GetUserNumericSetting(
                (int)PWWrapper.SystemNumericSetting.PWUF_DISPLAY_VERSIONS);
            if (iSetting != 0)
            {
                iSetting = 0;
            }
            else
            {
                iSetting = 1;
            }

            // Saving persists the new value and updating the document windows redraws the lists;
            // both follow the set so the redraw sees the new setting.
            PWWrapper.aaApi_SetUserNumericSetting((int)PWWrapper.SystemNumericSetting.PWUF_DISPLAY_VERSIONS, iSetting);
            PWWrapper.aaApi_SaveUserSettings();
            PWWrapper.aaApi_UpdateDocumentWindows();
            return IDOK;
        }

        /// <summary>
        /// Toggles only the description bit inside the BME columns bit mask; every other column bit
        /// keeps its value.
        /// </summary>
        public static int ToggleDescriptionDisplay()
        {
            int iSetting = PWWrapper.aaApi_GetUserNumericSetting(
                (int)PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS);
            BPSUtilities.WriteLog(string.Format("Show setting: {0}", iSetting));
            // If the bit is set, ANDing with its complement clears just that bit; otherwise ORing
            // sets it.
            if ((iSetting & (int) DisplayContourSetting.PWBME_DISPLAY_DESCRIPTION) > 0)
            {
                PWWrapper.aaApi_SetUserNumericSetting((int) PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS,
                    iSetting & ~(int) DisplayContourSetting.PWBME_DISPLAY_DESCRIPTION);
            }
            else
            {
                PWWrapper.aaApi_SetUserNumericSetting((int) PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS,
                    iSetting | (int) DisplayContourSetting.PWBME_DISPLAY_DESCRIPTION);
            }

            // Reading back after the set logs the value actually stored, showing whether the
            // change took effect.
            iSetting = PWWrapper.aaApi_GetUserNumericSetting(
                (int)PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS);
            BPSUtilities.WriteLog(string.Format("Show setting: {0}", iSetting));
            PWWrapper.aaApi_SaveUserSettings();
            PWWrapper.aaApi_UpdateDocumentWindows();
            return IDOK;
        }

        #endregion

        /// <summary>
        /// Logging entry for native callers; the string arrives as a platform character string, and
        /// 0 rather than IDOK signals success.
        /// </summary>
        public static int WriteToLog(
            [MarshalAs(UnmanagedType.LPTStr)] string sLineToLog
        )
        {
            BPSUtilities.WriteLog(sLineToLog);
            return 0; //Success
        }

        // Tools menu item
        public static int ToolCommandSetCommonFolder()
        {
            // The dialog opens preloaded with the currently stored folder id.
            int iCommonFolderDocumentId = PWWrapper.GetPWNumericSetting(BELVEMEX_COMMON_FOLDER_SETTING);
            SetCommonFolderDlg dlg = new SetCommonFolderDlg();
            dlg.CommonFolder = iCommonFolderDocumentId;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                // Only a positive id is saved; cancelling, or OK with zero or a negative id,
                // leaves the stored setting unchanged.
                if (dlg.CommonFolder > 0)
                {
                    // New setting is selected
                    PWWrapper.SetPWNumericSetting(BELVEMEX_COMMON_FOLDER_SETTING, dlg.CommonFolder);
                }

            }
            return IDOK;
        }

        #region Proxy Browser Display State Functions

        /// <summary>
        /// Menu-state callback that ignores its arguments: checked when the description bit is set
        /// in the BME columns mask, plain otherwise.
        /// </summary>
        public static PWWrapper.MenuItemStateFlag ToggleDescriptionState(uint uiCmdId, uint ulState)
        {
            int iSetting = PWWrapper.aaApi_GetUserNumericSetting(
                (int)PWWrapper.SystemNumericSetting.PWUF_DISPLAY_BME_COLUMNS);
            BPSUtilities.WriteLog(string.Format("Show setting: {0}", iSetting));
            if ((iSetting & (int) DisplayContourSetting.PWBME_DISPLAY_DESCRIPTION) != 0)
            {
                return PWWrapper.MenuItemStateFlag.Checked;
            }

            return PWWrapper.MenuItemStateFlag.Show;
        }

        /// <summary>
        /// When bit 1 of the proxy setting is clear the item is grayed out; otherwise it is checked
        /// only when the versions setting equals exactly 1.
        /// </summary>
        public static PWWrapper.MenuItemStateFlag ToggleVersionState(uint uiCmdId, uint ulState)
        {
            // If this is not proxy datasource, there is only one version.
            if ((PWWrapper.aaApi_GetUserNumericSetting((int) PWWrapper.SystemNumericSetting.PWUF_DATASOURCE_PROXY) & 1) == 1)
            {
                // Exact comparison with 1 matches the only non-zero value ToggleUserVersionDisplay
                // writes.
                if (PWWrapper.aaApi_GetUserNumericSetting(
                        (int) PWWrapper.SystemNumericSetting.PWUF_DISPLAY_VERSIONS) == 1)
                {
                    return PWWrapper.MenuItemStateFlag.Checked;
                }

                return PWWrapper.MenuItemStateFlag.Show;
            }

            return PWWrapper.MenuItemStateFlag.GrayedOut;
        }

        #endregion

        // Initialize function
        public static int CustomInitialize(int ulMask, IntPtr lpReserved)
        {
            // Hook id 3003 is registered as a pre-hook (the log line below names it); the delegate
            // is stored in g_HookFunction first so it stays referenced after this method returns.
            g_HookFunction = new PWWrapper.GenericHookFunction(g_hooks.StartApplicationPreHook);
            PWWrapper.aaApi_AddHook(3003, PWWrapper.HookTypes.AAPREHOOK, g_HookFunction);
            BPSUtilities.WriteLog("Registered AAHOOK_START_APPLICATION pre-hook.");

            return IDOK;
        }

        // Initialize function
        public static int CustomInitializeProjectInstructions(int ulMask, IntPtr lpReserved)
        {
            // Hook id 3053 is registered the same way, with g_DocumentActionHookFunction keeping
            // its delegate alive.
            g_DocumentActionHookFunction = new PWWrapper.GenericHookFunction(g_hooks.ExecuteDocActionPreHook);
            PWWrapper.aaApi_AddHook(3053, PWWrapper.HookTypes.AAPREHOOK, g_DocumentActionHookFunction);

            BPSUtilities.WriteLog("Registered AAHOOK_EXECUTE_DOC_ACTION pre-hook.");

            return IDOK;
        }

        /// <summary>
        /// Managed-side counterpart of WriteToLog without the marshalling attribute; it also
        /// returns 0.
        /// </summary>
        public static int WriteLog(string sMessage)
        {
            BPSUtilities.WriteLog(sMessage);
            return 0;
        }
    }

    /// <summary>
    /// Holds the two pre-hook callbacks and the structs used to read the parameter blocks the host
    /// passes by pointer; the callbacks are instance methods so they can be wrapped in
    /// GenericHookFunction delegates.
    /// </summary>
    public class HookCallback
    {
        // AA will fill this structure for us with the pointer we pass
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct AAEXEC_ACTION_PARAM
        {
            /// <summary>
            /// Sequential layout of 4 + 16 + 4 + 4 bytes, so Marshal.SizeOf gives 28 and the
            /// document pointer array is read from 28 bytes past the block start.
            /// </summary>
            public uint ulMask;
            public Guid guidActionP;
            public uint ulExecuteFlags;
            /// <summary>
            /// Number of entries in the pointer array that follows this struct in memory; zero or
            /// less makes ExecuteDocActionPreHook skip all work.
            /// </summary>
            public int iDocumentCount;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct AASTART_APPLPARAM
        {
            public uint ulMask;
            /// <summary>
            /// String fields stay raw pointers and are decoded later with PtrToStringUni.
            /// </summary>
            public IntPtr lpctstrApplCmd;
            public IntPtr lpctstrApplArgs;
            public IntPtr lpctstrFileName;
            public int lProjectId;
            public int lDocumentId;
            public int lSetId;
            /// <summary>
            /// A bool field marshals by default as a 4-byte Win32 BOOL.
            /// </summary>
            public bool bAskCheckIn;
            public uint ulOpenFlags;
            public IntPtr hChklSet;
        }

        // Define the structure being pointed to
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct AaDocumentsParam1
        {
            public uint uiMask;
            public int iCount;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct AaDocItem
        {
            /// <summary>
            /// Pair read through each pointer in the document array; only the first is used.
            /// </summary>
            public int lProjectId;
            public int lDocumentId;
        }

        private const int IDOK = 1;

        /// <summary>
        /// Native entry point given the temp file from CopyOutFilesFromXML and a command name as
        /// UTF-16 strings; a missing library or entry point raises an exception at the call, which
        /// both call sites catch and log.
        /// </summary>
        [DllImport("BELRETORAcadStartup.dll", CharSet = CharSet.Unicode)]
        public static extern void SetApplicationStartupHook(string sCommandLineArgs, string sAppName);


        public int ExecuteDocActionPreHook(int hookId, int hookType, [In, Out] IntPtr ppDocsParam, int aParam2,
            ref int pResult)
        {
            BPSUtilities.WriteLog("AAHOOK_EXECUTE_DOC_ACTION Pre-Hook");

            // ppDocsParam points at an AAEXEC_ACTION_PARAM block with the document pointer array
            // directly after it, so the array address is the block address plus the struct size.
            AAEXEC_ACTION_PARAM aExecActionParmStruct =
                (AAEXEC_ACTION_PARAM) Marshal.PtrToStructure(ppDocsParam, typeof(AAEXEC_ACTION_PARAM));
            IntPtr aDocItemArrayPtr = new IntPtr((long) ppDocsParam + Marshal.SizeOf(aExecActionParmStruct));
            // With no documents the hook skips the search but still returns 2 below.
            if (aExecActionParmStruct.iDocumentCount > 0)
            {
                IntPtr[] aDocItemIdPtr = new IntPtr[aExecActionParmStruct.iDocumentCount];
                // Copies the pointer values only; each item is then read through its pointer with
                // PtrToStructure.
                Marshal.Copy(aDocItemArrayPtr, aDocItemIdPtr, 0, aDocItemIdPtr.Length);

                // Get the first document.
                AaDocItem aDocItem =
                    (AaDocItem) Marshal.PtrToStructure(aDocItemIdPtr[0], typeof(AaDocItem));
                int iProjId = aDocItem.lProjectId;
                int iDocId = aDocItem.lDocumentId;

                BPSUtilities.WriteLog(string.Format("Current PWDocument: {0}",
                    PWWrapper.GetDocumentNamePath(iProjId, iDocId)));

                // Only try to find the ProjectInstructions if we are executing document actions in a rich project
                int iRichProject = PWWrapper.GetRichProjectId(iProjId);
                // A positive id means the document lies inside a rich project, and that id bounds
                // the upward search.
                if (iRichProject > 0)
                {
                    // Search in the folder where the document is located, up to the rich project folder.
                    int iSearchProjId = iProjId;
                    bool bSearchProj = true;
                    // One folder per pass: the loop stops when ProjectInstructions is found or
                    // once the rich project folder itself has been searched. Example: a document
                    // in R/A/B with instructions in A searches B, then A, and stops.
                    while (bSearchProj)
                    {
                        BPSUtilities.WriteLog("Searching in '" + PWWrapper.GetProjectNamePath2(iSearchProjId) +
                                              "' for ProjectInstructions.");
                        // The select call fills the API's selection buffer, and
                        // aaApi_GetDocumentId(0) reads the first match from it.
                        if (PWWrapper.aaApi_SelectDocumentsByNameProp(iSearchProjId, null, "ProjectInstructions", null,
                                null) > 0)
                        {
                            BPSUtilities.WriteLog("Found '" + PWWrapper.GetDocumentNamePath(iSearchProjId,
                                PWWrapper.aaApi_GetDocumentId(0)) + "'");
                            // Finding the document ends the search whether or not it could be
                            // shown.
                            PWResourceListBELRETOR.ShowProjectInstructions(iSearchProjId,
                                PWWrapper.aaApi_GetDocumentId(0));

                            bSearchProj = false;
                        }
                        else
                        {
                            // Testing after the search means the rich project folder is searched
                            // before the climb stops.
                            if (iSearchProjId == iRichProject)
                            {
                                bSearchProj = false;
                            }
                            else if (1 == PWWrapper.aaApi_SelectParentProject(iSearchProjId))
                            {
                                // aaApi_GetProjectId(0) reads the parent from the buffer that
                                // aaApi_SelectParentProject filled.
                                iSearchProjId = PWWrapper.aaApi_GetProjectId(0);
                            }
                        }
                    }
                }
                else
                {
                    BPSUtilities.WriteLog("Document is not in a rich project.");
                }
            }

            return 2; // Do NOT Proceed (to built-in handler) if you return 2
        }

        public int StartApplicationPreHook(int hookId, int hookType, [In, Out] IntPtr ppDocsParam, int aParam2,
            ref int pResult)
        {
            // One try covers the whole hook, so an exception from marshalling or the API calls is
            // logged and the hook still returns 2.
            try
            {
                BPSUtilities.WriteLog("AAHOOK_START_APPLICATION Pre-Hook");

                // The block behind ppDocsParam is read as AASTART_APPLPARAM; its three string
                // pointers are decoded as UTF-16 only for logging.
                AASTART_APPLPARAM aStartApplParamStruct =
                    (AASTART_APPLPARAM) Marshal.PtrToStructure(ppDocsParam, typeof(AASTART_APPLPARAM));

                BPSUtilities.WriteLog(string.Format("Working FileName: '{0}'",
                    Marshal.PtrToStringUni(aStartApplParamStruct.lpctstrFileName)));
                BPSUtilities.WriteLog(string.Format("Application Path: '{0}'",
                    Marshal.PtrToStringUni(aStartApplParamStruct.lpctstrApplCmd)));
                BPSUtilities.WriteLog(string.Format("Application Arguments: {0}",
                    Marshal.PtrToStringUni(aStartApplParamStruct.lpctstrApplArgs)));

                // A project or document id of zero or less means no stored document, so no search
                // happens.
                if (aStartApplParamStruct.lProjectId > 0 && aStartApplParamStruct.lDocumentId > 0)
                {
                    BPSUtilities.WriteLog(string.Format("PWDocument: {0}",
                        PWWrapper.GetDocumentNamePath(aStartApplParamStruct.lProjectId,
                            aStartApplParamStruct.lDocumentId)));

                    // Only try to get the files to copy out if we are opening a document in a rich project.
                    int iRichProject = PWWrapper.GetRichProjectId(aStartApplParamStruct.lProjectId);
                    if (iRichProject > 0)
                    {
                        // Read project properties of the rich project.
                        SortedList<string, string> slPropVals = PWWrapper.GetProjectPropertyValuesInList(iRichProject);

                        // The project number is only logged; a missing key logs an empty value.
                        string sProjectNumber = string.Empty;
                        if (slPropVals.ContainsKey("PROJECT_Project_Number"))
                            sProjectNumber = slPropVals["PROJECT_Project_Number"];

                        BPSUtilities.WriteLog("PROJECT_Project_Number: '" + sProjectNumber + "'");

                        // Names searched in each folder, in order: ResourceList first, then the
                        // document's application name when one is found, e.g. with application X
                        // the list is ResourceList, X.
                        List<string> sDocumentList = new List<string> {"ResourceList"};

                        // Selecting the document makes property index 0 refer to it; its
                        // application is then selected to read the name, and a failed select
                        // leaves only ResourceList in the list.
                        if (1 == PWWrapper.aaApi_SelectDocument(aStartApplParamStruct.lProjectId,
                                aStartApplParamStruct.lDocumentId))
                        {
                            int lAppId = PWWrapper.aaApi_GetDocumentNumericProperty(
                                PWWrapper.DocumentProperty.ApplicationID, 0);
                            if (1 == PWWrapper.aaApi_SelectApplication(lAppId))
                            {
                                // Use the application name as the default RL document.
                                string sAppName = PWWrapper.aaApi_GetApplicationStringProperty(
                                    PWWrapper.ApplicationProperty.Name, 0);
                                if (!String.IsNullOrEmpty(sAppName))
                                {
                                    sDocumentList.Add(sAppName);
                                }
                            }
                        }


                        // Search in the folder where the document is located, up to the rich project folder.
                        int iSearchProjId = aStartApplParamStruct.lProjectId;
                        bool bSearchProj = true;

                        // Read once before the climb; the same common folder is reused at every
                        // level.
                        int iPermUserProj = PWWrapper.GetPWNumericSetting(
                            ValmeNix.BELVEMEX_COMMON_FOLDER_SETTING);
                        // Each pass searches the current folder for each name in order, climbing
                        // one level per pass until a match or until the rich project folder is
                        // done.
                        while (bSearchProj)
                        {
                            foreach (var docName in sDocumentList)
                            {
                                // Search the checkout folder
                                BPSUtilities.WriteLog("Searching in '" + PWWrapper.GetProjectNamePath2(iSearchProjId) +
                                                      "' for '" + docName + "'.");
                                string sTempfile = String.Empty;
                                // A match ends the whole search whether or not copy-out succeeds;
                                // only a successful copy-out, which fills sTempfile, leads to the
                                // native call.
                                if (PWWrapper.aaApi_SelectDocumentsByNameProp(iSearchProjId, null, docName, null,
                                        null) > 0)
                                {
                                    BPSUtilities.WriteLog("Found '" + PWWrapper.GetDocumentNamePath(iSearchProjId,
                                        PWWrapper.aaApi_GetDocumentId(0)) + "'");
                                    if (PWResourceListBELRETOR.CopyOutFilesFromXML(iSearchProjId,
                                        PWWrapper.aaApi_GetDocumentId(0), PWWrapper.GetActiveDatasourceName(),
                                        ref sTempfile))
                                    {
                                        // Get the command to run from an environment variable so I can use it to switch between Multi-Cad and AutoCAD
                                        string sCommand = "acad";
                                        try
                                        {
                                            // If reading the variable throws, the empty catch
                                            // keeps acad; a null or empty value is reset to acad
                                            // below.
                                            sCommand = System.Environment.GetEnvironmentVariable("DBC_TEST_APP");
                                        }
                                        catch
                                        {
                                        }

                                        if (String.IsNullOrEmpty(sCommand))
                                            sCommand = "acad";

                                        try
                                        {
                                            // Errors from the native call are logged and do not
                                            // stop the hook.
                                            SetApplicationStartupHook(sTempfile, sCommand);
                                        }
                                        catch (Exception e)
                                        {
                                            BPSUtilities.WriteLog(e.Message + "\n" + e.StackTrace);
                                        }
                                    }

                                    // break leaves the name loop; bSearchProj then ends the while
                                    // after the climb step below runs once more.
                                    bSearchProj = false;
                                    break;
                                }
                                else
                                {
                                    // Search the users' private folder
                                    if (iPermUserProj > 0 && docName.ToLower() != "resourcelist")
                                    {
                                        BPSUtilities.WriteLog("Searching in '" + PWWrapper.GetProjectNamePath2(iPermUserProj) +
                                                              "' for '" + docName + "'.");

                                        if (PWWrapper.aaApi_SelectDocumentsByNameProp(iPermUserProj, null, docName, null,
                                                null) > 0)
                                        {
                                            BPSUtilities.WriteLog("Found '" + PWWrapper.GetDocumentNamePath(iPermUserProj,
                                                PWWrapper.aaApi_GetDocumentId(0)) + "'");
                                            // Same copy-out and native call as a match in the
                                            // searched folder.
                                            if (PWResourceListBELRETOR.CopyOutFilesFromXML(iPermUserProj,
                                                PWWrapper.aaApi_GetDocumentId(0), PWWrapper.GetActiveDatasourceName(),
                                                ref sTempfile))
                                            {
                                                // Get the command to run from an environment variable so I can use it to switch between Multi-Cad and AutoCAD
                                                string sCommand = "acad";
                                                try
                                                {
                                                    sCommand = System.Environment.GetEnvironmentVariable("DBC_TEST_APP");
                                                }
                                                catch
                                                {
                                                }

                                                if (String.IsNullOrEmpty(sCommand))
                                                    sCommand = "acad";

                                                try
                                                {
                                                    SetApplicationStartupHook(sTempfile, sCommand);
                                                }
                                                catch (Exception e)
                                                {
                                                    BPSUtilities.WriteLog(e.Message + "\n" + e.StackTrace);
                                                }
                                            }

                                            // A common-folder match ends the search the same way
                                            // as a folder match.
                                            bSearchProj = false;
                                            break;
                                        }
                                    }
                                }
                            }

                            // The rich project folder is the last one searched; otherwise the
                            // parent is selected and read from index 0. This step also runs after
                            // a match, but the while then ends.
                            if (iSearchProjId == iRichProject)
                            {
                                bSearchProj = false;
                            }
                            else
                            {
                                if (1 == PWWrapper.aaApi_SelectParentProject(iSearchProjId))
                                {
                                    iSearchProjId = PWWrapper.aaApi_GetProjectId(0);
                                }
                            }
                        }
                    }
                    else
                    {
                        BPSUtilities.WriteLog("Document is not in a rich project.");
                    }
                }
            }
            catch (Exception e)
            {
                // Message and stack trace go to the log; the exception is not passed to the host.
                BPSUtilities.WriteLog(e.Message);
                BPSUtilities.WriteLog(e.StackTrace);
            }

            return 2; // Do NOT Proceed (to built-in handler) if you return 2
        }
    }
}
