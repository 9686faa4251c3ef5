/*
 * Validates a product license file and ends the process when a check fails. CheckServer finds the
 * license directory and product name, reads "<product>.License" and splits it into length-prefixed
 * records. It verifies those records with Password.PWD4Test, then checks the product name, the
 * user count, the version digits, and either a trial period kept in the registry or an expiry
 * date. Failures go through ABEND, which shows a message and kills the current process, so no code
 * after an ABEND call runs. The parsed details are left in licinfo, and the method returns the
 * version string, prefixed with "Trial=" for a demo license.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using Compare;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Password2Encrypt;
using Tools;

namespace LicenseCheck
{
    public class LicenseCheck
    {
        public string licinfo;

        /// <summary>
        /// inUse is the number of users to compare with the licensed maximum. An empty licpath or
        /// prodname falls back to the application's startup path or product name.
        /// </summary>
        public string CheckServer(int inUse, string licpath = "", string prodname = "")
        {
            string ver = Application.ProductVersion;
            string user = GetUserName();
            if (Operators.CompareString(licpath, "", false) == 0)
            {
                licpath = Application.StartupPath;
            }

            licpath = Tools.Various.CutPath(0, licpath);

            if (Operators.CompareString(prodname, "", false) == 0)
            {
                prodname = Application.ProductName;
            }

            try
            {
                // No separator is inserted here, so the file name is licpath, as returned by
                // CutPath, followed directly by prodname and ".License".
                string licfile = licpath + prodname + ".License";
                if (!File.Exists(licfile))
                {
                    // A missing file is accepted only when the path looks like a development build
                    // folder; otherwise the process ends.
                    if (!Check4Development(ref licpath, ref prodname))
                    {
                        ABEND("no license available");
                    }
                }
                else
                {
                    string err = "invalid license";
                    var lic4Array = new ArrayList();
                    var reader = new StreamReader(licfile);
                    string licenseText = reader.ReadToEnd();
                    reader.Close();
                    int i = 0;
                    int length;
                    string[] array;
                    try
                    {
                        while (i < licenseText.Length - 1)
                        {
                            length = Strings.AscW(licenseText.Substring(i, 1));
                            lic4Array.Add(licenseText.Substring(i + 1, length));
                            i = checked(i + (length + 1));
                        }
                    }
                    catch (Exception ex3)
                    {
                        ProjectData.SetProjectError(ex3);
                        ABEND(err);
                        ProjectData.ClearProjectError();
                    }

                    // Exactly three records are required: the data, a second value checked with
                    // it, and a company seal.
                    if (lic4Array.Count != 3)
                    {
                        ABEND(err);
                    }

                    string lic4 = Conversions.ToString(lic4Array[2]);
                    // The third record must match the company name from the assembly info.
                    // PWD4Test takes both arguments by ref, so the possibly changed value is
                    // written back into the list.
                    bool checkCompany = this.CheckCompany(ref lic4);
                    lic4Array[2] = lic4;
                    if (!checkCompany)
                    {
                        ABEND("Version: License-Owner does not fit with Software-Owner");
                    }

                    string lic1 = Conversions.ToString(lic4Array[0]);
                    string lic2 = Conversions.ToString(lic4Array[1]);
                    // The first two records are checked as a pair. The first is then parsed, so
                    // its written-back value is the one that gets used.
                    bool checkPassword = Password.PWD4Test(ref lic1, ref lic2);
                    lic4Array[1] = lic2;
                    lic4Array[0] = lic1;
                    if (!checkPassword)
                    {
                        ABEND(err);
                    }

                    array = Strings.Split(lic4Array[0].ToString(), "\u0001");
                    lic4Array.Clear();
                    foreach (string text in array)
                    {
                        lic4Array.Add(text);
                    }

                    licinfo = lic4Array[4] + " (" + lic4Array[2] + ")" + '\u0001' + lic4Array[3] + '\u0001' + lic4Array[1];

                    // Produktname im Schlüssel und Ausgabedatei unterscheiden sich im großem Buchstaben
                    if (lic4Array[0].ToString().ToUpper() != prodname.ToUpper())
                    {
                        ABEND(err);
                    }

                    // A late-bound VB comparison of the integer inUse with the user-count field,
                    // which is stored as text.
                    if (Operators.ConditionalCompareObjectGreater(inUse, lic4Array[1], false))
                    {
                        ABEND("License for maximally " + lic4Array[1] + " users");
                    }

                    string[] verArray = ver.Split('.');
                    string[] licVersion = Conversions.ToString(lic4Array[2]).Split('.');
                    string version = "";
                    string licVers = "";
                    foreach (string item in verArray)
                    {
                        version += item;
                    }

                    foreach (string item in licVersion)
                    {
                        licVers += item;
                    }

                    int num3 = licVers.Length - 1;
                    for (i = 0; i <= num3; i = checked(i + 1))
                    {
                        // When the software version has fewer digits, the remaining license digits
                        // are ignored.
                        if (i > checked(version.Length - 1))
                        {
                            break;
                        }

                        if (Operators.CompareString(
                            licVers.Substring(i, 1),
                            version.Substring(i, 1),
                            false) != 0)
                        {
                            ABEND("Version: License " +
                                  lic4Array[2] +
                                  " does not fit with software " +
                                  ver);
                        }
                    }

                    // A "DEMO" type does not use a date here; the trial window is tracked in the
                    // registry under field 4 and the Windows user name.
                    if (Operators.CompareString(lic4Array[3].ToString().ToUpper(), "DEMO", false) == 0)
                    {
                        var lic5 = Conversions.ToString(lic4Array[4]);
                        CheckRegistry(ref lic5, ref user);
                        lic4Array[4] = lic5;
                        Interaction.MsgBox("Trial license active");
                        ver = "Trial=" + ver;
                    }
                    else
                    {
                        // Any other type may carry an expiry date after a tab. Without a tab there
                        // is no expiry. A date that cannot be parsed throws and ends in ABEND.
                        array = lic4Array[3].ToString().Split('\t');
                        if (array.Length != 1)
                        {
                            DateTime licExpires = Conversions.ToDate(array[1]);
                            DateTime now = DateAndTime.Now;
                            if (Class1.CompareD(ref licExpires, ref now) < 0)
                            {
                                ABEND("License expired");
                            }

                            // A warning is shown when fewer than 6 whole days remain before
                            // expiry.
                            if (DateAndTime.DateDiff(DateInterval.Day,
                                    DateAndTime.Now,
                                    licExpires) < 6L)
                            {
                                Interaction.MsgBox("License expires on " + array[1],
                                    MsgBoxStyle.OkOnly,
                                    null);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ABEND("LicenseCheck(1) " + ex2.Message);
                ProjectData.ClearProjectError();
            }

            // Reached only when every check passed, or when a development folder stood in for a
            // missing license.
            return ver;
        }

        /// <summary>
        /// Tests the license seal against the company name; PWD4Test may rewrite seal through the
        /// ref parameter.
        /// </summary>
        private bool CheckCompany(ref string seal)
        {
            string text = My.MyProject.Application.Info.CompanyName;
            bool flag = Password.PWD4Test(ref text, ref seal);
            return flag;
        }

        /// <summary>
        /// On the first run the stored value is absent, so the default "FALSE" is read; it does not
        /// start with "EXEC", and an entry dated 30 days ahead is written. Later runs compare the
        /// current encoding with the stored one.
        /// </summary>
        public void CheckRegistry(ref string lickey, ref string user)
        {
            try
            {
                string text =
                    Interaction.GetSetting(
                        Conversions.ToString(MakeAppname(ref lickey, ref user)),
                        "Section",
                        "Key",
                        "FALSE");
                // A stored value shorter than four characters makes Substring throw, and the catch
                // ends the process.
                if (Operators.CompareString(text.Substring(0, 4), "EXEC", false) == 0)
                {
                    text = text.Substring(
                        Strings.Len("EXEC"),
                        checked(text.Length - Strings.Len("EXEC")));
                    // The comparison is a binary string comparison of the two Date2HEX encodings;
                    // the trial ends when the current encoding sorts before the stored one.
                    if (Operators.CompareString(
                            Conversions.ToString(Date2HEX(DateAndTime.Now)),
                            text,
                            false) < 0)
                    {
                        ABEND("License: Sorry, the test time is over!");
                    }
                }
                else
                {
                    Interaction.SaveSetting(
                        Conversions.ToString(MakeAppname(ref lickey, ref user)),
                        "Section",
                        "Key",
                        Conversions.ToString(
                            Operators.ConcatenateObject(
                                "EXEC",
                                Date2HEX(DateAndTime.DateAdd("d", 30.0, DateAndTime.Now)))));
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ABEND("CheckRegistry(1) " + ex2.Message);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// The registry application name is the upper-cased key, a fixed infix and the upper-cased
        /// user, so each key and user pair gets its own entry.
        /// </summary>
        private object MakeAppname(ref string lickey, ref string user)
        {
            return Strings.UCase(lickey) + ".DALTANOR." + Strings.UCase(user);
        }

        /// <summary>
        /// Builds "year-monthday-hourminute". Each part is subtracted from a fixed number, and the
        /// pairs are concatenated as decimal text before being turned into hex. Month 3 and day 5
        /// give "96"+"94" = "9694", which becomes hex 25DE. Every subtraction yields exactly two
        /// digits for valid dates, so each pair always forms a four-digit number.
        /// </summary>
        public static object Date2HEX(DateTime dt)
        {
            object obj = Conversion.Hex((9999 - DateAndTime.DatePart(
                DateInterval.Year,
                dt,
                FirstDayOfWeek.Sunday,
                FirstWeekOfYear.Jan1))) + "-";
            obj = Operators.ConcatenateObject(
                Operators.ConcatenateObject(
                    obj,
                    Conversion.Hex(Conversions.ToString(99 - DateAndTime.DatePart(
                            DateInterval.Month,
                            dt,
                            FirstDayOfWeek.Sunday,
                            FirstWeekOfYear.Jan1)) +
                        Conversions.ToString(99 - DateAndTime.DatePart(
                            DateInterval.Day,
                            dt,
                            FirstDayOfWeek.Sunday,
                            FirstWeekOfYear.Jan1)))),
                "-");
            obj = Operators.ConcatenateObject(
                obj,
                Conversion.Hex(Conversions.ToString(99 - DateAndTime.DatePart(
                        DateInterval.Hour,
                        dt,
                        FirstDayOfWeek.Sunday,
                        FirstWeekOfYear.Jan1)) +
                    Conversions.ToString(99 - DateAndTime.DatePart(
                        DateInterval.Minute,
                        dt,
                        FirstDayOfWeek.Sunday,
                        FirstWeekOfYear.Jan1))));
            return obj;
        }

        /// <summary>
        /// Removes the whole "Section" for this key and user, for example to reset a trial. Errors
        /// are ignored.
        /// </summary>
        public void DeleteRegistry(ref string lickey, ref string user)
        {
            try
            {
                Interaction.DeleteSetting(
                    Conversions.ToString(MakeAppname(ref lickey, ref user)),
                    "Section");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// GetUpperBound(0) &gt; 0 means at least two processes share this name. The current
        /// process then kills itself, leaving the earlier instance running.
        /// </summary>
        public static void DualProcessKill()
        {
            Process currentProcess = Process.GetCurrentProcess();
            if (Process.GetProcessesByName(currentProcess.ProcessName).GetUpperBound(0) > 0)
            {
                currentProcess.Kill();
            }
        }

        /// <summary>
        /// An empty msg suppresses the dialog, but the process is still killed. The text shows the
        /// last VB error description after the message.
        /// </summary>
        public static void ABEND(string msg)
        {
            if (Operators.CompareString(msg, "", false) != 0)
            {
                Interaction.MsgBox(
                    msg + "\r\n" + Information.Err().Description,
                    MsgBoxStyle.Critical | MsgBoxStyle.MsgBoxSetForeground,
                    null);
            }

            Process.GetCurrentProcess().Kill();
        }

        public static string GetUserName()
        {
            // Sets the principal policy so that Thread.CurrentPrincipal carries a WindowsIdentity,
            // which the cast on the next statement requires.
            AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal);
            WindowsIdentity windowsIdentity =
                (WindowsIdentity)Thread.CurrentPrincipal.Identity;

            string text = Strings.UCase(windowsIdentity.Name);
            string[] array = text.Split('\\');
            int num = 0;
            // Keeps only the last backslash-separated segment, so "DOMAIN\USER" becomes "USER". A
            // name without a backslash is returned upper-cased as it is.
            while (num < array.Length)
            {
                text = array[num];
                num = checked(num + 1);
            }

            return text;
        }

        public static char GetUserLang()
        {
            // Uses the first two characters of the culture name. A culture name shorter than two
            // characters makes Substring throw.
            string text = Thread.CurrentThread.CurrentCulture.Name.Substring(0, 2);
            char result;
            if (Operators.CompareString(text, "en", false) != 0)
            {
                if (Operators.CompareString(text, "de", false) != 0)
                {
                    if (Operators.CompareString(text, "fr", false) != 0)
                    {
                        if (Operators.CompareString(text, "it", false) != 0)
                        {
                            // Every language other than German, French and Italian falls back to
                            // 'E', the same result as English.
                            result = 'E';
                        }
                        else
                        {
                            result = 'I';
                        }
                    }
                    else
                    {
                        result = 'F';
                    }
                }
                else
                {
                    result = 'G';
                }
            }
            else
            {
                result = 'E';
            }

            return result;
        }

        private bool Check4Development(ref string licpath, ref string prodname)
        {
            bool flag;
            // Matches "\<prodname>\bin\" anywhere in the path, ignoring case. A match allows
            // running without a license file, after showing a notice.
            string s = "\\" + prodname + "\\bin\\";
            if (licpath.ToLower().IndexOf(s.ToLower()) < 0)
            {
                flag = false;
            }
            else
            {
                Interaction.MsgBox("development without a license", MsgBoxStyle.OkOnly, null);
                flag = true;
            }

            return flag;
        }
    }
}
