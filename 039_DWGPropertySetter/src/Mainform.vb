' A WinForms form that gathers the full paths of .dwg and .dwt files under a chosen folder into
' the public filelist. Browse opens a folder dialog, seeded from the typed folder or an
' environment variable, and then rebuilds the list. Start rebuilds it again from the current
' folder text and subfolder checkbox. listFiles passes those control values to addFiles, which
' walks the folders recursively.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class Mainform
    Public filelist As New List(Of String)
    ''' <summary>
    ''' filelist is cleared first because addFiles only appends. Any exception in the folder lookup
    ''' below is swallowed, and the dialog then opens without a preset folder.
    ''' </summary>
    Private Sub btnFolderBrowse_Click(sender As Object, e As EventArgs) Handles btnFolderBrowse.Click
        filelist.Clear()
        Dim success As Boolean
        Dim folderBrowser As FolderBrowserDialog
        Dim i As Int32
        Dim txt As String = ""
        Dim success2 As Boolean = False
        Try
            If txtFolder.Text <> "" Then
                Dim dirInfo1 As New System.IO.DirectoryInfo(txtFolder.Text)
                success2 = dirInfo1.Exists
                txt = dirInfo1.FullName
            Else
                txt = System.Environment.GetEnvironmentVariable("PELTELIN2015.C3D.SERVER")
                Dim sFilename As String = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(HostApplicationServices.WorkingDatabase()).Name
                Dim dirInfo As New System.IO.DirectoryInfo(txt)
                success2 = dirInfo.Exists
            End If

        Catch ex As Exception
        End Try

        folderBrowser = New FolderBrowserDialog()
        folderBrowser.Description = "Select Folder"

        ' The dialog only starts at a folder that was confirmed to exist.
        If success2 = True And txt <> "" Then
            folderBrowser.SelectedPath = txt
        End If
        folderBrowser.ShowNewFolderButton = False
        If folderBrowser.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtFolder.Text = folderBrowser.SelectedPath
        End If
        ' This runs even when the dialog is cancelled, so the list is rebuilt from whatever folder
        ' text is already present.
        listFiles()
        i = 0
    End Sub
    Sub listFiles()
        Dim success As Boolean
        Dim txt As String = ""
        Dim success2 As Boolean = False
        addFiles(txtFolder.Text, filelist, cbSubFolders.Checked)

    End Sub
    ''' <summary>
    ''' Each subfolder is visited before the folder's own files, so deeper files come first. For
    ''' example, a.dwg at the root and sub\b.dwt give sub\b.dwt, then a.dwg. An empty path returns
    ''' False.
    ''' </summary>
    Private Shared Function addFiles(ByVal sPath As String, ByRef filelist As List(Of String), ByRef includeSubfolders As Boolean) As Boolean
        If sPath = "" Then Exit Function
        Dim dirInfo1 As New DirectoryInfo(sPath)
        If dirInfo1.Exists Then
            Try
                ' If the subfolders cannot be read, the error is swallowed so the folder's own
                ' files are still collected.
                If includeSubfolders = True Then
                    For Each di In dirInfo1.GetDirectories
                        addFiles(di.FullName, filelist, includeSubfolders)
                    Next
                End If
            Catch ex As Exception
            End Try

            Try
                For Each fi In dirInfo1.GetFiles
                    ' The extension is lowercased, so A.DWG also matches.
                    If fi.Extension.ToLower = ".dwg" Or fi.Extension.ToLower = ".dwt" Then
                        filelist.Add(fi.FullName)
                    End If
                Next
            Catch ex As Exception
                ' Returns False even if entries were already added.
                addFiles = False
                Exit Function
            End Try
        End If
        If filelist.Count > 0 Then
            addFiles = True
        Else
            addFiles = False
        End If
    End Function

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        If txtFolder.Text = "" Then
            MsgBox("Please select a folder", MsgBoxStyle.Information)
            ' With no folder, the listFiles call below adds nothing, because addFiles returns at
            ' once on an empty path.
            DialogResult = System.Windows.Forms.DialogResult.None
        End If
        ' A typed folder or a sub-folder choice made after Browse counts too.
        filelist.Clear()
        listFiles()
    End Sub
 End Class
