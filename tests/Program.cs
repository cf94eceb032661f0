using System;
using System.Diagnostics;
using System.IO;
using System.Text;

/// <summary>
/// Runs the built programs under mono, as a user starts them from a folder.
/// </summary>
static class Program
{
    public static string NewFolder()
    {
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return folder;
    }

    /// <summary>Runs the exe in the folder with the given standard input; returns what it printed.</summary>
    public static string Run(string exe, string folder, string input, string args = "")
    {
        string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe);
        var info = new ProcessStartInfo("mono", "\"" + path + "\" " + args)
        {
            WorkingDirectory = folder,
            UseShellExecute = false,
            RedirectStandardInput = true,
            RedirectStandardOutput = true,
            StandardOutputEncoding = new UTF8Encoding(false),
        };
        info.EnvironmentVariables["LANG"] = "C.UTF-8";
        using (Process process = Process.Start(info))
        {
            process.StandardInput.Write(input);
            process.StandardInput.Close();
            string output = process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            return output;
        }
    }
}
