Imports System.Windows.Forms

' Starts Form1 with its texts from Tool4FormExample.E.tab; F1 opens the help PDF for the
' focused control, the menu's item for the form.
Module Program
    ''' <summary>
    ''' Shared by Main and Form1's handlers; Main assigns it before Form1 is created, so the
    ''' handlers depend on Main having run first.
    ''' </summary>
    Public t4f As Tool4Form.Tool4Form

    Sub Main()
        ' Built from the start-up folder and product name; the tests show it then reads the
        ' product's ".E.tab" table from that folder.
        t4f = New Tool4Form.Tool4Form(Application.StartupPath, Application.ProductName)
        Dim frm As Form = New Form1, tip As New ToolTip
        ' Runs before Application.Run, so the table's texts and tips replace the placeholder texts
        ' before the form is first shown.
        t4f.Text2Form(frm, tip)
        Application.Run(frm)
    End Sub
End Module

Public Class Form1 : Inherits Form
    ''' <summary>
    ''' Each control's Name must match the table keys, such as "1.Button1" in the tests, for
    ''' Text2Form and F1 to find its entry.
    ''' </summary>
    Private Label1 As New Label With {.Name = "Label1", .Text = "Label1", .AutoSize = True, .Location = New Drawing.Point(10, 10)}
    Private WithEvents Button1 As New Button With {.Name = "Button1", .Text = "Button1", .Location = New Drawing.Point(10, 80)}
    Private Panel1 As New Panel With {.Name = "Panel1", .Location = New Drawing.Point(10, 40), .Size = New Drawing.Size(260, 30)}
    Private TextBox1 As New TextBox With {.Name = "TextBox1", .Location = New Drawing.Point(0, 0), .Width = 200}
    Private DataGridView1 As New DataGridView With {.Name = "DataGridView1", .Location = New Drawing.Point(10, 120), .Size = New Drawing.Size(260, 100)}
    Private WithEvents MenuItem1 As New MenuItem("Help")

    Public Sub New()
        Name = "Form1" : ClientSize = New Drawing.Size(280, 230)
        DataGridView1.Columns.Add("Column1", "Column1") : DataGridView1.Columns.Add("Column2", "Column2")
        Panel1.Controls.Add(TextBox1)
        Controls.AddRange(New Control() {Label1, Panel1, Button1, DataGridView1})
        Menu = New MainMenu(New MenuItem() {MenuItem1})
    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' The focused control's name selects its help entry; TextBox1 inside Panel1 is reported by
        ' its own name.
        If e.KeyCode = Keys.F1 Then t4f.F1(Me, ActiveControl.Name)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' GetMsg puts the text box's text in place of &1 and the time in place of &2; an empty
        ' text box leaves "&1" as it is.
        Label1.Text = t4f.GetMsg("Greeting", TextBox1.Text, DateTime.Now.ToShortTimeString)
    End Sub

    Private Sub MenuItem1_Click(sender As Object, e As EventArgs) Handles MenuItem1.Click
        ' Given no control name, F1 uses the form's own entry.
        t4f.F1(Me)
    End Sub
End Class
