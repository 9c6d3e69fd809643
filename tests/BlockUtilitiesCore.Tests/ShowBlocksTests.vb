Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports BlockUtilitiesCore
Imports Host
Imports StandIn
Imports Xunit

''' <summary>
''' The window as the command opens it on tests/BlockUtilitiesCore.Tests/site.xml, with the part's own settings file
''' (block libraries in 035_BlockUtilitiesCore/Blocks), driven through its menus.
''' </summary>
Public Class ShowBlocksTests
    Implements IDisposable

    Private ReadOnly session As New Session()
    Private ReadOnly screen As New StringWriter()
    Private ReadOnly form As frmShowBlocks

    Public Sub New()
        Environment.CurrentDirectory = Session.RepositoryRoot
        session.Load(GetType(frmShowBlocks).Assembly)
        session.Open(Path.Combine(Session.RepositoryRoot, "tests", "BlockUtilitiesCore.Tests", "site.xml"))
        screen.Write(session.Run("ShowBlocks"))
        CommandLine.Output = screen
        form = modMain.frmMain
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        CommandLine.Output = Console.Out
    End Sub

    Private Function Names() As String
        Return String.Join(",", form.ListViewBlockLibrary.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Function

    Private Function Item(name As String) As ListViewItem
        Return form.ListViewBlockLibrary.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name)
    End Function

    Private Sub Check(ParamArray names() As String)
        For Each item As ListViewItem In form.ListViewBlockLibrary.Items
            item.Checked = names.Contains(item.Text)
        Next
    End Sub

    Private Function Block(name As String) As BlockTableRecord
        Dim db = Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim table = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return If(table.Has(name), DirectCast(tr.GetObject(table(name), OpenMode.ForRead), BlockTableRecord), Nothing)
        End Using
    End Function

    ''' <summary>While the action runs, the edit dialog is given scale 2, rotation "90deg" and annotative True, then OK.</summary>
    Private Sub Editing(action As Action)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each edit In System.Windows.Forms.Application.OpenForms.OfType(Of frmEditBlocks).Where(Function(f) f.Visible).ToList()
                    edit.CheckBoxScale.Checked = True
                    edit.TextBoxScale.Text = "2"
                    edit.CheckBoxRotation.Checked = True
                    edit.TextBoxRotation.Text = "90deg"
                    edit.CheckBoxAnnotative.Checked = True
                    edit.ComboBoxAnnotative.SelectedItem = "True"
                    edit.ButtonOK.PerformClick()
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub TheCommandListsTheDrawingsBlocksAndALibrarysAndCopiesCheckedOnesIn()
        Assert.Equal("KEY,POLE,TREE", Names())
        Assert.Contains("Command: annoautoscale", screen.ToString())
        Assert.Equal(CShort(4), Application.GetSystemVariable("ANNOAUTOSCALE"))
        Assert.Equal("Library.dwg", form.ToolStripComboBoxBlockLibraries.Items(1).ToString())

        form.ToolStripComboBoxBlockLibraries.SelectedIndex = 1
        Assert.Equal("MANHOLE,SIGN,TREE", Names())
        Assert.Equal("True|Uniform", Item("SIGN").SubItems(1).Text & "|" & Item("SIGN").SubItems(2).Text)
        Check("SIGN", "TREE")
        form.ToolStripMenuItemCopyLocal.PerformClick()

        form.ToolStripComboBoxBlockLibraries.SelectedIndex = 0
        Assert.Equal("KEY,POLE,SIGN,TREE", Names())
        ' TREE is replaced by the library's, SIGN comes with its layer
        Assert.Contains("circle (200,0,0) radius 2", session.Run("REGEN"))
        Assert.Equal(AnnotativeStates.True, Block("SIGN").Annotative)
        Assert.Contains("Copied Block named SIGN in Library.dwg locally.", screen.ToString())
    End Sub

    <Fact>
    Public Sub LayoutInsertsTheCheckedBlocksInAGridAndSetsTheScalesAndZoom()
        form.SelectAllToolStripMenuItem.PerformClick()
        form.ToolStripMenuItemLayoutSelected.PerformClick()

        ' in the list's order, a cell the widest block (TREE, 8) * 1.01 rounded up
        Dim list = session.Run("LIST", "ALL", "")
        Assert.Contains("block=KEY position=0,0,0", list)
        Assert.Contains("block=POLE position=9,0,0", list)
        Assert.Contains("block=TREE position=18,0,0", list)
        Assert.Equal("1:20", Application.GetSystemVariable("CANNOSCALE"))
        Assert.Contains("View: center (150.5,3.5) width 301 height 15", screen.ToString())
    End Sub

    <Fact>
    Public Sub EditThenConvertRebuildsTheFirstReferenceAsANewAnnotativeDefinition()
        Check("POLE")
        Editing(Sub() form.ToolStripMenuItemEditSelected.PerformClick())
        Dim pole = Item("POLE")
        Assert.Equal("True|2.0000|90.0000", pole.SubItems(1).Text & "|" & pole.SubItems(4).Text & "|" & pole.SubItems(5).Text)

        pole.Text = "POLE2"
        WindowCommands.MessageBoxAnswers.Enqueue("Yes")
        form.ToolStripMenuItemConvertSelected.PerformClick()

        Assert.Contains("[Block(s) to be Renamed] Save the original block definitions too? Yes", screen.ToString())
        Assert.Equal("KEY,POLE,POLE2,TREE", Names())
        Dim pole2 = Block("POLE2")
        Assert.Equal(AnnotativeStates.True, pole2.Annotative)
        ' the first reference, scaled 2 and turned 90 degrees at the origin, makes the definition and is gone; the second stays
        Dim definition = DrawingFile.ToXml(pole2, Nothing).ToString()
        Assert.Contains("start=""0,0,0"" end=""-20,", definition)
        Assert.Contains("radius=""2""", definition)
        Dim regen = session.Run("REGEN")
        Assert.DoesNotContain("(100,0,0)", regen)
        Assert.Contains("line (300,0,0) (300,10,0)", regen)
    End Sub

    <Fact>
    Public Sub CheckByGraphicsChecksThePickedBlocksAndDeleteErasesThemAndTheirReferences()
        CommandLine.TypeAhead("A2", "")
        form.SelectGraphicsToolStripMenuItem.PerformClick()
        Assert.Equal("TREE", String.Join(",", form.ListViewBlockLibrary.CheckedItems.Cast(Of ListViewItem).Select(Function(i) i.Text)))

        form.ToolStripMenuItemDeleteChecked.PerformClick()

        Assert.Equal("KEY,POLE", Names())
        Assert.Null(Block("TREE"))
        Assert.DoesNotContain("A2", session.Run("LIST", "ALL", ""))
    End Sub

    <Fact>
    Public Sub IconsAreMadeForEveryCheckedBlockAndShownAfterRefresh()
        Check("KEY", "TREE")
        form.ToolStripMenuItemCreateBlockIcons.PerformClick()
        form.RefreshToolStripMenuItem.PerformClick()

        Assert.Equal("KEY,TREE", String.Join(",", form.ImageListLarge.Images.Keys.Cast(Of String).OrderBy(Function(k) k)))
        Assert.Equal("KEY", Item("KEY").ImageKey)
        Assert.Null(Block("POLE").PreviewIcon)
    End Sub

    <Fact>
    Public Sub ZoomToCentresTheViewOnTheFirstReferenceOfTheRightClickedBlock()
        form.DetailsToolStripMenuItem.PerformClick()
        Dim row = Item("POLE").Bounds
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(form.ListViewBlockLibrary, {New MouseEventArgs(MouseButtons.Right, 1, row.X + 5, row.Y + 5, 0)})
        form.ZoomToToolStripMenuItem.PerformClick()

        Assert.Contains("[Cell Value] First cell value: POLE", screen.ToString())
        ' POLE at (100,0): x 99..101, y 0..11, 1.2 times
        Dim view = Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
        Assert.Equal("(100,5.5) 2.4 13.2", view.CenterPoint.ToString() & " " & view.Width & " " & Math.Round(view.Height, 9))
        Assert.Contains("Zoomed to block: POLE", screen.ToString())
    End Sub
End Class
