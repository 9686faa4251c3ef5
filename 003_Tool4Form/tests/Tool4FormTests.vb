Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Tool4FormTests
    ''' <summary>
    ''' The build output folder: StartExample copies the example's files from here and finds the
    ''' stubs folder relative to it.
    ''' </summary>
    Private Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>A new folder holding the given product's .tab file when tab is not Nothing.</summary>
    Private Shared Function NewFolder(product As String, tab As String) As String
        ' A fresh GUID-named folder per call keeps one test's .tab file from being seen by
        ' another.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The file is named product & ".E.tab"; passing Nothing leaves the folder empty, as the
        ' missing-table test needs.
        If tab IsNot Nothing Then File.WriteAllText(Path.Combine(folder, product & ".E.tab"), tab)
        Return folder
    End Function

    Private Shared Function Load(tab As String) As Global.Tool4Form.Tool4Form
        Return New Global.Tool4Form.Tool4Form(NewFolder("Demo", tab), "Demo")
    End Function

    ''' <summary>Runs a command and returns what it printed; fails when the command fails.</summary>
    Private Shared Function Run(command As String, args As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(command, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading to the end before WaitForExit keeps a full output pipe from blocking the
            ' child; assigning to Run sets the return value.
            Run = p.StandardOutput.ReadToEnd
            ' The half-second pause gives windows and the clipboard time to settle before the next
            ' step.
            p.WaitForExit() : Thread.Sleep(500)
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(command & " " & args & " failed")
        End Using
    End Function

    ''' <summary>Runs xdotool; "search --sync" waits up to 20 seconds for the window.</summary>
    Private Shared Sub Xdotool(args As String)
        ' timeout stops xdotool after 20 seconds, and the non-zero exit code then makes Run throw.
        Run("timeout", "20 xdotool " & args)
    End Sub

    ''' <summary>Copies the text of the message box that the example shows, then closes it with Return.</summary>
    Private Shared Function CloseMessage() As String
        ' Picks the first visible window whose title is exactly "OK".
        Xdotool("search --sync --onlyvisible --limit 1 --name ^OK$ windowfocus")
        ' Ctrl+C in a message box copies its text, which xclip then reads from the clipboard.
        Xdotool("key ctrl+c")
        CloseMessage = Run("xclip", "-o -selection clipboard")
        ' Return presses the default button, so the blocked caller or example can go on.
        Xdotool("key Return")
    End Function

    ''' <summary>
    ''' Starts a copy of the example in folder, with first, else the browser stand-in, first on PATH.
    ''' Mono's trace prints each Process.Start that the example makes.
    ''' </summary>
    Private Shared Function StartExample(folder As String, output As StringBuilder, Optional first As String = Nothing) As Process
        ' Only the program, its libraries and the PDF are copied; each test's folder already holds
        ' its own .tab file, or none.
        For Each f As String In {"Tool4FormExample.exe", "Tool4Form.dll", "Tools.dll", "Tool4FormExample.E.pdf"}
            File.Copy(Path.Combine(bin, f), Path.Combine(folder, f))
        Next
        ' The trace prints an ENTER line, with arguments, for each Process.Start call, which the
        ' tests count and search in standard output.
        Dim info As New ProcessStartInfo("mono", "--trace=M:System.Diagnostics.Process:Start """ & Path.Combine(folder, "Tool4FormExample.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Prepending puts first, or else the stubs folder five levels above bin, ahead of the
        ' system programs of the same name.
        info.EnvironmentVariables("PATH") = If(first, Path.GetFullPath(Path.Combine(bin, "../../../../../stubs"))) & ":" & info.EnvironmentVariables("PATH")
        Dim p As New Process With {.StartInfo = info}
        ' Lines arrive on another thread while WaitFor reads the builder, so both sides lock it.
        AddHandler p.OutputDataReceived, Sub(s, e)
                                             SyncLock output
                                                 output.AppendLine(e.Data)
                                             End SyncLock
                                         End Sub
        ' BeginOutputReadLine is only valid after Start.
        p.Start() : p.BeginOutputReadLine()
        Return p
    End Function

    ''' <summary>Waits until the output holds text, then until the stand-in browser has ended.</summary>
    Private Shared Sub WaitFor(output As StringBuilder, text As String)
        Dim printed As String = ""
        ' 40 polls of 500 ms wait at most 20 seconds.
        For i = 1 To 40
            SyncLock output
                printed = output.ToString
            End SyncLock
            ' After a match, the 2.5-second pause lets the started program finish before the next
            ' key press.
            If printed.Contains(text) Then Thread.Sleep(2500) : Exit Sub
            Thread.Sleep(500)
        Next
        Throw New TimeoutException(text & " not in " & printed)
    End Sub

    <Fact>
    Public Sub TextsAreFoundByKeyInAnyCase()
        ' Keys match ignoring case and the first entry wins, so "Save" beats "SAVE"; ChrW(1) in
        ' the file means a line break, and lines without a tab or without a key give no entry.
        Dim t4f = Load("Save" & vbTab & "Store" & vbLf & "SAVE" & vbTab & "Later" & vbLf & "open" & vbTab & "Open" & ChrW(1) & "a file" & vbLf & "no tab line" & vbLf & vbTab & "no key")
        Assert.Equal("Store", t4f.GetText("SAVE"))
        Assert.Equal("Open" & vbNewLine & "a file", t4f.GetText("Open"))
        ' "no tab line" never became a key, so the given default comes back; without a default the
        ' result is "".
        Assert.Equal("none", t4f.GetText("no tab line", "none"))
        Assert.Equal("", t4f.GetText("missing"))
        ' exe4pdf stays empty when the table has no "exe4pdf" line.
        Assert.Equal("", t4f.exe4pdf)
    End Sub

    <Fact>
    Public Sub LineBreaksTurnIntoTheFileFormAndBack()
        Dim t4f = Load("x" & vbTab & "y")
        Dim text As String = "a" & vbNewLine & "b"
        ' Text2Write turns vbNewLine into ChrW(1), and Read2Text turns it back, so the pair
        ' round-trips.
        Assert.Equal("a" & ChrW(1) & "b", t4f.Text2Write(text))
        Assert.Equal(text, t4f.Read2Text(t4f.Text2Write(text)))
    End Sub

    <Fact>
    Public Sub MessagesAreFilledWithValues()
        Dim t4f = Load("m1" & vbTab & "File &1 of &2" & vbLf & "m12" & vbTab & "&12 and &1" & vbLf & "plain" & vbTab & "Done")
        Assert.Equal("File a of 3", t4f.GetMsg("m1", "a", "3"))
        ' An empty value leaves its placeholder in place: "&1" stays while &2 becomes "3".
        Assert.Equal("File &1 of 3", t4f.GetMsg("m1", "", "3"))
        ' With one value, only &1 is replaced, and the "&1" at the start of "&12" is left alone.
        Assert.Equal("&12 and x", t4f.GetMsg("m12", "x"))
        ' A text without placeholders gets each value appended on a new line as "&n=value".
        Assert.Equal("Done" & vbNewLine & "&1=v", t4f.GetMsg("plain", "v"))
        Assert.Equal("Done", t4f.GetMsg("plain"))
    End Sub

    <Fact>
    Public Sub TextsAndTipsArePutOnTheForm()
        ' Form7's entries use the key "7"; a control is found by its name or, as with "7.Old", by
        ' its current text; "Grid.2" and "List.1" address columns by position from 1.
        Dim t4f = Load(String.Join(vbLf, {
            "7" & vbTab & "Caption^Form tip",
            "7.Button1" & vbTab & "Save^12^not a tip",
            "7.Old" & vbTab & "New text^Found by text",
            "7.Panel1" & vbTab & "Panel^^3",
            "7.Inner" & vbTab & "Inner text",
            "7.Panel2" & vbTab & "Off panel",
            "7.Hidden" & vbTab & "not shown",
            "7.Grid.2" & vbTab & "Second^Column tip",
            "7.List.1" & vbTab & "First",
            "7.Menu" & vbTab & "File^Menu tip",
            "7.Sub" & vbTab & "Open"}))
        Dim frm As New Form With {.Name = "Form7", .FormBorderStyle = FormBorderStyle.FixedToolWindow}
        Dim button1 As New Button With {.Name = "Button1"}, other As New Label With {.Name = "Label1", .Text = "Old"}
        Dim panel1 As New Panel With {.Name = "Panel1"}, inner As New Label With {.Name = "Inner"}
        ' The Tag "text=off" keeps the panel's children unchanged, while the panel itself still
        ' gets its own entry.
        Dim panel2 As New Panel With {.Name = "Panel2", .Tag = "text=off"}, hidden As New Label With {.Name = "Hidden", .Text = "kept"}
        Dim grid As New DataGridView With {.Name = "Grid"}, list As New ListView With {.Name = "List"}
        grid.Columns.Add("c1", "One") : grid.Columns.Add("c2", "Two") : list.Columns.Add("Eins")
        panel1.Controls.Add(inner) : panel2.Controls.Add(hidden)
        frm.Controls.AddRange(New Control() {button1, other, panel1, panel2, grid, list})
        Dim submenu As New MenuItem("Sub"), menu As New MenuItem("Menu", {submenu})
        frm.Menu = New MainMenu({menu})
        Dim tip As New ToolTip
        t4f.Text2Form(frm, tip)
        ' For this border style the test expects a leading space before the caption.
        Assert.Equal(" Caption", frm.Text)
        Assert.Equal("Save", button1.Text)
        Assert.Equal("", tip.GetToolTip(button1))
        Assert.Equal("New text", other.Text)
        Assert.Equal("Found by text", tip.GetToolTip(other))
        Assert.Equal("Panel", panel1.Text)
        Assert.Equal("Inner text", inner.Text)
        Assert.Equal("Off panel", panel2.Text)
        Assert.Equal("kept", hidden.Text)
        Assert.Equal({"One", "Second"}, {grid.Columns(0).HeaderText, grid.Columns(1).HeaderText})
        Assert.Equal("Column tip", grid.Columns(1).ToolTipText)
        Assert.Equal("First", list.Columns(0).Text)
        Assert.Equal({"File", "Open"}, {menu.Text, submenu.Text})
    End Sub

    <Fact>
    Public Sub ProgramStartsWhileTheFormWaitsMinimized()
        Dim t4f = Load("x" & vbTab & "y")
        Dim frm As New Form
        ' After a two-second program the form is expected back in Normal state; after one that
        ' ends at once, it stays Minimized.
        t4f.Start4Process(frm, "sleep", "2")
        Assert.Equal(FormWindowState.Normal, frm.WindowState)
        t4f.Start4Process(frm, "true")
        Assert.Equal(FormWindowState.Minimized, frm.WindowState)
    End Sub

    <Fact>
    Public Sub F1FallsBackToTheFormsEntry()
        ' The form's third part, marked by "!", is a message; "Plain" has no help part, so F1
        ' falls back to it.
        Dim folder As String = NewFolder("Demo", "5" & vbTab & "Form^Tip^!Form help" & vbLf & "5.Plain" & vbTab & "Plain text")
        File.WriteAllText(Path.Combine(folder, "Demo.E.pdf"), "")
        Dim t4f As New Global.Tool4Form.Tool4Form(folder, "Demo")
        ' The closing task starts first because F1 shows a modal message box that blocks this
        ' thread until Return is pressed.
        Dim message = Task.Run(Function() CloseMessage())
        t4f.F1(New Form With {.Name = "Form5"}, "Plain")
        Assert.Contains("Form help", message.Result)
    End Sub

    <Fact>
    Public Sub MissingTableEndsTheProgramWithAMessage()
        ' Without a .tab file the example shows a message and must exit with a non-zero code
        ' within 20 seconds.
        Dim output As New StringBuilder, p As Process = StartExample(NewFolder("Tool4FormExample", Nothing), output)
        Assert.Contains(".TAB file is missing", CloseMessage())
        Assert.True(p.WaitForExit(20000))
        Assert.NotEqual(0, p.ExitCode)
    End Sub

    <Fact>
    Public Sub F1OpensTheHelpAtThePageChapterOrMessage()
        ' Help parts: a number is a page, "#2" looks up chapter 2 in the "§" line (tab-separated
        ' title and page, entries split by ChrW(1)), giving page 4, "§2.1" is a named destination,
        ' and "!" a message.
        Dim folder As String = NewFolder("Tool4FormExample", String.Join(vbLf, {
            "1" & vbTab & "Test form^Tip^9",
            "1.TextBox1" & vbTab & "^Name^#2",
            "1.Button1" & vbTab & "Greet^Tip^!Read this",
            "1.DataGridView1" & vbTab & "^§2.1",
            "exe4pdf" & vbTab & "notepad",
            "§" & vbTab & "1. Start" & vbTab & "2" & ChrW(1) & "2. Greeting" & vbTab & "4" & ChrW(1) & "2.1 The list" & vbTab & "6"}))
        Dim output As New StringBuilder, p As Process = StartExample(folder, output)
        ' The fragment after "#" is the part each F1 press adds.
        Dim pdf As String = "chrome.exe file:///" & folder & "\Tool4FormExample.E.pdf#"
        Try
            ' The browser named in the table is not allowed: a message, then chrome is used.
            Assert.Contains("PDF browser ex .TAB file not allowed", CloseMessage())
            Xdotool("search --sync --limit 1 --name ""^Test form$"" windowfocus key F1")
            WaitFor(output, pdf & "page=4")
            ' From TextBox1, two Tabs pass Button1 and reach DataGridView1.
            Xdotool("key Tab Tab F1")
            WaitFor(output, pdf & "nameddest=2.1 The list")
            ' The click at 18,9 hits the "Help" menu item, which opens the form's entry, page 9.
            Xdotool("search --sync --limit 1 --name ""^Test form$"" mousemove --window %1 18 9 mousedown 1 sleep 0.3 mouseup 1")
            WaitFor(output, pdf & "page=9")
            ' Shift+Tab goes back from DataGridView1 to Button1, whose "!" entry shows a message.
            Xdotool("search --sync --limit 1 --name ""^Test form$"" windowfocus key shift+Tab F1")
            Assert.Contains("Read this", CloseMessage())
            ' Four pieces mean three browser starts: page 4, the named destination and page 9.
            Assert.Equal(4, output.ToString.Split({"chrome.exe file:"}, StringSplitOptions.None).Length)
            ' The browser was started for these three only, and not at startup to look for it.
            Assert.Equal(4, output.ToString.Split({"ENTER: System.Diagnostics.Process:Start (string"}, StringSplitOptions.None).Length)
        Finally
            ' Killing in Finally keeps a failed assertion from leaving the example running.
            p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub F1WithoutABrowserOpensThePdfByTheSystem()
        Dim folder As String = NewFolder("Tool4FormExample", "1" & vbTab & "Test form^Tip^9")
        ' Putting the test folder first on PATH keeps the stubs folder's programs off the search
        ' path.
        Dim output As New StringBuilder, p As Process = StartExample(folder, output, folder)
        Try
            ' Mono opens a file by running it, so the PDF here is a script that says it was opened.
            Dim pdf As String = Path.Combine(folder, "Tool4FormExample.E.pdf")
            ' The script prints "opened" followed by its own path, which WaitFor then finds in the
            ' example's output.
            File.WriteAllText(pdf, "#!/bin/sh" & vbLf & "echo ""opened $0""" & vbLf)
            Run("chmod", "+x " & pdf)
            Xdotool("search --sync --limit 1 --name ""^Test form$"" windowfocus key F1")
            WaitFor(output, "opened " & folder)
            Assert.Contains("Tool4FormExample.E.pdf", output.ToString)
        Finally
            p.Kill()
        End Try
    End Sub
End Class
