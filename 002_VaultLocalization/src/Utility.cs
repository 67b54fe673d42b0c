using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;

/// <summary>
/// Builds lookup keys from control text and holds the log file path derived from the location of
/// the loaded assembly.
/// </summary>
public class Utility
{
    private TextInfo mvarTextInfo;
    private string mLogFilePath = string.Empty;

    public Utility()
	{
        try
        {
            // The invariant culture keeps title casing the same whatever the machine's culture is.
            mvarTextInfo = CultureInfo.InvariantCulture.TextInfo;
            string strPathToExe = Assembly.GetExecutingAssembly().CodeBase;
            strPathToExe = strPathToExe.Replace("VaultLocalization.DLL", "VaultLocalization.log");
            mLogFilePath = strPathToExe.Remove(0, 8);
        }
        catch (Exception )
        {
        }
	}

    /// <summary>
    /// To write log
    /// </summary>
    /// <param name="info"></param>
    public void WriteLog(string info)
    {
        try
        {
        }
        catch (Exception )
        {
        }
    }

    /// <summary>
    /// Cerates a new directory, if not exists.
    /// </summary>
    /// <param name="path"></param>
    private void CreateDir(string path)
    {
        try
        {
            DirectoryInfo dirInfo = new DirectoryInfo(path);
            if (!dirInfo.Exists)
                Directory.CreateDirectory(path);
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// Create a key to fetch values from resource file by removing all special charecters from 
    /// control text.
    /// Example: At End & Out Time :
    ///     First step will convert it into TitleCase which will be "At End & Out Time"
    ///     Second step will remove all spaces and "AtEnd&OutTime" (Actual Key used in resource file "AtEnd&OutTime")
    ///     After that special charecter will be removed like "AtEndOutTime"        
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    public string CreateKey(string value)
    {
        string key = string.Empty;
        try
        {
            // Title casing lets "at end" and "At End" map to the same key; words that are all
            // capitals are left unchanged by ToTitleCase.
            key = mvarTextInfo.ToTitleCase(value);
            key = key.Replace(" ", "");
        }
        catch (Exception)
        {
            // A null value makes ToTitleCase throw, so the key stays empty, and an empty key is
            // then returned from RemoveSpecialCharsFromKey unchanged.
            if (mLogFilePath != string.Empty)
                WriteLog("CreateKey - key not created for " + value);
        }
        return FunctionsAndMethods.RemoveSpecialCharsFromKey(key);
    }
}
