using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

// An example started in a child process on the test's display; xdotool drives its dialogs.
sealed class Child
{
    private readonly Process process;
    private readonly StringBuilder output = new StringBuilder();

    public Child(string exe, string args, string home = null)
    {
        var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + "\" " + args)
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
        };
        if (home != null)
        {
            info.EnvironmentVariables["HOME"] = home;
            info.EnvironmentVariables.Remove("XDG_DATA_HOME");
        }
        process = new Process { StartInfo = info };
        process.OutputDataReceived += (s, e) => { lock (output) { output.AppendLine(e.Data); } };
        process.Start();
        process.BeginOutputReadLine();
    }

    /// <summary>Waits for the child to end and returns what it printed.</summary>
    public string Finish()
    {
        if (!process.WaitForExit(30000))
        {
            process.Kill();
            throw new TimeoutException("the child did not end");
        }
        process.WaitForExit();
        lock (output) { return output.ToString(); }
    }

    /// <summary>Runs a command and returns what it printed; fails when the command fails.</summary>
    public static string Run(string command, string args)
    {
        var info = new ProcessStartInfo(command, args) { UseShellExecute = false, RedirectStandardOutput = true };
        using (var run = Process.Start(info))
        {
            string printed = run.StandardOutput.ReadToEnd();
            run.WaitForExit();
            Thread.Sleep(500);
            if (run.ExitCode != 0)
            {
                throw new InvalidOperationException(command + " " + args + " failed");
            }
            return printed;
        }
    }

    /// <summary>Runs xdotool; "search --sync" waits up to 20 seconds for the window.</summary>
    public static void Xdotool(string args)
    {
        Run("timeout", "20 xdotool " + args);
    }

    /// <summary>Copies the text of the message box that the child shows, then closes it with Return.</summary>
    public static string CloseMessage()
    {
        Xdotool("search --sync --onlyvisible --limit 1 --name ^OK$ windowfocus");
        Xdotool("key ctrl+c");
        string text = Run("xclip", "-o -selection clipboard");
        Xdotool("key Return");
        return text;
    }
}
