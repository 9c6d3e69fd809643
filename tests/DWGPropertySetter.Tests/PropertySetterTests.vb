Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Host
Imports Xunit

Public Class PropertySetterTests
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "dwgprops-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "A-101.dwg"), "<Drawing><header TITLE=""Old"" AUTHOR=""Ann"" SUBJECT=""Roads"" /></Drawing>")
        File.WriteAllText(Path.Combine(folder, "sub", "B-202.dwt"), "<Drawing><header AUTHOR=""Bob"" /></Drawing>")
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "not a drawing")
    End Sub

    ''' <summary>Runs the command, filling Mainform with fill and clicking Start; returns what was printed (message boxes too).</summary>
    Private Function RunCommand(fill As Action(Of DWGPropertySetter.Mainform)) As String
        Dim session As New Session()
        session.Load(GetType(DWGPropertySetter.PropertySetter).Assembly)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each form In Application.OpenForms.OfType(Of DWGPropertySetter.Mainform).Where(Function(f) f.Visible).ToList()
                    fill(form)
                    form.btnStart.PerformClick()
                Next
            End Sub
        timer.Start()
        Try
            Return session.Run("DWGPropertySetter")
        Finally
            timer.Dispose()
        End Try
    End Function

    Private Function Summary(name As String) As DatabaseSummaryInfo
        Using db As New Database(False, True)
            db.ReadDwgFile(Path.Combine(folder, name), FileOpenMode.OpenForReadAndReadShare, False, Nothing)
            Return db.SummaryInfo
        End Using
    End Function

    <Fact>
    Public Sub StartWritesTheFieldsToEveryDrawingOfTheFolderWithSubFoldersCheckedAfterBrowse()
        ' the folder as Browse leaves it, then the sub-folder box checked
        Dim text = RunCommand(Sub(f)
                                  f.txtFolder.Text = folder
                                  f.cbSubFolders.Checked = True
                                  f.txtTitle.Text = "$FileName$ plan"
                                  f.txtKeywords.Text = "bridge"
                              End Sub)

        Assert.EndsWith("] Processing Completed", text)
        Dim a = Summary("A-101.dwg")
        Assert.Equal("A-101.dwg plan", a.Title)
        Assert.Equal("bridge", a.Keywords)
        ' blank fields keep the old values
        Assert.Equal("Ann", a.Author)
        Assert.Equal("Roads", a.Subject)
        Assert.Equal("B-202.dwt plan", Summary(Path.Combine("sub", "B-202.dwt")).Title)
    End Sub

    <Fact>
    Public Sub ResetClearsBlankFieldsAndSubFoldersAreLeftOutUnlessChecked()
        RunCommand(Sub(f)
                       f.txtFolder.Text = folder
                       f.txtAuthor.Text = "Cy"
                       f.cbReset.Checked = True
                   End Sub)

        Dim a = Summary("A-101.dwg")
        Assert.Equal("Cy", a.Author)
        Assert.Equal("", a.Title)
        Assert.Equal("", a.Subject)
        Assert.Equal("Bob", Summary(Path.Combine("sub", "B-202.dwt")).Author)
    End Sub

    <Fact>
    Public Sub AnUnreadableDrawingIsListedAsAFailureBeforeCompletion()
        File.WriteAllText(Path.Combine(folder, "C-303.dwg"), "")
        Dim text = RunCommand(Sub(f) f.txtFolder.Text = folder)

        Assert.Contains("] " & vbCrLf & "Failed: " & Path.Combine(folder, "C-303.dwg") & "  :", text)
        Assert.EndsWith("] Processing Completed", text)
    End Sub
End Class
