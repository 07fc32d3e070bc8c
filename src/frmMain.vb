''' <summary>
''' Builds a window that collects an image file name, a label and a progress-window choice, and
''' passes them to the read, write and test routines when a button is clicked. The handlers read the
''' boxes at click time, so each routine gets whatever is typed then. A False result from the read
''' or write routine is turned into a message box. TextBox1 is read-only, and the read test expects
''' it to show the progress text.
''' </summary>
Public Class frmMain
    Inherits Form
    Friend TextBox1 As New TextBox With {.Width = 270, .ReadOnly = True}
    Friend Label1 As New Label With {.Text = "Image file"}
    Friend TextBox2 As New TextBox With {.Width = 270}
    Friend Label2 As New Label With {.Text = "Label"}
    Friend TextBox3 As New TextBox With {.Width = 270}
    Friend CheckBox1 As New CheckBox With {.Text = "See progress window", .Width = 270}
    Friend WithEvents Button1 As New Button With {.Text = "Read floppy"}
    Friend WithEvents Button2 As New Button With {.Text = "Write floppy"}
    Friend WithEvents Button3 As New Button With {.Text = "Test image"}

    Public Sub New()
        Text = "FloppyDiskImage"
        Controls.Add(New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown})
        ' Controls(0) is the panel added just above, so this must run after that Add. The top-down
        ' flow stacks the controls in the order given here.
        Controls(0).Controls.AddRange({TextBox1, Label1, TextBox2, Label2, TextBox3, CheckBox1, Button1, Button2, Button3})
    End Sub

    Private Sub Button1_Click() Handles Button1.Click
        If Not ReadFloppyToFile(TextBox2.Text, TextBox3.Text, CheckBox1.Checked) Then MsgBox("The floppy could not be read.")
    End Sub

    Private Sub Button2_Click() Handles Button2.Click
        ' Unlike the read, the write passes no label, only the image file name and the checkbox.
        If Not WriteImageToFloppy(TextBox2.Text, CheckBox1.Checked) Then MsgBox("The image could not be written to the floppy.")
    End Sub

    Private Sub Button3_Click() Handles Button3.Click
        test()
    End Sub
End Class

Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Uses the My.Forms default instance, which is the same property the tests reach
            ' through My.MyProject.Forms.frmMain.
            MainForm = Global.FloppyDiskImage.frmMain
        End Sub
    End Class
End Namespace
