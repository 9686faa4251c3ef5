/*
 * Tests of LicenseCheck. CheckServer runs through the example in a child process on licence files
 * written to a temp folder, and its message box text is read back through xdotool and the
 * clipboard. The trial stored in the Visual Basic settings store is checked in-process, and an
 * expired trial is checked in a child. The class's own Main lets the test assembly be started as
 * that child. Parallel runs are off because the tests share the display and the settings store.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using Microsoft.VisualBasic;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class LicenseCheckTests
{
    // Started as a child by TrialEndsTheProcessWhenItIsOver: checks the trial of key args[0] for user args[1].
    private static void Main(string[] args)
    {
        // The line after the check prints only if CheckRegistry did not end the process.
        string key = args[0], user = args[1];
        new LicenseCheck.LicenseCheck().CheckRegistry(ref key, ref user);
        Console.WriteLine("trial active");
    }

    /// <summary>Runs the example on a licence file (none for null); returns its message and what it printed.</summary>
    private static string[] CheckServerWith(string license)
    {
        // A new folder per run. The licence is written as Demo.License, matching the product Demo
        // passed to the example.
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        if (license != null)
        {
            File.WriteAllText(Path.Combine(folder, "Demo.License"), license);
        }
        var child = new Child("LicenseCheckExample.exe", "\"" + folder + "\" Demo 1");
        // The message box has to be closed before Finish, or the child does not end and Finish
        // times out.
        return new[] { Child.CloseMessage(), child.Finish() };
    }

    [Fact]
    public void CheckServerRefusesAMissingLicense()
    {
        string[] result = CheckServerWith(null);
        Assert.Contains("no license available", result[0]);
        Assert.DoesNotContain("Version", result[1]);
    }

    [Fact]
    public void CheckServerRefusesAFileThatIsNotThreeRecords()
    {
        foreach (string license in new[] { "\u0001a\u0001b", "\u0009ab" })
        {
            string[] result = CheckServerWith(license);
            Assert.Contains("invalid license", result[0]);
            Assert.DoesNotContain("Version", result[1]);
        }
    }

    [Fact]
    public void CheckServerRefusesASealThatDoesNotFit()
    {
        // Three records pass the count but fail the seal. The version text goes to the message
        // box, and the process ends before printing its Version line.
        string[] result = CheckServerWith("\u0001a\u0001b\u0001c");
        Assert.Contains("Version: License-Owner does not fit with Software-Owner", result[0]);
        Assert.DoesNotContain("Version:", result[1]);
    }

    [Fact]
    public void TrialIsKeptThirtyDaysAndRemoved()
    {
        // A random key keeps runs apart. The settings name expected here is the key in upper case,
        // then .DALTANOR., then the user.
        string key = "Test" + Guid.NewGuid().ToString("N"), user = "TESTER", app = key.ToUpper() + ".DALTANOR.TESTER";
        var check = new LicenseCheck.LicenseCheck();
        try
        {
            check.CheckRegistry(ref key, ref user);
            string saved = Interaction.GetSetting(app, "Section", "Key", "FALSE");
            string expires = "EXEC" + LicenseCheck.LicenseCheck.Date2HEX(DateTime.Now.AddDays(30));
            // Only EXEC and the first two groups (14 characters) are compared. The last group
            // counts down from the time of day, which can change between the two calls.
            Assert.Equal(expires.Substring(0, 14), saved.Substring(0, 14));
            // A second check leaves the stored value as it was, so the thirty days do not restart.
            check.CheckRegistry(ref key, ref user);
            Assert.Equal(saved, Interaction.GetSetting(app, "Section", "Key", "FALSE"));
        }
        finally
        {
            check.DeleteRegistry(ref key, ref user);
        }
        Assert.Equal("FALSE", Interaction.GetSetting(app, "Section", "Key", "FALSE"));
    }

    [Fact]
    public void TrialEndsTheProcessWhenItIsOver()
    {
        string key = "Test" + Guid.NewGuid().ToString("N"), app = key.ToUpper() + ".DALTANOR.TESTER";
        // An expiry of yesterday is stored before the child starts, so the child's check must end
        // it.
        Interaction.SaveSetting(app, "Section", "Key", "EXEC" + LicenseCheck.LicenseCheck.Date2HEX(DateTime.Now.AddDays(-1)));
        try
        {
            var child = new Child("LicenseCheck.Tests.exe", key + " TESTER");
            Assert.Contains("License: Sorry, the test time is over!", Child.CloseMessage());
            Assert.DoesNotContain("trial active", child.Finish());
        }
        finally
        {
            // Deletes the whole settings entry for the key, even when the asserts fail.
            Interaction.DeleteSetting(app);
        }
    }

    [Fact]
    public void Date2HexCountsDown()
    {
        // 9999-2026 = 7973 = 1F25; "87" + "83" = 8783 = 224F; "89" + "69" = 8969 = 2309.
        Assert.Equal("1F25-224F-2309", LicenseCheck.LicenseCheck.Date2HEX(new DateTime(2026, 12, 16, 10, 30, 0)));
    }

    [Fact]
    public void UserNameAndLanguage()
    {
        Assert.Equal(Environment.UserName.ToUpper(), LicenseCheck.LicenseCheck.GetUserName());
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        try
        {
            // Dutch has no letter of its own and gives E.
            foreach (var pair in new[] { "en-US E", "de-CH G", "fr-FR F", "it-IT I", "nl-NL E" })
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo(pair.Split(' ')[0]);
                Assert.Equal(pair[pair.Length - 1], LicenseCheck.LicenseCheck.GetUserLang());
            }
        }
        finally
        {
            Thread.CurrentThread.CurrentCulture = culture;
        }
    }
}
