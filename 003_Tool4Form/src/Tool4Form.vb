' Loads a localized table of tab-separated entries into a case-insensitive lookup and uses it to
' label Windows Forms, build messages and open context help in a PDF. The constructor reads the
' .tab file into bt1. When a PDF lies beside it, the constructor also reads the chapter list under
' the "§" entry into bt2 and picks a browser. Text2Form walks a form's controls, grid and list
' columns and menus, fetching entries keyed by the form's trailing number plus a control name or
' caption. SplitValue turns each entry's "^"-separated parts into text and tooltip. F1 reads the
' same entries for a page, chapter or notice and starts the viewer through Start4Process.
Imports BTree1
Imports Tools
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Text

Public Class Tool4Form
    ''' <summary>
    ''' Entry of bt1: a key ID and its raw text. Compare uppercases both IDs, so "ok" and "OK" are
    ''' the same key.
    ''' </summary>
    Private Class cText1 : Inherits Data
        Public ID, Text As String
        Overrides Function Compare(ByRef d As Data) As Short
            Return (String.Compare(UCase(ID), UCase(CType(d, cText1).ID)))
        End Function
    End Class
    ''' <summary>
    ''' Entry of bt2 from the "§" chapter list: ID is the chapter number, Text the rest of the
    ''' heading and Page the PDF page. It compares case-insensitively like cText1.
    ''' </summary>
    Private Class cText2 : Inherits Data
        Public ID, Text As String, Page As Integer
        Overrides Function Compare(ByRef d As Data) As Short
            Return (String.Compare(UCase(ID), UCase(CType(d, cText2).ID)))
        End Function
    End Class
    Private bt1 As New Table, bt2 As New Table
    Public ReadOnly exe4pdf As String, pdf As String = ""
    ''' <summary>
    ''' Separator that GetPage appends to a bare chapter number. ChrW(1) means not yet decided;
    ''' PDF4Help sets it from the first chapter it parses.
    ''' </summary>
    Private pt4chapt As Char = ChrW(1)
    Public Shared ReadOnly enc As Encoding = Encoding.UTF8
    ''' <summary>
    ''' Ends the process when the .tab file is missing, since every lookup depends on it. Only an
    ''' empty value, chrome or msedge survive for exe4pdf. Without a PDF both fields are emptied, so
    ''' F1 reports that no document exists.
    ''' </summary>
    Public Sub New(ByVal StartupPath As String, ByVal ProductName As String)
        Dim fp As String = GetUserFile(StartupPath + "\" + ProductName + "." + GetUserLanguage() + ".tab")
        If Not IsFile(fp) Then MsgBox(".TAB file is missing", , "Tool4Form") : Process.GetCurrentProcess.Kill()
        File2BTree1(fp)
        exe4pdf = GetText("exe4pdf", "").ToLower
        Select Case exe4pdf
            Case "", "chrome", "msedge"
            Case Else : MsgBox("PDF browser ex .TAB file not allowed" + vbNewLine + vbNewLine + exe4pdf, , "Tool4Form") : exe4pdf = ""
        End Select
        pdf = LSTR(fp, fp.Length - 3) + "pdf"
        If Not IsFile(pdf) Then
            exe4pdf = "" : pdf = ""
        Else
            ' Looks for the configured browser first, then chrome, then msedge, without starting
            ' any. It returns "" when none is found.
            exe4pdf = Check4PDF(exe4pdf)
            PDF4Help()
        End If
    End Sub
    ''' <summary>
    ''' A read error is shown in a box, and the entries added before it stay in bt1.
    ''' </summary>
    Private Sub File2BTree1(ByVal fp As String)
        Dim t As String
        Try
            Dim lst As cText1
            Using sr As New StreamReader(fp, enc)
                While Not sr.EndOfStream
                    t = sr.ReadLine.Trim
                    lst = New cText1
                    If SplitLine(t, lst.ID, lst.Text) Then bt1.Add(lst)
                End While
                sr.Close()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' The "§" entry holds one line per chapter, separated by ChrW(1) in the raw text, each as
    ''' "number heading&lt;TAB&gt;page". For "2.1 Setup&lt;TAB&gt;14" the first space splits ID
    ''' "2.1" from the heading, and Page becomes 14. Lines without exactly one tab, with a
    ''' non-numeric page or with no space in the first column add nothing, through the Continue or
    ''' the caught exception.
    ''' </summary>
    Private Sub PDF4Help()
        Dim lst As New cText1() With {.ID = "§"}
        lst = CType(bt1.Find(lst, "="), cText1)
        If IsNothing(lst) Then Exit Sub
        Dim pages As cText2, page As String()
        For Each line As String In lst.Text.Split(ChrW(1))
            page = line.Split(ControlChars.Tab)
            Try
                If page.Length <> 2 Then Continue For
                pages = New cText2
                pages.Page = CInt(page(1))
                For i = 0 To page(0).Length
                    If page(0).Substring(i, 1) = " " Then
                        pages.ID = LSTR(page(0), i)
                        pages.Text = RSTR(page(0), page(0).Length - i)
                        ' The first chapter decides for all of them: "1 Intro" has no dot, so
                        ' pt4chapt becomes ChrW(0), while "1. Intro" makes it ".".
                        If pt4chapt = ChrW(1) Then If pages.ID.IndexOf(".") < 0 Then pt4chapt = ChrW(0) Else pt4chapt = "."c
                        bt2.Add(pages)
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Splits at the first tab and trims both halves, returning True only when the key before the
    ''' tab is non-empty. The caller trims the line first, so a line with empty text loses its
    ''' trailing tab and is skipped.
    ''' </summary>
    Private Function SplitLine(ByRef line As String, ByRef id As String, ByRef text As String) As Boolean
        SplitLine = False
        Dim i As Integer = line.IndexOf(ControlChars.Tab)
        If i > 0 Then id = line.Substring(0, i).Trim : text = line.Substring(i + 1, line.Length - i - 1).Trim : Return True
    End Function
    ''' <summary>
    ''' Looks up the exact key and turns ChrW(1) back into line breaks. A missing key yields notext.
    ''' </summary>
    Public Function GetText(ByVal id As String, Optional ByVal notext As String = "") As String
        Dim lst As New cText1 With {.ID = id}
        lst = CType(bt1.Find(lst, "="), cText1)
        If IsNothing(lst) Then Return notext Else Return Read2Text(lst.Text)
    End Function
    ''' <summary>
    ''' Replaces &amp;1, &amp;2 … with the matching argument wherever it occurs. An empty argument
    ''' is skipped but still uses up its number. When a placeholder is not found, "&amp;n=value" is
    ''' appended on a new line so the value still shows.
    ''' </summary>
    Public Function GetMsg(ByVal id As String, ByVal ParamArray par As String()) As String
        Dim f As String, i As Integer, ok As Boolean
        GetMsg = GetText(id)
        If par.Count = 0 Then Exit Function
        Dim n As Integer = 1
        For Each p As String In par
            If p.Length > 0 Then
                i = 0 : ok = False : f = "&" + n.ToString
                While i < GetMsg.Length
                    i = GetMsg.IndexOf(f, i)
                    If i < 0 Then Exit While
                    If i >= 0 Then Par2Msg(p, f, GetMsg, i, ok)
                    i += f.Length
                End While
                If Not ok Then GetMsg += vbNewLine + f + "=" + p
            End If
            n += 1
        Next
    End Function
    ''' <summary>
    ''' A match followed by a digit is left alone, so "&amp;1" never replaces the start of
    ''' "&amp;12". For "File &amp;1 lost" and "a.txt" at i=5, the text becomes "File a.txt lost" and
    ''' i becomes 5+5-2=8. The caller then adds 2, so the search resumes at 10, just past the
    ''' inserted value.
    ''' </summary>
    Private Sub Par2Msg(ByRef par As String, ByRef f As String, ByRef msg As String, ByRef i As Integer, ByRef ok As Boolean)
        Try
            If i + f.Length > msg.Length Then Exit Sub
            If i + f.Length = msg.Length Then
            ElseIf IsNumeric(msg.Substring(i + f.Length, 1)) Then
                Exit Sub
            End If
            msg = msg.Remove(i, f.Length) : msg = msg.Insert(i, par) : ok = True : i += par.Length - f.Length
        Catch ex As Exception
            MsgBox("Par2Msg=" + par + vbNewLine + "ex=" + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The caption comes from the entry keyed by the form number alone, e.g. "12" for Form12. Grid
    ''' and list columns use "12.name.column" with 1-based columns. Other controls are labelled, and
    ''' so are their children unless the control's Tag contains TEXT=OFF. A tool window caption gets
    ''' a leading space.
    ''' </summary>
    Public Sub Text2Form(ByRef frm As Form, ByRef tip As ToolTip)
        Dim ctl As Control, t1 As String = ""
        frm.TopMost = True
        frm.KeyPreview = True
        frm.SuspendLayout()

        Dim txt As String = GetText(GetFormID(frm.Name))
        If txt <> "" Then SplitValue("", txt, frm.Text, t1)
        Select Case frm.FormBorderStyle
            Case Windows.Forms.FormBorderStyle.FixedToolWindow
                frm.Text = " " + frm.Text
        End Select

        For Each ctl In frm.Controls
            Select Case ctl.GetType.Name
                Case "DataGridView" : LoadGridViewHeader(frm, CType(ctl, DataGridView), tip)
                Case "ListView" : LoadListViewHeader(frm, CType(ctl, ListView), tip)
                Case Else
                    LoadText(ctl, frm, tip)
                    If InStr(UCase(ctl.Tag), "TEXT=OFF") = 0 Then RunControls(ctl, frm, tip)
            End Select
        Next
        If Not IsNothing(frm.Menu) Then LoadMenu(frm, frm.Menu.MenuItems)
    End Sub
    ''' <summary>
    ''' Depth-first over all nested controls. Unlike Text2Form, it labels a nested grid or list as a
    ''' plain control and does not check the TEXT=OFF tag.
    ''' </summary>
    Public Sub RunControls(ByRef c As Control, ByRef frm As Form, ByRef tip As ToolTip)
        For Each ctl As Control In c.Controls : LoadText(ctl, frm, tip) : RunControls(ctl, frm, tip) : Next
    End Sub
    ''' <summary>
    ''' Collects the digits at the end of the name, stopping at the first non-digit and never
    ''' reading index 0, so "Form12" gives 12. A name without trailing digits leaves t empty, and
    ''' CInt throws.
    ''' </summary>
    Private Function GetFormID(ByVal name As String) As Integer
        Dim t As String = "", digit As Char
        For j = name.Length - 1 To 1 Step -1
            digit = CChar(name.Substring(j, 1))
            If IsNumeric(digit) Then t = digit + t Else Exit For
        Next
        Return CInt(t)
    End Function
    ''' <summary>
    ''' A column tooltip is set only when a ToolTip object was passed, although the column's own
    ''' ToolTipText is used.
    ''' </summary>
    Private Sub LoadGridViewHeader(ByRef frm As Form, ByVal grid As DataGridView, ByRef tip As ToolTip)
        Dim c As String, t As String, i As Integer
        For i = 0 To grid.Columns.Count - 1
            c = "" : t = GetText(GetFormID(frm.Name) & "." & grid.Name & "." & (i + 1).ToString)
            If t <> "" Then SplitValue(grid.Columns(i).HeaderText, t, grid.Columns(i).HeaderText, c)
            If c <> "" Then If Not tip Is Nothing Then grid.Columns(i).ToolTipText = c
        Next
    End Sub
    ''' <summary>
    ''' List headers get text only; the tooltip part is read and dropped.
    ''' </summary>
    Private Sub LoadListViewHeader(ByRef frm As Form, ByRef list As ListView, ByRef tip As ToolTip)
        Dim c As String, t As String, i As Integer
        For i = 0 To list.Columns.Count - 1
            c = "" : t = GetText(GetFormID(frm.Name) & "." & list.Name & "." & (i + 1).ToString)
            If t <> "" Then SplitValue(list.Columns(i).Text, t, list.Columns(i).Text, c)
        Next
    End Sub
    ''' <summary>
    ''' Keys use the item text before it is replaced, so submenu entries are keyed by their original
    ''' captions. The recursion covers every submenu level.
    ''' </summary>
    Private Sub LoadMenu(ByRef frm As Form, ByVal items As Object)
        Dim txt As String
        For Each mi As MenuItem In CType(items, IEnumerable)
            txt = GetText(GetFormID(frm.Name) & "." & mi.Text)
            If txt <> "" Then SplitValue(mi.Text, txt, mi.Text, Nothing)
            LoadMenu(frm, mi.MenuItems)
        Next
    End Sub
    ''' <summary>
    ''' Tries "form.controlName" first and, only when that is absent, "form.currentText", so an
    ''' entry may be keyed by a caption. Errors are ignored so one control does not stop the others.
    ''' </summary>
    Private Sub LoadText(ByRef c As Control, ByRef frm As Form, ByRef tip As ToolTip)
        Dim t As String = "", txt As String = GetText(GetFormID(frm.Name) & "." & c.Name)
        Try
            If txt <> "" Then
                SplitValue(c.Name, txt, c.Text, t)
            ElseIf Not c.Text Is Nothing Then
                txt = GetText(GetFormID(frm.Name) & "." & c.Text)
                If txt <> "" Then SplitValue(c.Text, txt, c.Text, t)
            End If
            If t <> "" Then If Not tip Is Nothing Then tip.SetToolTip(c, t)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Parts before the first numeric part are kept: "Open^Opens a file^12" gives text "Open" and
    ''' tooltip "Opens a file", while 12 is the help page GetParam4PDF reads. Text and tooltip are
    ''' cleared first, so an entry starting with "^" blanks the text. A trailing line break of the
    ''' text and a leading one of the tooltip are removed.
    ''' </summary>
    Private Sub SplitValue(ByVal key As String, ByVal value As String, ByRef text As String, ByRef tip As String)
        If IsDBNull(value) Then Exit Sub
        Dim t As String, arr As New ArrayList, tmp As String() = value.Split("^"c)
        text = "" : tip = ""
        For Each t In tmp
            t = t.Trim
            If IsNumeric(t) Then Exit For Else arr.Add(t)
        Next
        If arr.Count = 0 Then Exit Sub
        If arr(0).ToString.Length > 0 Then
            text = arr(0).ToString
            If RSTR(text, Len(vbNewLine)) = vbNewLine Then text = LSTR(text, Len(text) - Len(vbNewLine))
        End If
        If arr.Count > 1 Then
            tip = arr(1).ToString
            If LSTR(tip, Len(vbNewLine)) = vbNewLine Then tip = RSTR(tip, Len(tip) - Len(vbNewLine))
        End If
    End Sub
    ''' <summary>
    ''' Selects each item in turn to measure its text, then restores the selection. The combo is
    ''' disabled meanwhile and disabled combos are skipped, so a paint raised by a selection change
    ''' does not measure again. The width starts at 21 and gains 21 when there are more items than
    ''' MaxDropDownItems and the list scrolls.
    ''' </summary>
    Private Sub SetDropDownWidth(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs, Optional ByVal dropped As Boolean = False)
        Dim cmb As ComboBox = CType(sender, ComboBox), sel As Integer, i As Integer, sz As SizeF, dw As Integer = 21
        If cmb.Items.Count = 0 Then Exit Sub
        If Not cmb.Enabled Then Exit Sub
        sel = cmb.SelectedIndex : cmb.Enabled = False
        For i = 0 To cmb.Items.Count - 1
            cmb.SelectedIndex = i : sz = e.Graphics.MeasureString(cmb.Text, cmb.Font)
            If sz.Width > dw Then dw = CInt(sz.Width)
        Next
        If cmb.Items.Count > cmb.MaxDropDownItems Then dw += 21
        cmb.DropDownWidth = dw
        cmb.SelectedIndex = sel
        If dropped AndAlso Not cmb.DroppedDown Then cmb.DroppedDown = dropped
        cmb.Enabled = True
    End Sub
    ''' <summary>
    ''' The help key is "form.name", falling back to the form number alone; frm2 lets one form use
    ''' another form's number. With a browser, a number becomes "#page=n" and anything else
    ''' "#nameddest=…" in a quoted file URL. "!" means GetParam4PDF already showed a notice, so
    ''' nothing opens.
    ''' </summary>
    Public Sub F1(ByRef frm1 As Form, Optional ByVal name As String = "", Optional ByVal frm2 As String = "")
        If pdf.Length = 0 Then MsgBox("No PDF-Document recognized!") : Exit Sub
        If frm2 = "" Then frm2 = frm1.Name
        Dim f As String = GetFormID(frm2), p As String = ""
        Select Case name.Length
            Case 0
                p = GetParam4PDF(f)
            Case Else
                name = name.Trim
                p = GetParam4PDF(f & "." & name)
                If p.Length = 0 Then p = GetParam4PDF(f)
        End Select
        If p = "!" Then Exit Sub
        Select Case exe4pdf
            Case "chrome", "msedge"
                Select Case IsNumeric(p)
                    Case False : p = """file:///" & pdf & "#nameddest=" & p & """"
                    Case True : p = """file:///" & pdf & "#page=" & p & """"
                End Select
        End Select
        ' Without a browser the PDF is opened by the program that the system has for it.
        If exe4pdf.Length = 0 Then Start4Process(frm1, pdf) Else Start4Process(frm1, exe4pdf & ".exe", p)
    End Sub
    ''' <summary>
    ''' Scans the "^" parts and stops at the first that decides. A number is a page, "#3" is looked
    ''' up as chapter 3's page and "§2.1" as a chapter name. "!text" shows the text in a box titled
    ''' with the first part. The caption part is scanned too.
    ''' </summary>
    Private Function GetParam4PDF(ByVal id As String) As String
        GetParam4PDF = ""
        Dim txt As String = GetText(id), tmp As String() = txt.Split("^"c)
        For Each t As String In tmp
            t = t.Trim
            If IsNumeric(t) Then GetParam4PDF = t : Exit For
            If t.Length > 0 Then
                Select Case t.Substring(0, 1)
                    Case "!" : t = RSTR(t, t.Length - 1).Trim : GetParam4PDF = "!" : MsgBox(t, vbInformation, tmp(0)) : Exit For
                    Case "#" : GetParam4PDF = GetPage(t) : Exit For
                    Case "§" : GetParam4PDF = GetChapter(t) : Exit For
                End Select
            End If
        Next
    End Function
    ''' <summary>
    ''' A bare number gets pt4chapt appended, so "#3" searches "3." when the chapter IDs carry dots.
    ''' A miss returns 0, which F1 sends as page 0.
    ''' </summary>
    Private Function GetPage(ByVal s As String) As Integer
        Dim tv1 As New cText2
        Try
            s = RSTR(s, s.Length - 1).Trim : If s.IndexOf(".") < 0 Then s += pt4chapt
            tv1.ID = s : tv1 = CType(bt2.Find(tv1, "="), cText2)
            If Not IsNothing(tv1) Then Return tv1.Page
        Catch ex As Exception
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Returns the chapter number followed by its heading, which F1 passes as the named
    ''' destination. A miss returns "0", which F1 sends as page 0 because it is numeric.
    ''' </summary>
    Private Function GetChapter(ByVal s As String) As String
        Dim tv1 As New cText2
        Try
            s = RSTR(s, s.Length - 1).Trim : tv1.ID = s : tv1 = CType(bt2.Find(tv1, "="), cText2)
            If Not IsNothing(tv1) Then Return tv1.ID & tv1.Text
        Catch ex As Exception
        End Try
        Return "0"
    End Function
    ''' <summary>
    ''' Minimizes the caller and blocks until the started process ends. The form is restored on an
    ''' error, or when the process ran more than one second by its start and exit times. It stays
    ''' minimized when Process.Start returned Nothing or the process had already ended.
    ''' </summary>
    Public Sub Start4Process(ByRef frm As Form, ByVal start As String, Optional ByVal param As String = "")
        Try
            frm.WindowState = FormWindowState.Minimized
            Dim p As Process : If param.Length = 0 Then p = Process.Start(start) Else p = Process.Start(start, param)
            If IsNothing(p) Then Exit Sub
            If p.HasExited Then Exit Sub
            p.WaitForExit()
            If DateAndTime.DateDiff(DateInterval.Second, p.StartTime, p.ExitTime) > 1 Then
                frm.WindowState = FormWindowState.Normal
            End If
        Catch ex As Exception
            frm.WindowState = FormWindowState.Normal : MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the field exe4pdf rather than its parameter; the constructor passes the same value.
    ''' The configured name comes first, then chrome and msedge, so "msedge" searches msedge,
    ''' chrome, msedge.
    ''' </summary>
    Private Function Check4PDF(ByVal ex4pdf As String) As String
        Dim t As String : If exe4pdf.Length > 0 Then t = exe4pdf + ";" Else t = ""
        t += "chrome;msedge"
        Dim tmp As String() = Split(t, ";")
        For Each t In tmp
            ' A browser is found where Process.Start looks for it: under the App Paths keys of the
            ' registry or in a folder of the PATH.
            For Each k As String In {"HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE"}
                If Not IsNothing(Microsoft.Win32.Registry.GetValue(k + "\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" + t + ".exe", "", Nothing)) Then Return t
            Next
            For Each d As String In Split(Environment.GetEnvironmentVariable("PATH"), Path.PathSeparator)
                If IsFile(d + "\" + t + ".exe") Then Return t
            Next
        Next
        Return ""
    End Function
    ''' <summary>
    ''' ChrW(1) stands for a line break in the .tab file; Text2Write does the reverse.
    ''' </summary>
    Public Function Read2Text(ByRef read As String) As String
        Return read.Replace(ChrW(1), vbNewLine)
    End Function
    Public Function Text2Write(ByRef text As String) As String
        Return text.Replace(vbNewLine, ChrW(1))
    End Function
End Class
