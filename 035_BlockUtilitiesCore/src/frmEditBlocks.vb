' Edits the annotative flag, scale and rotation of the blocks checked in the main form's block
' library list. On load it fills the controls from the first checked row, where sub-item 1 holds
' the annotative flag, 4 the scale and 5 the rotation. Each check box unlocks one field. On OK,
' only the unlocked fields are written back to every checked row, and the form closes.
Imports System.Windows.Forms

Public Class frmEditBlocks

    Private Sub frmEditBlocks_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim li As ListViewItem
        ' Needs at least one checked item, otherwise indexing CheckedItems fails.
        li = modMain.frmMain.ListViewBlockLibrary.CheckedItems(0)
        'set annotative
        If li.SubItems(1).Text.ToLower = "true" Then
            ' Combo item 0 stands for annotative and item 1 for not annotative, matched
            ' case-insensitively against "true".
            ComboBoxAnnotative.SelectedItem = ComboBoxAnnotative.Items(0)
        Else
            ComboBoxAnnotative.SelectedItem = ComboBoxAnnotative.Items(1)
        End If
        TextBoxScale.Text = li.SubItems(4).Text
        TextBoxRotation.Text = li.SubItems(5).Text
    End Sub

    Private Sub CheckBoxScale_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxScale.CheckedChanged
        TextBoxScale.Enabled = CheckBoxScale.Checked
        If CheckBoxScale.Checked = True Then
            ' Checking the box resets the field to a neutral default; unchecking shows "Graphics",
            ' which OK leaves unwritten.
            TextBoxScale.Text = "1.0000"
        Else
            TextBoxScale.Text = "Graphics"
        End If
    End Sub

    Private Sub CheckBoxRotation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRotation.CheckedChanged
        TextBoxRotation.Enabled = CheckBoxRotation.Checked
        If CheckBoxRotation.Checked = True Then
            TextBoxRotation.Text = "0.0000"
        Else
            TextBoxRotation.Text = "Graphics"
        End If
    End Sub

    Private Sub CheckBoxAnnotative_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxAnnotative.CheckedChanged
        ComboBoxAnnotative.Enabled = CheckBoxAnnotative.Checked
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Dim li As ListViewItem
        For Each li In modMain.frmMain.ListViewBlockLibrary.CheckedItems
            If CheckBoxAnnotative.Checked = True Then
                li.SubItems(1).Text = ComboBoxAnnotative.SelectedItem
            End If
            If CheckBoxRotation.Checked = True Then
                ' Text still reading "Graphics" leaves the row's rotation as it is.
                If Not TextBoxRotation.Text = "Graphics" Then
                    Dim rot As Double = 0.0#
                    Try
                        rot = Val(TextBoxRotation.Text)
                        ' Val reads only the leading number, so "45.5deg" is stored as "45.5000"
                        ' and "abc" as "0.0000".
                        li.SubItems(5).Text = Val(TextBoxRotation.Text).ToString("0.0000")
                    Catch
                        li.SubItems(5).Text = "Graphics"
                    End Try
                End If
            End If
            If CheckBoxScale.Checked = True Then
                If Not TextBoxScale.Text = "Graphics" Then
                    Dim d As Double = 1.0#
                    Try
                        d = Val(TextBoxScale.Text)
                        ' Only a positive scale is stored, so "0", "-2" or "abc" (which Val reads
                        ' as 0) keep the row's current scale.
                        If d > 0.0# Then
                            li.SubItems(4).Text = Val(TextBoxScale.Text).ToString("0.0000")
                        End If
                    Catch
                        li.SubItems(4).Text = "Graphics"
                    End Try
                End If
            End If
        Next
        Me.Close()
    End Sub

    Private Sub ButtonCANCEL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCANCEL.Click
        Me.Close()
    End Sub
End Class
