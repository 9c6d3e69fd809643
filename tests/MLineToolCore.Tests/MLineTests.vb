Imports System.IO
Imports Host
Imports MLineToolCore
Imports StandIn
Imports Xunit

''' <summary>The multi-line window as its command opens it on tests/MLineToolCore.Tests/road.xml, driven as a user would.</summary>
Public Class MLineTests
    Implements IDisposable

    Private ReadOnly session As New Session()
    Private ReadOnly screen As New StringWriter()
    Private ReadOnly form As formMLine

    Public Sub New()
        session.Load(GetType(formMLine).Assembly)
        session.Open(Path.Combine(Session.RepositoryRoot, "tests", "MLineToolCore.Tests", "road.xml"))
        screen.Write(session.Run("MLineTool"))
        CommandLine.Output = screen
        form = System.Windows.Forms.Application.OpenForms.OfType(Of formMLine).Single()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        CommandLine.Output = Console.Out
    End Sub

    ''' <summary>
    ''' Runs the action while the dialogs it opens are handled, one handler a dialog in order; a dialog still open after ten
    ''' seconds is closed, so that a test fails rather than waits.
    ''' </summary>
    Private Sub WithDialogs(action As Action, ParamArray handlers() As Action(Of Form))
        Dim pending As New Queue(Of Action(Of Form))(handlers)
        Dim current As Form = Nothing
        Dim handler As Action(Of Form) = Nothing
        Dim ticks As Integer = 0
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim dialog = System.Windows.Forms.Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
                If dialog Is Nothing Then Return
                ticks += 1
                If ticks > 200 Then
                    dialog.Close()
                    Return
                End If
                If dialog IsNot current Then
                    ' the next tick acts on it: a dialog just shown may not take input yet
                    current = dialog
                    handler = If(pending.Count > 0, pending.Dequeue(), Nothing)
                ElseIf handler IsNot Nothing Then
                    handler(dialog)
                    handler = Nothing
                End If
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
    End Sub

    Private Shared Function SubLine(name As String, layer As String, offset As String) As Action(Of Form)
        Return Sub(f)
                   Dim dialog = DirectCast(f, formSubLine)
                   dialog.TextBoxName.Text = name
                   dialog.TextBoxPayItemId.Text = "0570-1-2"
                   dialog.TextBoxLayer.Text = layer
                   dialog.TextBoxOffset.Text = offset
                   dialog.ButtonOK.PerformClick()
               End Sub
    End Function

    Private Sub AddSubLines()
        WithDialogs(Sub() form.buttonAdd.PerformClick(), SubLine("EOP R", "EOP", "12'"))
        WithDialogs(Sub() form.buttonAdd.PerformClick(), SubLine("EOP L", "EOP", "-12"))
    End Sub

    <Fact>
    Public Sub ThePatternIsDrawnAlongThePickedAlignmentBetweenTheStations()
        Assert.Equal({"None", "CL"}, form.comboBoxAssociateAlignment.Items.Cast(Of String))
        AddSubLines()
        Assert.Equal("EOP L|EOP R", String.Join("|", form.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value)))

        CommandLine.TypeAhead("A1")
        form.buttonSelectEntity.PerformClick()
        Assert.Equal("Alignment CL", form.labelSelectedEntity.Text)
        Assert.Equal("10+00|11+50", form.TextBoxBeginPoint.Text & "|" & form.TextBoxEndPoint.Text)
        form.TextBoxEndPoint.Text = "10+50"
        form.buttonDraw.PerformClick()

        Dim list = session.Run("LIST", "ALL", "")
        Assert.Contains("Polyline handle=", list)
        Assert.Contains("drawn: line (0,-12,0) (50,-12,0)", list)
        Assert.Contains("drawn: line (0,12,0) (50,12,0)", list)
        Assert.Contains("layer=EOP", list)
    End Sub

    <Fact>
    Public Sub AStationTypedOffTheAlignmentIsRefusedByAMessageAndNothingIsDrawn()
        WithDialogs(Sub() form.buttonAdd.PerformClick(), SubLine("EOP R", "EOP", "12'"))
        CommandLine.TypeAhead("A1")
        form.buttonSelectEntity.PerformClick()
        form.TextBoxEndPoint.Text = "12+00"
        form.buttonDraw.PerformClick()

        Assert.Contains("[Error Drawing Pattern] Error drawing multi-line: the begin or end station is not on the selected entity.", screen.ToString())
        Assert.DoesNotContain("layer=EOP", session.Run("LIST", "ALL", ""))
    End Sub

    <Fact>
    Public Sub PickedPointsBoundTheLinesAndTheBufferMovesEachSideOutward()
        AddSubLines()
        CommandLine.TypeAhead("B1")
        form.buttonSelectEntity.PerformClick()
        CommandLine.TypeAhead("20,-45")
        form.ButtonSelectBeginPoint.PerformClick()
        Assert.Equal("(20, -50, 0)", form.TextBoxBeginPoint.Text)
        Assert.Contains("[tool tip] Point: (20, -50, 0)", screen.ToString())

        form.TextBoxOffset.Text = "2"
        form.CheckBoxEraseEntity.Checked = True
        form.buttonDraw.PerformClick()

        Dim list = session.Run("LIST", "ALL", "")
        Assert.Contains("drawn: line (20,-64,0) (100,-64,0)", list)
        Assert.Contains("drawn: line (20,-36,0) (100,-36,0)", list)
        Assert.DoesNotContain("handle=B1", list)
    End Sub

    <Fact>
    Public Sub ASubLineDialogsOffsetThatIsNoDistanceIsRefusedByAMessageAndTheScriptGoesOn()
        Dim printed As String = Nothing
        WithDialogs(Sub() printed = session.Run("UICLICK", "buttonAdd", "UITYPE", "TextBoxName", "EOP R", "UITYPE", "TextBoxLayer", "EOP",
                                                "UITYPE", "TextBoxOffset", "twelve", "UICLICK", "ButtonOK", "UITYPE", "TextBoxOffset", "12'", "UICLICK", "ButtonOK"))

        Assert.Contains("[Sub-Line] The offset must be a distance, e.g. 12.5 or 12'6"".", printed)
        Assert.Equal(12.0, formMLine.MLine.SubLines.Single(Function(s) s.Name = "EOP R").Offset)
    End Sub

    <Fact>
    Public Sub ANegativeOffsetMakesTheSmallerCurveOfAPickedArcOrPolyline()
        ' AutoCAD's rule: -6 gives the arc of radius 50 a radius of 44, and the polyline turning right its inner side
        WithDialogs(Sub() form.buttonAdd.PerformClick(), SubLine("EOP L", "EOP", "-6"))
        For Each handle In {"C1", "D1"}
            CommandLine.TypeAhead(handle)
            form.buttonSelectEntity.PerformClick()
            form.buttonDraw.PerformClick()
        Next

        Dim list = session.Run("LIST", "ALL", "")
        Assert.Contains("drawn: arc center (0,200,0) radius 44 from (44,200,0) to (-44,200,0)", list)
        Assert.Contains("drawn: line (0,-106,0) (94,-106,0)", list)
        Assert.Contains("drawn: line (94,-106,0) (94,-200,0)", list)
    End Sub

    <Fact>
    Public Sub APatternSavedAndOpenedAgainKeepsItsSubLines()
        AddSubLines()
        Dim file = Path.Combine(Path.GetTempPath(), "pattern-" & Guid.NewGuid().ToString("N") & ".mlp")
        WithDialogs(Sub() form.buttonSave.PerformClick(), FileDialog(file))
        Assert.EndsWith(" - " & Path.GetFileNameWithoutExtension(file), form.Text)

        form.buttonNew.PerformClick()
        Assert.Equal(0, form.DataGridView1.Rows.Count)
        WithDialogs(Sub() form.buttonOpen.PerformClick(), FileDialog(file))

        Assert.Equal("EOP L|EOP R", String.Join("|", formMLine.MLine.SubLines.OrderBy(Function(s) s.Offset).Select(Function(s) s.Name)))
        Assert.Equal(12.0, formMLine.MLine.SubLines.Single(Function(s) s.Name = "EOP R").Offset)
        Assert.Equal(2, form.DataGridView1.Rows.Count)
    End Sub

    ''' <summary>Types the file name into Mono's file dialog and presses its Save/Open button.</summary>
    Private Shared Function FileDialog(file As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of ComboBox).Single(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                   f.Controls.OfType(Of Button).Single(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
               End Sub
    End Function

    <Theory>
    <InlineData("12'6""", "12.50")>
    <InlineData("12' 6", "12.50")>
    <InlineData("6""", "0.50")>
    <InlineData("3' 4 1/2""", "3.38")>
    <InlineData("-2'6""", "-2.50")>
    <InlineData("7.25", "7.25")>
    Public Sub FeetAndInchesBecomeDecimalFeet(text As String, feet As String)
        Assert.Equal(feet, classUtiles.ConvertFeetAndInchesToDecimalFeet(text))
    End Sub

    <Fact>
    Public Sub TextThatIsNoDistanceIsRefused()
        Assert.Throws(Of FormatException)(Function() classUtiles.ConvertFeetAndInchesToDecimalFeet("twelve"))
    End Sub
End Class
