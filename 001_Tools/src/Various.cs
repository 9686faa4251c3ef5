using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Tools
{
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    public sealed class Various
    {
        
        /// <summary>
        /// A length below 1 gives ""; a null string is treated as "".
        /// </summary>
        public static string LSTR(string str, int length)
        {
            if (length < 1)
            {
                return "";
            }
            return Strings.Left(Conversions.ToString(Various.NZ(str, "")), length);
        }
        
        public static string RSTR(string str, int length)
        {
            if (length < 1)
            {
                return "";
            }
            return Strings.Right(Conversions.ToString(Various.NZ(str, "")), length);
        }
        
        public static string DT19(object dt)
        {
            return Various.LZ(2, DateAndTime.Day(Conversions.ToDate(dt))) + "." + Various.LZ(2, DateAndTime.Month(Conversions.ToDate(dt))) + "." + Conversions.ToString(DateAndTime.Year(Conversions.ToDate(dt))) + " " + Various.LZ(2, DateAndTime.Hour(Conversions.ToDate(dt))) + ":" + Various.LZ(2, DateAndTime.Minute(Conversions.ToDate(dt))) + ":" + Various.LZ(2, DateAndTime.Second(Conversions.ToDate(dt)));
        }

        public static string DTL(string dt, short length)
        {
            return Various.LSTR(dt, length);
        }

        public static string CutPath(int cut, string path)
        {
            // A trailing separator is removed first so that each pass of the loop below cuts a
            // folder name rather than an empty segment.
            if (Operators.CompareString(Various.RSTR(path, 1), Conversions.ToString(Path.DirectorySeparatorChar), false) == 0)
            {
                path = Various.LSTR(path, Strings.Len(path) - 1);
            }
            // Each pass removes the last path segment; a drive colon found while scanning
            // backwards ends the work early, so "C:\a\b" with cut 5 gives "C:\".
            for (int i = cut; i >= 1; i += -1)
            {
                for (int num = Strings.Len(path); num >= 1; num += -1)
                {
                    char ch = Conversions.ToChar(Strings.Mid(path, num, 1));
                    if (ch == ':')
                    {
                        return Various.LSTR(path, num) + Conversions.ToString(Path.DirectorySeparatorChar);
                    }
                    if (ch == Path.DirectorySeparatorChar)
                    {
                        path = Various.LSTR(path, num - 1);
                        break;
                    }
                }
            }
            // A separator is added back only for a non-empty result, so cutting every segment of a
            // path without a drive gives "".
            if (Operators.CompareString(path, "", false) != 0)
            {
                path = path + Conversions.ToString(Path.DirectorySeparatorChar);
            }
            return path;
        }
        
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
                ProjectData.SetProjectError(ex);
                path = "";
                ProjectData.ClearProjectError();
            }
            try
            {
                file = Path.GetFileName(pathfile);
            }
            catch (Exception ex3)
            {
                ProjectData.SetProjectError(ex3);
                file = "";
                ProjectData.ClearProjectError();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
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

        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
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
        /// Both null and DBNull are replaced, so database values can be passed in directly.
        /// </summary>
        public static object NZ(object test, object substitute)
        {
            object result;
            if (Information.IsNothing(RuntimeHelpers.GetObjectValue(test)))
            {
                result = RuntimeHelpers.GetObjectValue(substitute);
            }
            else if (Information.IsDBNull(RuntimeHelpers.GetObjectValue(test)))
            {
                result = RuntimeHelpers.GetObjectValue(substitute);
            }
            else
            {
                result = RuntimeHelpers.GetObjectValue(test);
            }
            return result;
        }
        
        /// <summary>
        /// Zeros are added on the left until the length reaches fill; a longer number is not cut,
        /// and a minus sign counts in the length.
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
            string left = Thread.CurrentThread.CurrentCulture.Name.Substring(0, 2);
            char result;
            if (Operators.CompareString(left, "en", false) == 0)
            {
                result = 'E';
            }
            else if (Operators.CompareString(left, "de", false) == 0)
            {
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
            // This must run before Thread.CurrentPrincipal is read, so that the cast below gets a
            // WindowsPrincipal.
            AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal);
            string text = Strings.UCase(((WindowsIdentity)((WindowsPrincipal)Thread.CurrentPrincipal).Identity).Name);
            string[] array = text.Split(new char[]
            {
                '\\'
            });
            // Only the last part after a backslash is kept, so "DOMAIN\USER" gives "USER" and a
            // name without a backslash stays whole.
            for (int i = 0; i < array.Length; i++)
            {
                text = array[i];
            }
            text = text.ToUpper();
            return text;
        }
        
        public static string GetUserFile(string file)
        {
            string result;
            if (Various.IsFile(file))
            {
                result = file;
            }
            else
            {
                string[] array = file.Split(new char[]
                {
                    '.'
                });
                try
                {
                    // The last dot part is the extension and every part before the second to last
                    // one is kept as the base, so "guide.g.pdf" is tried as "guide.e.pdf",
                    // "guide.f.pdf", "guide.g.pdf" and then "guide.i.pdf".
                    string extension = "." + array[array.Length - 1];
                    array[array.Length - 2].ToLower();
                    string text = "";
                    int num2 = array.Length - 2;
                    int i = 1;
                    while (i <= num2)
                    {
                        text = text + array[i - 1] + ".";
                        i++;
                    }
                    string[] array3 = "e,f,g,i".Split(new char[]
                    {
                        ','
                    });
                    for (i = 0; i < array3.Length; i++)
                    {
                        string language = array3[i];
                        if (Various.IsFile(text + language + extension))
                        {
                            result = text + language + extension;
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

        public static string PDF4Program(string path, string appname)
        {
            string text = Conversions.ToString(Various.GetUserLanguage());
            path = path.Trim();
            string result;
            try
            {
                // An empty or whitespace path makes Substring throw, and the method then returns
                // "".
                if (Operators.CompareString(path.Substring(path.Length - 1, 1), "\\", false) != 0)
                {
                    path += "\\";
                }
                appname = path + appname + ".";
                text = text.ToLower();
                result = appname + text + ".pdf";
                // If no language file exists, result stays the last name tried, the one with "i",
                // even though that file is missing.
                if (!Various.IsFile(result))
                {
                    foreach (string text2 in "e,f,g,i".Split(new char[]
                    {
                        ','
                    }))
                    {
                        result = appname + text2 + ".pdf";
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

        public static void Help(string app)
        {
            try
            {
                // The language letter stays upper case here, unlike in PDF4Program; if starting
                // the file fails, the German ".g.pdf" is tried, and an error from that second
                // start is not caught.
                Process.Start(app + "." + Conversions.ToString(Various.GetUserLanguage()) + ".pdf");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Process.Start(app + ".g.pdf");
                ProjectData.ClearProjectError();
            }
        }
        
        public static string DecimalBytes2String(long size)
        {
            string text;
            decimal d;
            // Sizes are split into powers of 1000 and rounded to one decimal, so 1500000 gives
            // "1.5 MB" in the current culture format; anything below 1000000, even 0, is shown in
            // KB.
            if (size < 1000000.0)
            {
                d = new decimal(size / 1000.0);
                text = " KB";
            }
            else if (size < 1E+09)
            {
                d = new decimal(size / 1000000.0);
                text = " MB";
            }
            else if (size < 1E+12)
            {
                d = new decimal(size / 1E+09);
                text = " GB";
            }
            else if (size < 1E+15)
            {
                d = new decimal(size / 1E+12);
                text = " TB";
            }
            else if (size < 1E+18)
            {
                d = new decimal(size / 1E+15);
                text = " PB";
            }
            else if (size < 1E+21)
            {
                d = new decimal(size / 1E+18);
                text = " EB";
            }
            else if (size < 1E+24)
            {
                d = new decimal(size / 1E+21);
                text = " ZB";
            }
            else
            {
                d = new decimal(size / 1E+24);
                text = " YB";
            }
            text = Conversions.ToString(Math.Round(d, 1)) + text;
            return text;
        }
        
        public static string BinaryBytes2String(long size)
        {
            string text;
            decimal d;
            if (size < 1048576.0)
            {
                d = new decimal(size / 1024.0);
                text = " KiB";
            }
            else if (size < 1073741824.0)
            {
                d = new decimal(size / 1048576.0);
                text = " MiB";
            }
            else if (size < 1099511627776.0)
            {
                d = new decimal(size / 1073741824.0);
                text = " GiB";
            }
            else if (size < 1125899906842624.0)
            {
                d = new decimal(size / 1099511627776.0);
                text = " TiB";
            }
            else if (size < 1.152921504606847E+18)
            {
                d = new decimal(size / 1125899906842624.0);
                text = " PiB";
            }
            else if (size < 1.1805916207174113E+21)
            {
                d = new decimal(size / 1.152921504606847E+18);
                text = " EiB";
            }
            else if (size < 1.2089258196146292E+24)
            {
                d = new decimal(size / 1.1805916207174113E+21);
                text = " ZiB";
            }
            else
            {
                // This branch divides by 1E+80 rather than by 1024 to the 8th power, but like the
                // others above EiB it is never reached from a long.
                d = new decimal(size / 1E+80);
                text = " YiB";
            }
            text = Conversions.ToString(Math.Round(d, 1)) + text;
            return text;
        }

        public static void FillText(ref Font f, ref string t1, string t2, float ep2)
        {
            SizeF sizeF = Various.MeasureString(t1, ref f);
            SizeF sizeF2 = Various.MeasureString(t2, ref f);
            SizeF sizeF3 = Various.MeasureString(" ", ref f);
            // Spaces are added one width at a time until t1 plus t2 would reach ep2, so the result
            // can run past ep2 by up to one space.
            for (float num = sizeF.Width; num < ep2 - sizeF2.Width; num += sizeF3.Width)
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
            font.Dispose();
            graphics.Dispose();
            bitmap.Dispose();
            return result;
        }
        
        public static string Quote39(string sql)
        {
            string result;
            if (Strings.InStr(1, sql, "'", CompareMethod.Binary) == 0)
            {
                result = sql;
            }
            else
            {
                string left = sql;
                result = "";
                int num = Strings.Len(left);
                int i = 1;
                while (i <= num)
                {
                    object right = Strings.Mid(left, i, 1);
                    result = Conversions.ToString(Operators.ConcatenateObject(result, right));
                    // Each single quote is doubled, so "it's" becomes "it''s", the form SQL
                    // expects inside a quoted string.
                    if (Operators.ConditionalCompareObjectEqual(right, '\'', false))
                    {
                        result = Conversions.ToString(Operators.ConcatenateObject(result, right));
                    }
                    i++;
                }
            }
            return result;
        }
        
        public static string GetStartFolder(string msg, string product)
        {
            string text = "";
            // CutPath(2, ...) drops the last two folders of the local app data path, and
            // CutPath(0, ...) only makes sure it ends in a separator, so the text file sits two
            // levels above that path and is named after the product.
            string text2 = Various.CutPath(2, Application.LocalUserAppDataPath);
            text2 = Various.CutPath(0, text2) + product + ".txt";
            FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
            folderBrowserDialog.Description = product;
            folderBrowserDialog.ShowNewFolderButton = false;
            if (Various.IsFile(text2))
            {
                using (StreamReader streamReader = new StreamReader(text2))
                {
                    text = streamReader.ReadLine();
                }
                try
                {
                    // A remembered folder is reused only if its path ends with the product name,
                    // compared without case; a shorter saved line makes RSTR return the whole
                    // line, which then fails the match and the file is deleted.
                    if (Operators.CompareString(Various.RSTR(text, folderBrowserDialog.Description.Length).ToLower(), folderBrowserDialog.Description.ToLower(), false) == 0)
                    {
                        return text;
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                File.Delete(text2);
            }
            Interaction.MsgBox(msg, MsgBoxStyle.OkOnly, null);
            // If the dialog is cancelled, nothing is saved and "" is returned.
            if (folderBrowserDialog.ShowDialog() == DialogResult.OK)
            {
                text = folderBrowserDialog.SelectedPath;
                // A picked folder must exist and contain a separator followed by the product name
                // somewhere in its path, otherwise the whole process is ended at this point.
                if (!Various.IsPath(text) || !text.ToLower().Contains(Conversions.ToString(Path.DirectorySeparatorChar) + folderBrowserDialog.Description.ToLower()))
                {
                    Process.GetCurrentProcess().Kill();
                }
            }
            else
            {
                return "";
            }
            using (FileStream fileStream = File.Create(text2))
            {
                fileStream.Close();
            }
            // The file was just created empty, so appending the single selected path leaves
            // exactly one line, which is what the ReadLine above reads back on the next call.
            My.MyProject.Computer.FileSystem.WriteAllText(text2, text, true);
            return text;
        }
    }
}
