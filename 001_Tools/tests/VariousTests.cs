/*
 * xUnit tests for the Various helpers: string cutting, zero padding, path splitting and cutting,
 * existence checks, byte formatting, culture letters, text padding by width, and the remembered
 * start folder. Pure helpers are called in-process. The start-folder tests run the example as a
 * child through Child, read its message box and pick a folder with xdotool. Parallel runs are
 * switched off for the assembly, because tests change the thread culture and find windows by title
 * on one display.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using Tools;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class VariousTests
{
    /// <summary>
    /// Built from the platform separator so the path expectations hold on Windows and on Unix.
    /// </summary>
    private static readonly string sep = Path.DirectorySeparatorChar.ToString();

    /// <summary>
    /// Each call creates a new folder under a random GUID folder in the temp path, with name as its
    /// last part. An empty name gives the GUID folder itself. Nothing here deletes these folders.
    /// </summary>
    private static string NewFolder(string name = "")
    {
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), name);
        Directory.CreateDirectory(folder);
        return folder;
    }

    /// <summary>Picks "Personal", the folder HOME, in the folder dialog and confirms it.</summary>
    private static void PickHomeFolder()
    {
        // Clicks at offset 100,86 inside the dialog, where this test expects the Personal entry to
        // be, so a change in the dialog's layout breaks it. Return then confirms the choice.
        Child.Xdotool("search --sync --onlyvisible --limit 1 --name \"Browse For Folder\" windowfocus mousemove --window %1 100 86 click 1");
        Child.Xdotool("key Return");
    }

    [Fact]
    public void LstrRstrAndDtlCutNullSafe()
    {
        Assert.Equal("ab", Various.LSTR("abc", 2));
        Assert.Equal("bc", Various.RSTR("abc", 2));
        // A count past the end returns the whole string instead of throwing. Null input and a
        // count of 0 give an empty string.
        Assert.Equal("abc", Various.RSTR("abc", 9));
        Assert.Equal("", Various.LSTR(null, 2));
        Assert.Equal("", Various.RSTR("abc", 0));
        // With 5, DTL keeps the day and month of a dd.MM.yyyy date.
        Assert.Equal("16.12", Various.DTL("16.12.2026", 5));
    }

    [Fact]
    public void Dt19AndLzPadWithZeros()
    {
        // Every part is zero-padded, so the result is always 19 characters.
        Assert.Equal("05.03.2024 07:08:09", Various.DT19(new DateTime(2024, 3, 5, 7, 8, 9)));
        Assert.Equal("007", Various.LZ(3, 7));
        // LZ pads up to the width but never cuts: 123 keeps three digits at width 2, and -5 is
        // returned unchanged.
        Assert.Equal("123", Various.LZ(2, 123));
        Assert.Equal("-5", Various.LZ(2, -5));
    }

    [Fact]
    public void CutPathCutsFoldersAndStopsAtADrive()
    {
        // Cutting 1 from \a\b\c\ drops the empty last part and c, leaving \a\b\. Cutting 0 from \a
        // drops only the file part a.
        Assert.Equal(sep + "a" + sep + "b" + sep, Various.CutPath(1, sep + "a" + sep + "b" + sep + "c" + sep));
        Assert.Equal(sep + "a" + sep, Various.CutPath(0, sep + "a"));
        // A drive stops the cutting: five levels from C:a\b leave C: and a separator.
        Assert.Equal("C:" + sep, Various.CutPath(5, "C:a" + sep + "b"));
        // Cutting past the root of a path with no drive gives an empty string.
        Assert.Equal("", Various.CutPath(3, sep + "a" + sep + "b"));
    }

    [Fact]
    public void SplitPathGivesFolderAndFile()
    {
        string path = "", file = "";
        Various.SplitPath(sep + "tmp" + sep + "x.txt", ref path, ref file);
        Assert.Equal(sep + "tmp" + sep, path);
        Assert.Equal("x.txt", file);
        // A bare name has no folder part, so path becomes empty and file keeps the name.
        Various.SplitPath("x.txt", ref path, ref file);
        Assert.Equal("", path);
        Assert.Equal("x.txt", file);
    }

    [Fact]
    public void IsPathAndIsFileTellWhatExists()
    {
        string folder = NewFolder();
        string file = Path.Combine(folder, "a.txt");
        File.WriteAllText(file, "a");
        Assert.True(Various.IsPath(folder));
        Assert.True(Various.IsFile(file));
        Assert.False(Various.IsPath(Path.Combine(folder, "missing")));
        Assert.False(Various.IsFile(Path.Combine(folder, "b.txt")));
        // Empty and null input give false instead of throwing.
        Assert.False(Various.IsPath(""));
        Assert.False(Various.IsFile(null));
    }

    [Fact]
    public void NzReplacesNullAndDbNull()
    {
        Assert.Equal("x", Various.NZ(null, "x"));
        Assert.Equal("x", Various.NZ(DBNull.Value, "x"));
        // Only null and DBNull are replaced. A 0 comes back as the int 0, not as the fallback.
        Assert.Equal(0, Various.NZ(0, "x"));
    }

    [Fact]
    public void UserLanguageFollowsTheCultureAndUserNameIsUpperCase()
    {
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        try
        {
            Assert.Equal('E', Various.GetUserLanguage());
            // Each entry is a culture name and, as its last character, the expected letter.
            // Spanish has no letter of its own and gives E.
            foreach (var pair in new[] { "de-DE G", "fr-CH F", "it-IT I", "es-ES E" })
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo(pair.Split(' ')[0]);
                Assert.Equal(pair[pair.Length - 1], Various.GetUserLanguage());
            }
        }
        finally
        {
            // Restored in finally so that a failed assert does not leave later tests in a changed
            // culture.
            Thread.CurrentThread.CurrentCulture = culture;
        }
        Assert.Equal(Environment.UserName.ToUpper(), Various.GetUserName());
    }

    [Fact]
    public void UserFileAndPdf4ProgramFallBackToAnotherLanguage()
    {
        string folder = NewFolder();
        File.WriteAllText(Path.Combine(folder, "guide.f.pdf"), "");
        File.WriteAllText(Path.Combine(folder, "Demo.g.pdf"), "");
        // guide.e.pdf is missing, so GetUserFile returns guide.f.pdf found beside it. other.e.pdf
        // has no variant in any language and comes back unchanged.
        Assert.Equal(Path.Combine(folder, "guide.f.pdf"), Various.GetUserFile(Path.Combine(folder, "guide.e.pdf")));
        Assert.Equal(Path.Combine(folder, "other.e.pdf"), Various.GetUserFile(Path.Combine(folder, "other.e.pdf")));
        string pdf = Various.PDF4Program(folder, "Demo");
        Assert.EndsWith("Demo.g.pdf", pdf);
        Assert.True(Various.IsFile(pdf));
        // With no file for Other, the name ending in Other.i.pdf is still returned. A blank folder
        // gives an empty string.
        Assert.EndsWith("Other.i.pdf", Various.PDF4Program(folder, "Other"));
        Assert.Equal("", Various.PDF4Program(" ", "Demo"));
    }

    [Fact]
    public void BytesShowInDecimalAndBinaryUnits()
    {
        // Decimal units divide by 1000: 500 bytes is 0.5 KB and 2500000000 is 2.5 GB.
        Assert.Equal("1.5 MB", Various.DecimalBytes2String(1500000));
        Assert.Equal("0.5 KB", Various.DecimalBytes2String(500));
        Assert.Equal("2.5 GB", Various.DecimalBytes2String(2500000000));
        // Binary units divide by 1024: 1536 = 1.5 × 1024 is 1.5 KiB, and 1610612736 = 1.5 × 1024³
        // is 1.5 GiB.
        Assert.Equal("1.5 KiB", Various.BinaryBytes2String(1536));
        Assert.Equal("1.5 GiB", Various.BinaryBytes2String(1610612736));
    }

    [Fact]
    public void FillTextPadsToTheWidthBeforeTheSecondText()
    {
        Font font = new Font(FontFamily.GenericSansSerif, 10);
        string narrow = "Name", wide = "Name";
        // Width 0 adds no spaces. Width 300 puts spaces between the texts until the result
        // measures near 300 in this font.
        Various.FillText(ref font, ref narrow, "X", 0);
        Various.FillText(ref font, ref wide, "X", 300);
        Assert.Equal("NameX", narrow);
        Assert.StartsWith("Name ", wide);
        Assert.EndsWith(" X", wide);
        Assert.InRange(Various.MeasureString(wide, ref font).Width, 290, 330);
    }

    [Fact]
    public void Quote39DoublesSingleQuotes()
    {
        Assert.Equal("it''s ''a''", Various.Quote39("it's 'a'"));
        Assert.Equal("plain", Various.Quote39("plain"));
    }

    [Fact]
    public void StartFolderIsAskedOnceAndRemembered()
    {
        // The dialog's "Personal" folder is HOME, named here after the product.
        string home = NewFolder("Demo");
        // HOME points at the new Demo folder, so the dialog's Personal entry is that folder.
        var first = new Child("ToolsExample.exe", "x.txt 1 Demo", home);
        Assert.Contains("Pick the folder of Demo", Child.CloseMessage());
        PickHomeFolder();
        Assert.Contains("GetStartFolder: " + home + Environment.NewLine, first.Finish());
        // The second child, with the same HOME, gets no dialog handling, so it only finishes in
        // time if the first choice was stored.
        Assert.Contains("GetStartFolder: " + home + Environment.NewLine, new Child("ToolsExample.exe", "x.txt 1 Demo", home).Finish());
    }

    [Fact]
    public void StartFolderNotNamedAfterTheProductEndsTheProcess()
    {
        string home = NewFolder("Other");
        // The picked folder is named Other while the product is Demo, so the example stops before
        // its GetStartFolder line. The earlier lines are still printed.
        var child = new Child("ToolsExample.exe", "x.txt 1 Demo", home);
        Child.CloseMessage();
        PickHomeFolder();
        string output = child.Finish();
        Assert.Contains("Quote39: x.txt", output);
        Assert.DoesNotContain("GetStartFolder", output);
    }
}
