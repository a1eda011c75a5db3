// Stand-in for the document-management client's API wrapper (PWWrapper): only the members this program calls,
// backed by a folder on disk that plays the datasource. Each sub folder is a project, each file a document of its
// folder (name = file name without extension; application = extension); ids are numbered in sorted order when first
// seen, and kept in ".projects" and ".documents" files. A folder holding a ".project" file (key=value lines) is a
// rich project. Names starting with "." are not projects or documents: ".settings" keeps the numeric settings and
// ".working" is the working folder that documents are copied out to.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

public static class PWWrapper
{
    public delegate int GenericHookFunction(int hookId, int hookType, IntPtr aParam1, int aParam2, ref int pResult);

    public enum HookTypes { AAPREHOOK = 1 }
    public enum SystemNumericSetting { PWUF_DISPLAY_VERSIONS = 1, PWUF_DISPLAY_BME_COLUMNS = 2, PWUF_DATASOURCE_PROXY = 3 }
    public enum MenuItemStateFlag { Show = 1, Checked = 2, GrayedOut = 4 }
    public enum DocumentProperty { ApplicationID = 1 }
    public enum ApplicationProperty { Name = 1 }

    /// <summary>The hooks the module registered, by hook id, for the host to call.</summary>
    public static readonly Dictionary<int, GenericHookFunction> Hooks = new Dictionary<int, GenericHookFunction>();

    private static string s_root;
    private static Dictionary<string, int> s_settings = new Dictionary<string, int>();
    private static List<string> s_documents = new List<string>();
    private static List<int> s_projects = new List<int>();
    private static string s_application;

    /// <summary>The host's part: makes the folder the active datasource and reads its settings.</summary>
    public static void OpenDatasource(string sFolder)
    {
        s_root = Path.GetFullPath(sFolder).TrimEnd('/', '\\');
        string sFile = Path.Combine(s_root, ".settings");
        s_settings = !File.Exists(sFile) ? new Dictionary<string, int>() : File.ReadAllLines(sFile)
            .Select(l => l.Split('=')).ToDictionary(p => p[0], p => int.Parse(p[1]));
    }

    /// <summary>
    /// The names in the order they were first seen, kept in the list file so that ids stay when names are added;
    /// a name that is gone leaves a gap (null).
    /// </summary>
    private static string[] Numbered(string sListFile, string[] names)
    {
        List<string> known = File.Exists(sListFile) ? File.ReadAllLines(sListFile).ToList() : new List<string>();
        List<string> added = names.Except(known).OrderBy(n => n, StringComparer.Ordinal).ToList();
        File.AppendAllLines(sListFile, added);
        return known.Concat(added).Select(n => names.Contains(n) ? n : null).ToArray();
    }

    private static string[] Projects()
    {
        string[] names = Directory.GetDirectories(s_root, "*", SearchOption.AllDirectories).Select(d => d.Substring(s_root.Length + 1))
            .Where(d => !d.Split('/', '\\').Any(n => n.StartsWith("."))).ToArray();
        return Numbered(Path.Combine(s_root, ".projects"), names).Select(n => n == null ? null : Path.Combine(s_root, n)).ToArray();
    }

    private static string[] Documents(string sFolder)
    {
        string[] names = Directory.GetFiles(sFolder).Select(Path.GetFileName).Where(f => !f.StartsWith(".")).ToArray();
        return Numbered(Path.Combine(sFolder, ".documents"), names).Select(n => n == null ? null : Path.Combine(sFolder, n)).ToArray();
    }

    private static string ProjectFolder(int iProjectId)
    {
        string[] projects = Projects();
        return iProjectId > 0 && iProjectId <= projects.Length ? projects[iProjectId - 1] : null;
    }

    private static int ProjectId(string sFolder)
    {
        return Array.IndexOf(Projects(), sFolder) + 1;
    }

    private static string DocumentFile(int iProjectId, int iDocumentId)
    {
        string sFolder = ProjectFolder(iProjectId);
        string[] documents = sFolder == null ? new string[0] : Documents(sFolder);
        return iDocumentId > 0 && iDocumentId <= documents.Length ? documents[iDocumentId - 1] : null;
    }

    private static string[] Applications()
    {
        return Projects().Where(p => p != null).SelectMany(Documents).Where(f => f != null).Select(f => Path.GetExtension(f).TrimStart('.').ToLower())
            .Where(e => e != "").Distinct().OrderBy(e => e, StringComparer.Ordinal).ToArray();
    }

    private static void SaveSettings()
    {
        File.WriteAllLines(Path.Combine(s_root, ".settings"), s_settings.Select(p => p.Key + "=" + p.Value));
    }

    public static string GetActiveDatasourceName()
    {
        return Path.GetFileName(s_root);
    }

    public static int aaApi_GetUserNumericSetting(int iSetting)
    {
        int iValue;
        return s_settings.TryGetValue("user" + iSetting, out iValue) ? iValue : 0;
    }

    public static bool aaApi_SetUserNumericSetting(int iSetting, int iValue)
    {
        s_settings["user" + iSetting] = iValue;
        return true;
    }

    public static bool aaApi_SaveUserSettings()
    {
        SaveSettings();
        return true;
    }

    public static bool aaApi_UpdateDocumentWindows()
    {
        BPSUtilities.WriteLog("(host) document windows updated");
        return true;
    }

    public static int GetPWNumericSetting(int iSetting)
    {
        int iValue;
        return s_settings.TryGetValue("datasource" + iSetting, out iValue) ? iValue : 0;
    }

    public static bool SetPWNumericSetting(int iSetting, int iValue)
    {
        s_settings["datasource" + iSetting] = iValue;
        SaveSettings();
        return true;
    }

    public static bool aaApi_AddHook(int iHookId, HookTypes hookType, GenericHookFunction hookFunction)
    {
        Hooks[iHookId] = hookFunction;
        return true;
    }

    public static string GetProjectNamePath2(int iProjectId)
    {
        string sFolder = ProjectFolder(iProjectId);
        return sFolder == null ? "" : sFolder.Substring(s_root.Length + 1).Replace('/', '\\');
    }

    public static string GetDocumentNamePath(int iProjectId, int iDocumentId)
    {
        return GetProjectNamePath2(iProjectId) + "\\" + Path.GetFileNameWithoutExtension(DocumentFile(iProjectId, iDocumentId));
    }

    /// <summary>The nearest folder, from this one up, that holds a ".project" file; 0 when none.</summary>
    public static int GetRichProjectId(int iProjectId)
    {
        string[] projects = Projects();
        for (string sFolder = ProjectFolder(iProjectId); sFolder != null && projects.Contains(sFolder); sFolder = Path.GetDirectoryName(sFolder))
            if (File.Exists(Path.Combine(sFolder, ".project")))
                return Array.IndexOf(projects, sFolder) + 1;
        return 0;
    }

    public static SortedList<string, string> GetProjectPropertyValuesInList(int iProjectId)
    {
        var slValues = new SortedList<string, string>();
        foreach (string sLine in File.ReadAllLines(Path.Combine(ProjectFolder(iProjectId), ".project")))
            if (sLine.Contains("="))
                slValues[sLine.Substring(0, sLine.IndexOf('='))] = sLine.Substring(sLine.IndexOf('=') + 1);
        return slValues;
    }

    /// <summary>Selects the project's documents whose file name and name match (null matches any).</summary>
    public static int aaApi_SelectDocumentsByNameProp(int iProjectId, string sFileName, string sName, string sDesc, string sVersion)
    {
        string sFolder = ProjectFolder(iProjectId);
        s_documents = (sFolder == null ? new string[0] : Documents(sFolder)).Where(f => f != null &&
            (sFileName == null || string.Equals(Path.GetFileName(f), sFileName, StringComparison.OrdinalIgnoreCase)) &&
            (sName == null || string.Equals(Path.GetFileNameWithoutExtension(f), sName, StringComparison.OrdinalIgnoreCase))).ToList();
        return s_documents.Count;
    }

    public static int aaApi_SelectDocument(int iProjectId, int iDocumentId)
    {
        string sFile = DocumentFile(iProjectId, iDocumentId);
        s_documents = sFile == null ? new List<string>() : new List<string> { sFile };
        return s_documents.Count;
    }

    public static int aaApi_GetDocumentId(int iIndex)
    {
        return Array.IndexOf(Documents(Path.GetDirectoryName(s_documents[iIndex])), s_documents[iIndex]) + 1;
    }

    public static int aaApi_GetDocumentNumericProperty(DocumentProperty property, int iIndex)
    {
        return Array.IndexOf(Applications(), Path.GetExtension(s_documents[iIndex]).TrimStart('.').ToLower()) + 1;
    }

    public static int aaApi_SelectApplication(int iApplicationId)
    {
        string[] applications = Applications();
        s_application = iApplicationId > 0 && iApplicationId <= applications.Length ? applications[iApplicationId - 1] : null;
        return s_application == null ? 0 : 1;
    }

    public static string aaApi_GetApplicationStringProperty(ApplicationProperty property, int iIndex)
    {
        return s_application;
    }

    public static int aaApi_SelectParentProject(int iProjectId)
    {
        string sFolder = ProjectFolder(iProjectId);
        int iParent = sFolder == null ? 0 : ProjectId(Path.GetDirectoryName(sFolder));
        s_projects = iParent > 0 ? new List<int> { iParent } : new List<int>();
        return s_projects.Count;
    }

    public static int aaApi_GetProjectId(int iIndex)
    {
        return s_projects[iIndex];
    }

    /// <summary>The project at that name path (folders joined with "\"); 0 when there is none.</summary>
    public static int GetProjectIdFromNamePath(string sNamePath)
    {
        return ProjectId(Path.Combine(s_root, sNamePath.Replace('\\', '/').Trim('/')));
    }

    public static string GetWorkingDirectory()
    {
        return Directory.CreateDirectory(Path.Combine(s_root, ".working")).FullName;
    }

    private static string WorkingFile(string sFile)
    {
        return Path.Combine(GetWorkingDirectory(), sFile.Substring(s_root.Length + 1));
    }

    /// <summary>Copies the document's file into the working folder; its local path, or null when there is no such document.</summary>
    public static string CopyOutDocument(int iProjectId, int iDocumentId)
    {
        string sFile = DocumentFile(iProjectId, iDocumentId);
        if (sFile == null)
            return null;
        string sLocalFile = WorkingFile(sFile);
        Directory.CreateDirectory(Path.GetDirectoryName(sLocalFile));
        File.Copy(sFile, sLocalFile, true);
        return sLocalFile;
    }

    /// <summary>Deletes the document's copy in the working folder.</summary>
    public static bool PurgeDocumentCopy(int iProjectId, int iDocumentId)
    {
        string sFile = DocumentFile(iProjectId, iDocumentId);
        if (sFile == null || !File.Exists(WorkingFile(sFile)))
            return false;
        File.Delete(WorkingFile(sFile));
        return true;
    }

    /// <summary>Writes the local file back as the document's file.</summary>
    public static bool UpdateDocumentFile(int iProjectId, int iDocumentId, string sLocalFile)
    {
        string sFile = DocumentFile(iProjectId, iDocumentId);
        if (sFile == null)
            return false;
        File.Copy(sLocalFile, sFile, true);
        return true;
    }
}
