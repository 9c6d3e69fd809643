Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' The part's start: the command that opens the block-library window, and what the windows share.
''' </summary>
Public Module modMain
    ''' <summary>The open block-library window; frmEditBlocks edits its checked items.</summary>
    Public frmMain As frmShowBlocks

    <CommandMethod("ShowBlocks")>
    Public Sub ShowBlocks()
        If frmMain Is Nothing OrElse frmMain.IsDisposed Then frmMain = New frmShowBlocks
        frmMain.Show()
        frmMain.Activate()
    End Sub

    ''' <summary>
    ''' The list item of a block definition: name (also in Tag), annotative, scaling type, dynamic, and scale and rotation
    ''' "Graphics" (each reference keeps its own until edited); its preview icon goes to both image lists.
    ''' </summary>
    Public Function ReturnLVI(frm As frmShowBlocks, btr As BlockTableRecord) As ListViewItem
        Dim lvi As New ListViewItem(btr.Name)
        lvi.Tag = btr.Name
        lvi.SubItems.Add(If(btr.Annotative = AnnotativeStates.True, "True", "False"))
        lvi.SubItems.Add(btr.BlockScaling.ToString)
        lvi.SubItems.Add(btr.IsDynamicBlock.ToString)
        lvi.SubItems.Add("Graphics")
        lvi.SubItems.Add("Graphics")
        If btr.PreviewIcon IsNot Nothing Then
            frm.ImageListLarge.Images.Add(btr.Name, btr.PreviewIcon)
            frm.ImageListSmall.Images.Add(btr.Name, btr.PreviewIcon)
            lvi.ImageKey = btr.Name
        End If
        Return lvi
    End Function

    ''' <summary>Sends the command text to the active drawing's command line, as if typed.</summary>
    Public Sub InvokeCommand(command As String)
        AcApp.DocumentManager.MdiActiveDocument.SendStringToExecute(command, True, False, False)
    End Sub

    Public Sub Regen()
        AcApp.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub
End Module
