' Collects the path of a boring data file and, for the brh/mtl input type, a material data file,
' either typed in or picked through open-file dialogs. Two radio buttons choose between that file
' pair and a single Excel workbook, relabelling the form and showing or hiding the material
' controls. The Run button validates the text boxes, records the chosen input type and copies both
' text boxes into the public fields. A failed check sets the form's DialogResult to None, which
' keeps a modally shown form open.
Imports System.IO

Public Class frmMain1

    Public filename As String
    Public materialFilename As String
    ''' <summary>
    ''' Starts out matching the CSV option, and btnRun_Click overwrites it on every run.
    ''' </summary>
    Public inputType As String = "brhmtl"

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBorehole.Click
        'Get open file dialog
        'show user file dialog
        Dim openFileDlg As New OpenFileDialog
        ' The dialog filter follows the current input type: .brh files for CSV, otherwise .xlsm
        ' workbooks.
        If rbCSV.Checked Then
            openFileDlg.Title = "Select Boring data file"
            openFileDlg.Filter = "brh files (*.brh)|*.brh|All files (*.*)|*.*"
        Else
            openFileDlg.Title = "Select Boring data file"
            openFileDlg.Filter = "xlsm files (*.xlsm)|*.xlsm|All files (*.*)|*.*"
        End If
        openFileDlg.Multiselect = False


        If DialogResult.OK = openFileDlg.ShowDialog() Then
            'copy file name to field filename
            filename = openFileDlg.FileName
            ' The text box shows the chosen path, and btnRun_Click reads the text box back, so
            ' later hand edits replace this choice.
            txtFilename.Text = filename
        End If
    End Sub

    Private Sub btnMaterial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMaterial.Click
        'Get open file dialog
        'show user file dialog
        Dim openFileDlg As New OpenFileDialog
        openFileDlg.Title = "Select Material data file"
        openFileDlg.Filter = "mtl files (*.mtl)|*.mtl|All files (*.*)|*.*"
        openFileDlg.Multiselect = False


        If DialogResult.OK = openFileDlg.ShowDialog() Then
            'copy file name to field materialFilename
            materialFilename = openFileDlg.FileName
            txtMaterialFilename.Text = materialFilename
        End If
    End Sub

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        ' This fires the two Validating handlers below before the fields are copied. Its return
        ' value is not checked, so the copies happen either way.
        Me.ValidateChildren()
        ' If neither radio button is checked, inputType keeps its earlier value.
        If Me.rbCSV.Checked Then
            inputType = "brhmtl"
        End If

        If Me.rbExcel.Checked Then
            inputType = "xlsx"
        End If

        filename = txtFilename.Text
        materialFilename = txtMaterialFilename.Text
    End Sub

    Private Sub txtFilename_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtFilename.Validating
        'Validate filename
        'If no file name entered
        If txtFilename.Text = "" Then
            MsgBox("Please enter a filename", MsgBoxStyle.Information)
            ' A failed check clears the form's DialogResult rather than setting e.Cancel.
            DialogResult = DialogResult.None
        Else
            'If the file exists
            Dim fi As New FileInfo(txtFilename.Text)
            ' FileInfo.Exists is also False when the path names a directory, so a folder path
            ' fails here too.
            If fi.Exists = False Then
                MsgBox("File specified does not exist. Please select a valid file.", MsgBoxStyle.Information)
                DialogResult = DialogResult.None
            End If
        End If
    End Sub

    Private Sub txtMaterialFilename_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtMaterialFilename.Validating
        ' A material file is only required when CSV input and section view are both selected. In
        ' every other case any text passes.
        If rbCSV.Checked And cbSectionView.Checked Then
            'Validate filename
            'If no file name entered
            If txtMaterialFilename.Text = "" Then
                MsgBox("Please enter a material filename", MsgBoxStyle.Information)
                DialogResult = DialogResult.None
            Else
                'If the file exists
                Dim fi As New FileInfo(txtMaterialFilename.Text)
                If fi.Exists = False Then
                    MsgBox("Material file specified does not exist. Please select a valid file.", MsgBoxStyle.Information)
                    DialogResult = DialogResult.None
                End If
            End If
        End If
    End Sub

    Private Sub rbPercentage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPercentage.CheckedChanged
        ' The two labels switch between a percentage and a distance in feet.
        If rbPercentage.Checked = True Then
            lblAfter.Text = "Percentage After"
            lblBefore.Text = "Percentage Before"
        Else
            lblAfter.Text = "Distance After (ft)"
            lblBefore.Text = "Distance Before (ft)"
        End If
    End Sub

    Private Sub rbExcel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbExcel.CheckedChanged
        ' Both radio handlers share one routine. Moving the selection raises CheckedChanged on
        ' each button, so the routine may run twice with the same result.
        setFiletypeRadioButtons()

    End Sub

    Private Sub rbCSV_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbCSV.CheckedChanged
        setFiletypeRadioButtons()
    End Sub

    ''' <summary>
    ''' In Excel mode the material row is hidden, and its label text is only set again when CSV is
    ''' chosen.
    ''' </summary>
    Private Sub setFiletypeRadioButtons()
        If rbCSV.Checked Then
            lblFilename.Text = "Borehole filename"
            lblMaterialName.Text = "Material filename"
            lblMaterialName.Visible = True
            txtMaterialFilename.Visible = True
            btnMaterial.Visible = True
        Else
            lblFilename.Text = "Excel filename"
            lblMaterialName.Visible = False
            txtMaterialFilename.Visible = False
            btnMaterial.Visible = False
        End If

    End Sub

End Class
