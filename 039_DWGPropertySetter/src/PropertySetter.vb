' An AutoCAD command writes drawing summary properties (title, author, comments, subject,
' keywords, hyperlink base) into a batch of DWG files chosen in a launcher dialog. It walks the
' chosen file list, updates a status form before each file, and passes each existing path and the
' dialog's values to setProperties. setProperties reads the drawing into a database with no
' document, merges the new values over the stored ones and saves over the same path. It reports
' failures through its ByRef message, and the command collects these and shows them at the end.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk
Imports System.Windows
Imports WF = System.Windows.Forms


Public Class PropertySetter

    ''' <summary>
    ''' CommandFlags.Session runs the command in application context rather than inside one
    ''' document.
    ''' </summary>
    <CommandMethod("DWGPropertySetter", CommandFlags.Session)> _
    Public Sub DWGPropertySetter()
        Dim errorMsg As String = ""
        Dim failList = New List(Of String)()

        Dim fileCount As Integer

        Dim frmLauncher As Mainform = New Mainform
        Dim frmStatus As New frmStatus
        Dim processCount As Integer = 0
        Dim fileProcessCount As Integer = 0

        Try
            Cursor.Current = Cursors.WaitCursor
            WF.Application.DoEvents()


            ' Processing starts only on an OK result. Cancelling goes straight to the completion
            ' message.
            Dim dr As DialogResult = frmLauncher.ShowDialog()

            If (dr = System.Windows.Forms.DialogResult.OK) Then

                frmStatus.txtFilename.Text = ""
                frmStatus.lblCount.Text = ""
                frmStatus.Show()
                If Not (frmLauncher.filelist Is Nothing) AndAlso (frmLauncher.filelist.Count > 0) Then
                    fileCount = frmLauncher.filelist.Count

                    For Each filePath In frmLauncher.filelist
                        fileProcessCount = fileProcessCount + 1
                        frmStatus.txtFilename.Text = filePath
                        frmStatus.lblCount.Text = "Processing file: " + CStr(fileProcessCount) + " of " + CStr(fileCount)
                        ' DoEvents lets the status form repaint, e.g. "Processing file: 3 of 10",
                        ' before the blocking file work starts.
                        WF.Application.DoEvents()
                        Dim fi As IO.FileInfo = New IO.FileInfo(filePath)

                        ' Paths that no longer exist are skipped without adding an entry to
                        ' failList.
                        If (fi.Exists) Then
                            setProperties(filePath, frmLauncher.txtTitle.Text, frmLauncher.txtAuthor.Text, _
                                          frmLauncher.txtComments.Text, frmLauncher.txtSubject.Text, frmLauncher.txtKeywords.Text, _
                                          frmLauncher.txtHyperlink.Text, frmLauncher.cbReset.Checked, errorMsg)
                            ' setProperties clears errorMsg on success, so any message here
                            ' belongs to this file only.
                            If errorMsg <> "" Then
                                failList.Add(errorMsg)
                            End If
                        End If
                    Next
                End If

            End If


            ' Each failure is put on its own line in a single message box, which appears before
            ' the completion message.
            If (failList.Count > 0) Then
                Dim s As String
                s = ""
                For Each fstring In failList
                    s = s + vbNewLine + fstring
                Next
                frmStatus.Close()
                MsgBox(s)
            End If

            frmStatus.Close()
            MsgBox("Processing Completed")

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Cursor.Current = Cursors.Default
        Finally
            ' Finally restores the cursor on every exit path.
            Cursor.Current = Cursors.Default
        End Try

    End Sub

    Private Function setProperties(ByVal filename As String, ByVal title As String, ByVal author As String, _
                                   ByVal comments As String, ByVal subject As String, ByVal keywords As String, _
                                   ByVal hyperlinkbase As String, ByVal overwriteWithBlanks As Boolean, _
                                   ByRef errorMsg As String) As Boolean

        Try

            ' Database(False, True) creates an empty database with no document attached, which the
            ' file is then read into. Using disposes it when the block ends.
            Using db As New Database(False, True)
                db.ReadDwgFile(filename, FileOpenMode.OpenForReadAndWriteNoShare, False, Nothing)

                ' CloseInput(True) loads the whole file into memory and releases the input file,
                ' which lets SaveAs write back to the same path.
                db.CloseInput(True)

                Dim builder1 As New DatabaseSummaryInfoBuilder(db.SummaryInfo)
                Dim originalSummaryInfo As DatabaseSummaryInfo = db.SummaryInfo
                Dim fileinfo As New IO.FileInfo(filename)
                Dim dbSummaryInfo As DatabaseSummaryInfo
                Dim name As String = fileinfo.Name

                ' The $filename$ token is matched without regard to case and replaced by the file
                ' name with its extension. For example, "Plan $FILENAME$" for A1.dwg becomes "Plan
                ' A1.dwg".
                If title.ToLower.Contains("$filename$") Then
                    title = Replace(title, "$filename$", name, , , CompareMethod.Text)
                End If
                If author.ToLower.Contains("$filename$") Then
                    author = Replace(author, "$filename$", name, , , CompareMethod.Text)
                End If
                If comments.ToLower.Contains("$filename$") Then
                    comments = Replace(comments, "$filename$", name, , , CompareMethod.Text)
                End If
                If subject.ToLower.Contains("$filename$") Then
                    subject = Replace(subject, "$filename$", name, , , CompareMethod.Text)
                End If
                If keywords.ToLower.Contains("$filename$") Then
                    keywords = Replace(keywords, "$filename$", name, , , CompareMethod.Text)
                End If
                If hyperlinkbase.ToLower.Contains("$filename$") Then
                    hyperlinkbase = Replace(hyperlinkbase, "$filename$", name, , , CompareMethod.Text)
                End If


                ' Copies the current values so that any field not overridden below keeps its
                ' value, including LastSavedBy and RevisionNumber, which the dialog never sets.
                builder1.Title = originalSummaryInfo.Title
                builder1.Author = originalSummaryInfo.Author
                builder1.Comments = originalSummaryInfo.Comments
                builder1.Subject = originalSummaryInfo.Subject
                builder1.Keywords = originalSummaryInfo.Keywords
                builder1.HyperlinkBase = originalSummaryInfo.HyperlinkBase
                builder1.LastSavedBy = originalSummaryInfo.LastSavedBy
                builder1.RevisionNumber = originalSummaryInfo.RevisionNumber

                ' A field is replaced when its new value is non-empty, or always when
                ' overwriteWithBlanks is set. For example, an empty author keeps the stored one,
                ' or clears it when the flag is set.
                If (title <> "" OrElse overwriteWithBlanks = True) Then
                    builder1.Title = title
                End If
                If (author <> "" OrElse overwriteWithBlanks = True) Then
                    builder1.Author = author
                End If
                If (comments <> "" OrElse overwriteWithBlanks = True) Then
                    builder1.Comments = comments
                End If
                If (subject <> "" OrElse overwriteWithBlanks = True) Then
                    builder1.Subject = subject
                End If
                If (keywords <> "" OrElse overwriteWithBlanks = True) Then
                    builder1.Keywords = keywords
                End If
                If (hyperlinkbase <> "" OrElse overwriteWithBlanks = True) Then
                    builder1.HyperlinkBase = hyperlinkbase
                End If

                dbSummaryInfo = builder1.ToDatabaseSummaryInfo()
                db.SummaryInfo = dbSummaryInfo
                ' DwgVersion.Current saves the file over its original path in the current DWG
                ' format.
                db.SaveAs(filename, DwgVersion.Current)
            End Using

            errorMsg = ""
            Return True

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            errorMsg = "Failed: " + filename + "  :" + ex.Message
            Return False
        End Try
    End Function

End Class
