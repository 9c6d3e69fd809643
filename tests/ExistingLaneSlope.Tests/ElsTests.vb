Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' ELS in the host on divided.xml: the window samples stations 0 to 300 every 100 and writes the CSV, the save dialog
''' answered as a user would (the file name typed in, Save pressed).
''' </summary>
Public Class ElsTests
    Implements IDisposable

    Private ReadOnly session As New Host.Session()

    Public Sub New()
        session.Load(GetType(ExistingLaneSlope.Command).Assembly)
        session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "divided.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Dispose()
        Next
    End Sub

    ''' <summary>Starts a timer that hands the save dialog, once it opens, to answer; the caller stops it if no dialog
    ''' came.</summary>
    Private Function AnswerSaveAs(answer As Action(Of Form)) As Timer
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Dim waiting As New Timer With {.Interval = 200}
        AddHandler waiting.Tick,
            Sub()
                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Save As")
                If dialog Is Nothing Then Return
                waiting.Stop()
                answer(dialog)
            End Sub
        waiting.Start()
        Return waiting
    End Function

    Private Function CreateReport() As String()
        Dim csv As String = Path.Combine(Path.GetTempPath(), "els-" & Guid.NewGuid().ToString("N") & ".csv")
        AnswerSaveAs(
            Sub(dialog)
                dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.Contains("*")).Text = csv
                dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Save").PerformClick()
            End Sub)
        session.Run("ELS", "UICLICK", "ButtonCreate")
        Dim lines As String() = File.ReadAllLines(csv)
        File.Delete(csv)
        Return lines
    End Function

    Private saveAsked As Boolean

    ''' <summary>Runs ELS, the given window actions and Create, cancelling the save dialog if it opens; returns what the
    ''' command line showed (message boxes as "[caption] text").</summary>
    Private Function CreateCancelled(ParamArray actions As String()) As String
        Dim cancel As Timer = AnswerSaveAs(
            Sub(dialog)
                saveAsked = True
                dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Cancel").PerformClick()
            End Sub)
        Dim output As String = session.Run({"ELS"}.Concat(actions).Concat({"UICLICK", "ButtonCreate"}).ToArray())
        cancel.Stop()
        Return output
    End Function

    <Fact>
    Public Sub Create_SaveCancelled_ShowsNoError()
        Dim output As String = CreateCancelled()
        Assert.True(saveAsked)
        Assert.DoesNotContain("[Unable to Save File]", output)
    End Sub

    <Fact>
    Public Sub Create_StationThatIsNoNumber_IsRefusedBeforeTheReport()
        Dim output As String = CreateCancelled("UITYPE", "TextBoxEndStation", "3+OO")
        Assert.Contains("[ERROR] The begin or end station is not a valid number.", output)
        Assert.False(saveAsked)
    End Sub

    <Fact>
    Public Sub Create_WritesEachStationsLeftAndRightPavement_AndNoRowWhereASideIsMissing()
        ' left: edges 36 and 12 left at 99.28 and 99.76 (0.02); right: 12 and 36 right at 99.64 and 98.92 (0.03); the
        ' right edges end at station 150, so stations 200 and 300 have no right side and no row.
        Assert.Equal({"Alignment: CL Surface: EG",
                      "Left Side,,,,,,Right Side",
                      "Station,Left Elev,Length,Right Elev,Slope,,Left Elev,Length,Right Elev,Slope",
                      "0+00,99.28,24,99.76,0.02,,99.64,24,98.92,0.03",
                      "1+00,99.28,24,99.76,0.02,,99.64,24,98.92,0.03"}, CreateReport())
    End Sub
End Class
