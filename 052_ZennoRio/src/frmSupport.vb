' Builds a picture list from the .jpg files in the executable's folder at load, sorted by name,
' and shows a matching .info text file beside them whenever a picture is selected or deselected.
' The load handler fills ExePath, which the selection handler and the install-folder menu item
' both read, so it must run before either of them. Each list item's Tag holds the uppercase file
' name without its extension, and that Tag is the key used to find the .info file. The other
' handlers open web pages through explorer.exe or the shell, speak a fixed phrase, start an
' Outlook mail, or end the program.
Imports System.IO
Public Class frmSupport

    ''' <summary>
    ''' Folder that holds the executable, set in Form1_Load; it stays Nothing until the form has
    ''' loaded.
    ''' </summary>
    Public ExePath As String
    ''' <summary>
    ''' Holds the form's height as of the most recent Resize event.
    ''' </summary>
    Public FixedHeight As Long
    ''' <summary>
    ''' Set once, when the form is constructed, from the system temp folder.
    ''' </summary>
    Public TempPath As String = System.IO.Path.GetTempPath

    Public Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' DirectoryInfo is built on the executable's file path, so Parent is the folder that holds
        ' the executable and Root is the drive root.
        Dim exeInfo = New DirectoryInfo(Application.ExecutablePath)                ' gets the executable's information from the current launch folder
        ExePath = exeInfo.Parent.FullName
        Dim drive As String = exeInfo.Root.FullName

        Dim thumbImage As Image
        Dim files As New List(Of FileInfo)
        Dim info As System.IO.FileInfo

        ' Only the top level of the executable's folder is searched; subfolders are not scanned.
        For Each jpgFile As FileInfo In exeInfo.Parent.GetFiles("*.jpg")
            files.Add(jpgFile)
        Next

        ' String.CompareTo is culture-sensitive, so under a typical culture "a.jpg" sorts ahead of
        ' "B.jpg" even though an ordinal compare would put "B" first.
        files.Sort(AddressOf CompareByFilename)

        For Each info In files
            ' The Using block disposes the full-size image once the thumbnail exists, so the file
            ' is released while the separate thumbnail image stays in use.
            Using fullImage As Image = Image.FromFile(info.FullName)
                thumbImage = fullImage.GetThumbnailImage(ImageList1.ImageSize.Width, ImageList1.ImageSize.Height, Nothing, Nothing)
            End Using
            ' Tag is the uppercase name with every ".JPG" removed, e.g. "Pipe (A).jpg" becomes
            ' "PIPE (A)".
            thumbImage.Tag = info.Name.ToUpper().Replace(".JPG", "")
            ' The image key only drops a lowercase ".jpg", because this Replace is case-sensitive,
            ' so a file named "X.JPG" keeps its extension in the key.
            ImageList1.Images.Add(info.Name.Replace(".jpg", ""), thumbImage)
            ' The display text drops brackets and parentheses, so "PIPE (A)" shows as "PIPE A",
            ' while the item's Tag keeps "PIPE (A)" for the .info lookup; Count - 1 is the index
            ' of the image just added.
            LstPick.Items.Add(thumbImage.Tag.Replace(")", "").Replace("(", "").Replace("]", "").Replace("[", ""), ImageList1.Images.Count - 1).Tag = thumbImage.Tag
        Next

        ' Selecting the first item raises ItemSelectionChanged, so its .info text appears without
        ' any click.
        If LstPick.Items.Count > 0 Then
            LstPick.Items(0).Selected = True                                       'Select first pick Image
        End If
    End Sub

    Private Function CompareByFilename(ByVal x As FileInfo, ByVal y As FileInfo) As Integer
        ' Returns a negative, zero or positive value, which is the contract List.Sort expects from
        ' a comparison.
        Dim returnVal As Integer = x.Name.CompareTo(y.Name)
        Return returnVal
    End Function

    ''' <summary>
    ''' Runs for both selecting and deselecting an item, since e.IsSelected is not checked; each run
    ''' clears the box and then loads the file for e.Item.
    ''' </summary>
    Private Sub LstPicks_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles LstPick.ItemSelectionChanged
        RichTextBox1.Clear()                                                        'clear text from last file if not used

        ' Builds the path from ExePath and the item Tag, e.g. ExePath "C:\Tools" and Tag "PIPE
        ' (A)" give "C:\Tools\PIPE (A).info"; if that file is absent the box is left empty.
        Dim infoPath As FileInfo = New FileInfo(ExePath & "\" & e.Item.Tag & ".info")
        If (infoPath.Exists) Then
            Dim sr2 As StreamReader = infoPath.OpenText
            RichTextBox1.Text = sr2.ReadToEnd                                       'read the info file into the text box.
            sr2.Close()
        End If

    End Sub

    Private Sub Support_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        ' Records the new height on every resize.
        FixedHeight = Me.Height
    End Sub

    Private Sub RichTextBox1_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles RichTextBox1.LinkClicked
        ' UseShellExecute hands the link text to the shell, so the system's default handler for
        ' that link opens it.
        Process.Start(New System.Diagnostics.ProcessStartInfo(e.LinkText) With {.UseShellExecute = True})
    End Sub

    Private Sub PELTELINWorkFlowsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Passing the URL to explorer.exe has the shell open it in the default browser.
        Dim Url As String = "http://www.roadagency.example/cadd/downloads/publications/civil3dworkflows/index.html"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        ' Late-bound COM object created from its ProgID, so the call to speak is resolved at run
        ' time.
        Dim Speaker = CreateObject("sapi.spvoice")
        Speaker.speak("Roadway Agency, - Production Support Office - CAD ")
    End Sub

    Private Sub BRIRINIXHomePageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Url As String = "http://www.roadagency.example/cadd/"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub BRIRINIXPublicationsToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BRIRINIXPublicationsToolStripMenuItem1.Click
        Dim Url As String = "http://www.roadagency.example/cadd/downloads/publications/publications.shtm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub


    Private Sub CADDProductionCriteriaHandbookCPCHToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CADDProductionCriteriaHandbookCPCHToolStripMenuItem.Click
        Dim Url As String = "https://www.roadagency.example/cadd/downloads/publications"
        ' The URL goes straight to Process.Start here rather than as an argument to explorer.exe.
        System.Diagnostics.Process.Start(Url)
    End Sub

    Private Sub StateOfFloridaCountyMApsToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StateOfFloridaCountyMApsToolStripMenuItem1.Click
        Dim Url As String = "https://www.roadagency.example/gis/countymap.shtm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub PELTELINCivil3DWorkFlowsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PELTELINCivil3DWorkFlowsToolStripMenuItem.Click
        Dim Url As String = "https://www.youtube.com/channel/CHANNEL_ID"
        ' Like the handbook item, this passes the URL straight to Process.Start without going
        ' through explorer.exe.
        System.Diagnostics.Process.Start(Url)

    End Sub

    Private Sub OfficeOfDesignPublicationsToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Url As String = "http://www.roadagency.example/design/publicationsList.shtm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub FDOTC3DPostedWebinarsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Url As String = "http://www.roadagency.example/cadd/downloads/webinars/Posted.shtm#loadSection"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub PELTELINAutodeskResourcesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Url As String = "http://www.roadagency.example/cadd/main/autodeskresources.shtm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub AASHTOWebsiteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AASHTOWebsiteToolStripMenuItem.Click
        Dim Url As String = "http://www.transportation.org"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub MUTCDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MUTCDToolStripMenuItem.Click
        Dim Url As String = "http://mutcd.fhwa.dot.gov/"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub SHSMHomePageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Url As String = "http://mutcd.fhwa.dot.gov/ser-shs_millennium.htm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    ''' <summary>
    ''' End stops the program at once, so no form closing events are raised.
    ''' </summary>
    Private Sub CmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdExit.Click
        End
    End Sub

    Private Sub EmailCADDSupportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim app As Object
        Dim itm As Object

        ' Late-bound Outlook automation; the If below skips the mail when CreateObject returns
        ' Nothing.
        app = CreateObject("Outlook.Application")

        If Not app Is Nothing Then
            ' Item type 0 asks Outlook for a new mail item.
            itm = app.CreateItem(0)
            itm.To = "cadd.support@roadagency.example"
            itm.subject = "Civil 3D 2025 😊 CADD Support Request"
            ' Display(True) shows the draft modally, so the user sends or discards it.
            itm.Display(True)
        End If
    End Sub
    Private Sub CADDWebSiteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CADDWebSiteToolStripMenuItem.Click
        Dim Url As String = "https://www.roadagency.example/cadd/"

        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub PELTELINStandardPlansToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PELTELINStandardPlansToolStripMenuItem.Click
        Dim Url As String = "http://www.roadagency.example/design/standardplans/"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub PlansPreparationManualPPMToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PlansPreparationManualPPMToolStripMenuItem.Click
        Dim Url As String = " https://www.roadagency.example/roadway/FDM/"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub ExploreFDOTC3DInstallDirectoryToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExploreFDOTC3DInstallDirectoryToolStripMenuItem.Click
        ' Lowercases the whole path before removing "apps\staff", e.g. "C:\Tools\Apps\Staff"
        ' becomes "c:\tools\"; a path without that segment is opened unchanged apart from case.
        Dim _LaunchPath As String = ExePath.ToLower.Replace("apps\staff", "")    ' pulls apps\staff folder out of the path.
        Process.Start("explorer.exe", _LaunchPath)
    End Sub

    Private Sub PELTELINBasisOfEstimatesManualBOEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PELTELINBasisOfEstimatesManualBOEToolStripMenuItem.Click
        Dim Url As String = "https://www.roadagency.example/programmanagement/estimates/documents/basisofestimatesmanual/boemanual"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub



    Private Sub PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1.Click
        Dim Url As String = "http://www.roadagency.example/traffic/"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub OfficeOfDesignHomePageToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OfficeOfDesignHomePageToolStripMenuItem1.Click
        Dim Url As String = "http://www.roadagency.example/design"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub OfficeOfDesignsPublicationListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OfficeOfDesignsPublicationListToolStripMenuItem.Click
        Dim Url As String = "http://www.roadagency.example/design/PublicationsList.shtm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub ROWAccessabilityGuidelinesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Opened through explorer.exe, like the other web links on this form.
        Dim Url As String = "https://www.access-board.gov/guidelines-and-standards/streets-sidewalks/public-rights-of-way/proposed-rights-of-way-guidelines"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub AccessibilityGuidelinesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AccessibilityGuidelinesToolStripMenuItem.Click
        Dim Url As String = "https://www.access-board.gov/guidelines-and-standards/buildings-and-sites/about-the-ada-standards/background/adaag"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub NOAAATLAS14ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NOAAATLAS14ToolStripMenuItem.Click
        ' Opens the public precipitation frequency map in the default browser through the shell.
        Dim Url As String = "https://hdsc.nws.noaa.gov/pfds/pfds_map_cont.html"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub ServiceNowPELTELINToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServiceNowPELTELINToolStripMenuItem.Click
        ' The two service desk items differ only in the final path segment, "esc" here and "csm"
        ' in the next handler.
        Dim Url As String = "https://servicedesk.roadagency.example/esc"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub ServiceNowNonPELTELINToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServiceNowNonPELTELINToolStripMenuItem.Click
        Dim Url As String = "https://servicedesk.roadagency.example/csm"
        System.Diagnostics.Process.Start("explorer.exe", Url)
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub
End Class
