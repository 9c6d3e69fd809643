''' <summary>
''' Shows frmSupport as the program does, from the folder this program runs in, picks each picture
''' of the gallery in turn and prints "caption|image index|info text" a line; then presses Exit.
''' </summary>
Module GalleryProbe
    <STAThread>
    Sub Main()
        Dim form As New ZennoRio.frmSupport
        form.Show()
        For Each item As ListViewItem In form.LstPick.Items
            item.Selected = True
            Console.WriteLine(item.Text & "|" & item.ImageIndex & "|" & form.RichTextBox1.Text.Trim().Replace(vbLf, " "))
        Next
        form.CmdExit.PerformClick()
        Console.WriteLine("still running after Exit")
    End Sub
End Module
