using System;
using System.Collections.Generic;
using System.IO;
using CModule;
using ToolKit;

namespace Launcher
{
    /// <summary>
    /// Removes the installation (program, tools, logs) from the local data of every OS user recorded
    /// in users.json, and of the current user.
    /// </summary>
    public static class Uninstaller
    {
        public enum Result
        {
            success = 0,
            partial = 1
        }

        public static Result Uninstall()
        {
            string profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            // the local data folder of a user, relative to the user's profile folder
            string relative = tsglobal.Folder.UserLocal.Substring(profile.Length).Trim(Path.DirectorySeparatorChar);

            var folders = new List<string> { profile };
            string jsonPath = tsglobal.Folder.App + "users.json";
            if (File.Exists(jsonPath))
                foreach (FMain.UserInWindows user in File.ReadAllText(jsonPath).FromJson<List<FMain.UserInWindows>>() ?? new List<FMain.UserInWindows>())
                    if (!string.IsNullOrEmpty(user.folder) && !folders.Contains(user.folder))
                        folders.Add(user.folder);

            Result result = Result.success;
            foreach (string folder in folders)
            {
                string installation = Path.Combine(folder, relative);
                try
                {
                    if (Directory.Exists(installation))
                        Directory.Delete(installation, true);
                }
                catch (Exception ex)
                {
                    tsglobal.WriteException("Uninstall " + installation, ex);
                    result = Result.partial;
                }
            }
            return result;
        }
    }
}
