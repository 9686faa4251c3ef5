/*
 * Static helpers for a Windows Forms program that wrap Visual Basic runtime calls for string
 * cutting, date and byte-size formatting, path handling and file tests, user culture and account
 * lookup, text padding by measured width, SQL quote doubling and a remembered start folder. LSTR
 * and RSTR pass their input through NZ, so null and DBNull behave like an empty string.
 * GetUserLanguage supplies the language letter that PDF4Program and Help build help-file names
 * from. IsFile and IsPath are the existence tests behind the file lookups and GetStartFolder.
 * GetStartFolder also uses CutPath to place its small text file beside the application's data
 * folders.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Tools
{
    /// <summary>
    /// Marked as a Visual Basic standard module, so Visual Basic callers can use its members
    /// without the class name.
    /// </summary>
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    public sealed class Various
    {
        
        /// <summary>
        /// Returns at most the first length characters; a longer length gives the whole string, and
        /// a null or DBNull-free null input gives "".
        /// </summary>
        public static string LSTR(string str, int length)
        {
            if (length < 1)
            {
                return "";
            }
            return Strings.Left(Conversions.ToString(Various.NZ(str, "")), length);
        }
        
        /// <summary>
        /// Same as LSTR but takes the last length characters, e.g. RSTR("abcdef", 2) gives "ef".
        /// </summary>
        public static string RSTR(string str, int length)
        {
            if (length < 1)
            {
                return "";
            }
            return Strings.Right(Conversions.ToString(Various.NZ(str, "")), length);
        }
        
        /// <summary>
        /// Builds day.month.year hour:minute:second with two-digit padding except the year, e.g. 5
        /// March 2021 9:07:03 gives "05.03.2021 09:07:03"; dt is converted again for each part, so
        /// it must be convertible to a date.
        /// </summary>
        public static string DT19(object dt)
        {
            return Various.LZ(2, DateAndTime.Day(Conversions.ToDate(dt))) + "." + Various.LZ(2, DateAndTime.Month(Conversions.ToDate(dt))) + "." + Conversions.ToString(DateAndTime.Year(Conversions.ToDate(dt))) + " " + Various.LZ(2, DateAndTime.Hour(Conversions.ToDate(dt))) + ":" + Various.LZ(2, DateAndTime.Minute(Conversions.ToDate(dt))) + ":" + Various.LZ(2, DateAndTime.Second(Conversions.ToDate(dt)));
        }

        /// <summary>
        /// Keeps only the leading length characters of an already formatted date string, e.g. 10
        /// takes the date part of a DT19 result.
        /// </summary>
        public static string DTL(string dt, short length)
        {
            return Various.LSTR(dt, length);
        }

        /// <summary>
        /// Removes cut trailing folders and returns the rest with one trailing separator; cut 0
        /// only normalises the trailing separator, and reaching a drive colon returns the drive
        /// root at once.
        /// </summary>
        public static string CutPath(int cut, string path)
        {
            if (Operators.CompareString(Various.RSTR(path, 1), Conversions.ToString(Path.DirectorySeparatorChar), false) == 0)
            {
                path = Various.LSTR(path, Strings.Len(path) - 1);
            }
            // Example with "C:\a\b\c\" and cut 2: the trailing separator goes first, then
            // "C:\a\b", then "C:\a", giving "C:\a\"; "C:\a" with cut 2 reaches the colon and gives
            // "C:\".
            for (int i = cut; i >= 1; i--)
            {
                for (int position = Strings.Len(path); position >= 1; position--)
                {
                    char ch = Conversions.ToChar(Strings.Mid(path, position, 1));
                    if (ch == ':')
                    {
                        return Various.LSTR(path, position) + Conversions.ToString(Path.DirectorySeparatorChar);
                    }
                    // A path with no separator and no colon is left unchanged by the scan, so
                    // "abc" comes back as "abc\".
                    if (ch == Path.DirectorySeparatorChar)
                    {
                        path = Various.LSTR(path, position - 1);
                        break;
                    }
                }
            }
            // An empty result stays empty instead of becoming a lone separator.
            if (Operators.CompareString(path, "", false) != 0)
            {
                path = path + Conversions.ToString(Path.DirectorySeparatorChar);
            }
            return path;
        }
        
        /// <summary>
        /// Splits a full name into its folder, ending in a separator, and its file name through the
        /// ref parameters, e.g. "C:\data\a.txt" gives "C:\data\" and "a.txt"; each part that throws
        /// comes back as "".
        /// </summary>
        public static void SplitPath(string pathfile, ref string path, ref string file)
        {
            try
            {
                path = Path.GetDirectoryName(pathfile) + Conversions.ToString(Path.DirectorySeparatorChar);
                // A root or a bare file name gives a null or empty directory name, which turns into
                // a lone separator here and is reported as an empty path.
                if (Operators.CompareString(path, Conversions.ToString(Path.DirectorySeparatorChar), false) == 0)
                {
                    path = "";
                }
                // A drive root already ends in a separator, so the one added above is taken off.
                else if (path.EndsWith(Conversions.ToString(Path.DirectorySeparatorChar) + Conversions.ToString(Path.DirectorySeparatorChar)))
                {
                    path = Various.LSTR(path, path.Length - 1);
                }
            }
            catch (Exception ex)
            {
                // SetProjectError and ClearProjectError record the exception in the Visual Basic
                // Err object and reset it, so the failure is swallowed.
                ProjectData.SetProjectError(ex);
                path = "";
                ProjectData.ClearProjectError();
            }
            try
            {
                file = Path.GetFileName(pathfile);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                file = "";
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// True only when Dir, asked to include directories, returns a name for path; null, empty
        /// input or any exception from Dir gives false.
        /// </summary>
        public static bool IsPath(string path)
        {
            bool result;
            try
            {
                if (Information.IsNothing(path) || path.Length == 0)
                {
                    result = false;
                }
                else if (Operators.CompareString(FileSystem.Dir(path, FileAttribute.Directory), "", false) != 0)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                result = false;
                ProjectData.ClearProjectError();
            }
            return result;
        }

        /// <summary>
        /// Same test as IsPath but with Dir asked to include read-only files, so a read-only file
        /// still counts as present.
        /// </summary>
        public static bool IsFile(string file)
        {
            bool result;
            try
            {
                if (Information.IsNothing(file) || file.Length == 0)
                {
                    result = false;
                }
                else if (Operators.CompareString(FileSystem.Dir(file, FileAttribute.ReadOnly), "", false) != 0)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                result = false;
                ProjectData.ClearProjectError();
            }
            return result;
        }
        
        /// <summary>
        /// Treats both null and DBNull as missing and returns substitute for them; any other value,
        /// including "", is returned as is.
        /// </summary>
        public static object NZ(object test, object substitute)
        {
            object result;
            if (Information.IsNothing(test))
            {
                result = substitute;
            }
            else if (Information.IsDBNull(test))
            {
                result = substitute;
            }
            else
            {
                result = test;
            }
            return result;
        }
        
        /// <summary>
        /// Pads the decimal text of nr with leading zeros up to fill characters, e.g. LZ(2, 7)
        /// gives "07"; longer numbers such as 123 stay unchanged.
        /// </summary>
        public static string LZ(byte fill, int nr)
        {
            string text = Conversions.ToString(nr);
            while (Strings.Len(text) < fill)
            {
                text = "0" + text;
            }
            return text;
        }

        public static char GetUserLanguage()
        {
            // Substring needs a culture name of at least two characters; a shorter name throws
            // here.
            string left = Thread.CurrentThread.CurrentCulture.Name.Substring(0, 2);
            char result;
            if (Operators.CompareString(left, "en", false) == 0)
            {
                result = 'E';
            }
            else if (Operators.CompareString(left, "de", false) == 0)
            {
                // German maps to 'G', and every culture other than the four listed falls back to
                // 'E'.
                result = 'G';
            }
            else if (Operators.CompareString(left, "fr", false) == 0)
            {
                result = 'F';
            }
            else if (Operators.CompareString(left, "it", false) == 0)
            {
                result = 'I';
            }
            else
            {
                result = 'E';
            }
            return result;
        }
        
        public static string GetUserName()
        {
            // Sets the principal policy so the current thread principal is a WindowsPrincipal,
            // which the cast below relies on.
            AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal);
            string text = Strings.UCase(((WindowsPrincipal)Thread.CurrentPrincipal).Identity.Name);
            string[] parts = text.Split('\\');
            // The loop leaves text at the last piece after the backslash, so "DOMAIN\USER" becomes
            // "USER".
            for (int i = 0; i < parts.Length; i++)
            {
                text = parts[i];
            }
            text = text.ToUpper();
            return text;
        }
        
        /// <summary>
        /// Returns file if it exists; otherwise swaps the second-to-last dot-separated part for
        /// each of e, f, g, i and returns the first existing variant, else file unchanged.
        /// </summary>
        public static string GetUserFile(string file)
        {
            string result;
            if (Various.IsFile(file))
            {
                result = file;
            }
            else
            {
                // For "help.x.pdf" the parts are help, x and pdf, giving base "help." and
                // extension ".pdf", so help.e.pdf, help.f.pdf, help.g.pdf and help.i.pdf are tried
                // in that order; a name without a dot has too few parts for the indexing below,
                // which throws, and the catch lets file be returned.
                string[] parts = file.Split('.');
                try
                {
                    string extension = "." + parts[parts.Length - 1];
                    parts[parts.Length - 2].ToLower();
                    string baseName = "";
                    int i = 1;
                    while (i <= parts.Length - 2)
                    {
                        baseName = baseName + parts[i - 1] + ".";
                        i++;
                    }
                    string[] languages = "e,f,g,i".Split(',');
                    for (i = 0; i < languages.Length; i++)
                    {
                        string language = languages[i];
                        if (Various.IsFile(baseName + language + extension))
                        {
                            result = baseName + language + extension;
                            return result;
                        }
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                result = file;
            }
            return result;
        }

        /// <summary>
        /// Builds path\appname.&lt;letter&gt;.pdf from the user language, e.g. "C:\docs", "Tool"
        /// and a German culture give "C:\docs\Tool.g.pdf", then falls back through e, f, g, i.
        /// </summary>
        public static string PDF4Program(string path, string appname)
        {
            string language = Conversions.ToString(Various.GetUserLanguage());
            path = path.Trim();
            string result;
            try
            {
                // An empty trimmed path makes Substring throw, so the catch returns "".
                if (Operators.CompareString(path.Substring(path.Length - 1, 1), "\\", false) != 0)
                {
                    path += "\\";
                }
                appname = path + appname + ".";
                language = language.ToLower();
                result = appname + language + ".pdf";
                if (!Various.IsFile(result))
                {
                    // If none of the candidates exists, the loop ends with result at the last one
                    // tried, the ".i.pdf" name.
                    foreach (string letter in "e,f,g,i".Split(','))
                    {
                        result = appname + letter + ".pdf";
                        if (Various.IsFile(result))
                        {
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                result = "";
                ProjectData.ClearProjectError();
            }
            return result;
        }

        /// <summary>
        /// Starts app.&lt;letter&gt;.pdf with the language letter in upper case as GetUserLanguage
        /// returns it, unlike PDF4Program which lowercases it.
        /// </summary>
        public static void Help(string app)
        {
            try
            {
                Process.Start(app + "." + Conversions.ToString(Various.GetUserLanguage()) + ".pdf");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Any failure of the first start falls back to the German file; an exception from
                // this second start is not caught.
                Process.Start(app + ".g.pdf");
                ProjectData.ClearProjectError();
            }
        }
        
        /// <summary>
        /// Scales by powers of 1000 and rounds to one decimal; anything below a million is shown in
        /// KB, so 500 gives 0.5 KB.
        /// </summary>
        public static string DecimalBytes2String(long size)
        {
            string unit;
            decimal d;
            if (size < 1000000.0)
            {
                d = new decimal(size / 1000.0);
                unit = " KB";
            }
            else if (size < 1E+09)
            {
                d = new decimal(size / 1000000.0);
                unit = " MB";
            }
            else if (size < 1E+12)
            {
                d = new decimal(size / 1E+09);
                unit = " GB";
            }
            else if (size < 1E+15)
            {
                d = new decimal(size / 1E+12);
                unit = " TB";
            }
            else if (size < 1E+18)
            {
                d = new decimal(size / 1E+15);
                unit = " PB";
            }
            else if (size < 1E+21)
            {
                d = new decimal(size / 1E+18);
                unit = " EB";
            }
            else if (size < 1E+24)
            {
                d = new decimal(size / 1E+21);
                unit = " ZB";
            }
            else
            {
                d = new decimal(size / 1E+24);
                unit = " YB";
            }
            // Math.Round on a decimal rounds a midpoint to the even digit, so 1,250,000 bytes
            // gives 1.25 and then 1.2 MB.
            return Conversions.ToString(Math.Round(d, 1)) + unit;
        }
        
        /// <summary>
        /// Scales by powers of 1024, each threshold being the next power, e.g. 1536 bytes gives 1.5
        /// KiB; below 1,048,576 the result is in KiB.
        /// </summary>
        public static string BinaryBytes2String(long size)
        {
            string unit;
            decimal d;
            if (size < 1048576.0)
            {
                d = new decimal(size / 1024.0);
                unit = " KiB";
            }
            else if (size < 1073741824.0)
            {
                d = new decimal(size / 1048576.0);
                unit = " MiB";
            }
            else if (size < 1099511627776.0)
            {
                d = new decimal(size / 1073741824.0);
                unit = " GiB";
            }
            else if (size < 1125899906842624.0)
            {
                d = new decimal(size / 1099511627776.0);
                unit = " TiB";
            }
            else if (size < 1.152921504606847E+18)
            {
                d = new decimal(size / 1125899906842624.0);
                unit = " PiB";
            }
            else if (size < 1.1805916207174113E+21)
            {
                d = new decimal(size / 1.152921504606847E+18);
                unit = " EiB";
            }
            else if (size < 1.2089258196146292E+24)
            {
                d = new decimal(size / 1.1805916207174113E+21);
                unit = " ZiB";
            }
            else
            {
                d = new decimal(size / 1E+80);
                unit = " YiB";
            }
            return Conversions.ToString(Math.Round(d, 1)) + unit;
        }

        /// <summary>
        /// Appends spaces to t1 until its width plus the added space widths reaches ep2 minus the
        /// width of t2, then appends t2, so t2 ends near ep2.
        /// </summary>
        public static void FillText(ref Font f, ref string t1, string t2, float ep2)
        {
            SizeF size1 = Various.MeasureString(t1, ref f);
            SizeF size2 = Various.MeasureString(t2, ref f);
            SizeF spaceSize = Various.MeasureString(" ", ref f);
            // Widths are summed rather than measured again; t1 width 40, t2 width 20, ep2 100 and
            // space width 5 add spaces at 40 to 75, eight in all, and a t1 already too wide gets
            // none.
            for (float width = size1.Width; width < ep2 - size2.Width; width += spaceSize.Width)
            {
                t1 += " ";
            }
            t1 += t2;
        }

        public static SizeF MeasureString(string t, ref Font f)
        {
            // The font is copied with its size, unit and style; the 1x1 bitmap just supplies a
            // Graphics to measure with.
            Font font = new Font(f, f.Style);
            Bitmap bitmap = new Bitmap(1, 1);
            Graphics graphics = Graphics.FromImage(bitmap);
            SizeF result = graphics.MeasureString(t, font);
            // Only the copy, the Graphics and the bitmap are disposed; the caller's font stays
            // usable.
            font.Dispose();
            graphics.Dispose();
            bitmap.Dispose();
            return result;
        }
        
        /// <summary>
        /// Doubles each single quote so the text can sit inside a quoted SQL literal, e.g. "it's"
        /// becomes "it''s"; text without a quote is returned as is.
        /// </summary>
        public static string Quote39(string sql)
        {
            string result;
            if (Strings.InStr(1, sql, "'", CompareMethod.Binary) == 0)
            {
                result = sql;
            }
            else
            {
                result = "";
                int i = 1;
                while (i <= Strings.Len(sql))
                {
                    string ch = Strings.Mid(sql, i, 1);
                    result += ch;
                    if (ch == "'")
                    {
                        result += ch;
                    }
                    i++;
                }
            }
            return result;
        }
        
        /// <summary>
        /// Returns a folder remembered in product.txt or asks the user for one, using the dialog
        /// description as the product name in every check.
        /// </summary>
        public static string GetStartFolder(string msg, string product)
        {
            string folder = "";
            // LocalUserAppDataPath ends in company, product and version folders; cutting two
            // leaves the company folder, where the product's text file is kept.
            string savedFile = Various.CutPath(2, Application.LocalUserAppDataPath);
            savedFile = Various.CutPath(0, savedFile) + product + ".txt";
            FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
            folderBrowserDialog.Description = product;
            folderBrowserDialog.ShowNewFolderButton = false;
            if (Various.IsFile(savedFile))
            {
                using (StreamReader streamReader = new StreamReader(savedFile))
                {
                    folder = streamReader.ReadLine();
                }
                try
                {
                    // A stored folder is reused only when it ends with the product name, ignoring
                    // case; otherwise, or if the file is empty, it is deleted and the user is
                    // asked again.
                    if (Operators.CompareString(Various.RSTR(folder, folderBrowserDialog.Description.Length).ToLower(), folderBrowserDialog.Description.ToLower(), false) == 0)
                    {
                        return folder;
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                File.Delete(savedFile);
            }
            Interaction.MsgBox(msg, MsgBoxStyle.OkOnly, null);
            // If the dialog is cancelled, nothing is saved and "" is returned.
            if (folderBrowserDialog.ShowDialog() == DialogResult.OK)
            {
                folder = folderBrowserDialog.SelectedPath;
                // A picked folder must exist and contain a separator followed by the product name
                // somewhere in its path, otherwise the whole process is ended at this point.
                if (!Various.IsPath(folder) || !folder.ToLower().Contains(Conversions.ToString(Path.DirectorySeparatorChar) + folderBrowserDialog.Description.ToLower()))
                {
                    Process.GetCurrentProcess().Kill();
                }
            }
            else
            {
                return "";
            }
            // Creating the file first empties it, so the following appending write leaves the
            // chosen folder as its only content.
            using (FileStream fileStream = File.Create(savedFile))
            {
                fileStream.Close();
            }
            My.MyProject.Computer.FileSystem.WriteAllText(savedFile, folder, true);
            return folder;
        }
    }
}
