// Stand-in for the utility library's BPSUtilities and the host's DisplayContourSetting: only what this program calls.
using System;

public static class BPSUtilities
{
    /// <summary>Writes the line to the console.</summary>
    public static void WriteLog(string sLine)
    {
        Console.WriteLine(sLine);
    }
}

/// <summary>Bits of the PWUF_DISPLAY_BME_COLUMNS setting.</summary>
public enum DisplayContourSetting
{
    PWBME_DISPLAY_DESCRIPTION = 0x4
}
