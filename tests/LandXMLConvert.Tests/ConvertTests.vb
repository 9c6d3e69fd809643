Imports System.IO
Imports LandXMLConvertFrm
Imports LandXMLNamespace
Imports Xunit

' One class: the converter keeps the LandXML it reads in a shared variable, so these tests must not run side by side.
Public Class ConvertTests

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lxc" & Guid.NewGuid().ToString("N"))).FullName

    Private Function Site(Optional xml As String = Nothing) As String
        Dim file As String = Path.Combine(folder, "site.xml")
        If xml Is Nothing Then
            IO.File.Copy(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "030_LandXMLConvertFrm", "try", "site.xml"), file)
        Else
            IO.File.WriteAllText(file, "<LandXML xmlns=""http://www.landxml.org/schema/LandXML-1.2"">" & xml & "</LandXML>")
        End If
        Return file
    End Function

    Private Function Output(name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name)).Replace(vbCrLf, vbLf)
    End Function

    Private Shared Function Main(ParamArray args() As String) As String
        Dim console As New StringWriter(), before As TextWriter = System.Console.Out
        System.Console.SetOut(console)
        Try
            Global.LandXMLConvertFrm.LandXMLConvert.Main(args)
        Finally
            System.Console.SetOut(before)
        End Try
        Return console.ToString()
    End Function

    <Fact>
    Public Sub UsageIsPrintedForQuestionMark()
        Dim text As String = Main("/?")
        Assert.Contains("Usage: LandXMLConvertFrm [Z-Option] input [output.srv] [output.inp] [output.kcp]", text)
        Assert.EndsWith(">", text)
    End Sub

    <Fact>
    Public Sub CommandLineWritesGroupedXmlCAiCEGEOPAKAndLog()
        Dim text As String = Main("/Z12.5", Site())
        Assert.Contains("Finished Processing.", text)
        Assert.DoesNotContain("Check Conversion Log", text)
        Dim grouped As LandXML = LandXML.Read(Path.Combine(folder, "site_Grouped.xml"))
        Assert.Equal({"Fence", "Pavement"}, grouped.CgPoints.Groups.Select(Function(g) g.Name))
        Assert.Equal({"EP1", "EP2", "EP3", "EP5"}, grouped.CgPoints.Groups(1).CgPoint.Select(Function(p) p.Name))
        Assert.Equal(2, grouped.PlanFeatures.PlanFeature.Count)
        Assert.Equal({"Units", "Surfaces", "Survey"}, grouped.Any.Select(Function(e) e.LocalName))
        Dim srv As String = Output("site.srv")
        Assert.Contains("PN: FN1" & vbLf & "NC: 5100.00" & vbLf & "EC: 10000.00" & vbLf & "EL: 12.5000" & vbLf & "FC: FENCE" & vbLf, srv)
        Assert.Contains("CN: EOP" & vbLf & "ST: 0" & vbLf & "ZN: 1", srv)
        Assert.Contains("CP: EP1-3,,EP5" & vbLf & "DS: South edge - Edge of pavement - Curb cut" & vbLf & "CM: new asphalt" & vbLf, srv)
        Assert.Contains("FN2,5100.00,10060.00,12.5000,UNKNOWN" & vbLf, Output("site.kcp"))
        Dim inp As String = Output("site.inp")
        Assert.Contains("STORE EP1 N 5000.00 E 10000.00 EL 100.50" & vbLf & "STORE EP2", inp)
        Assert.Contains("STORE FN1 N 5100.00 E 10000.00" & vbLf, inp)
        Assert.EndsWith("STORE CHAIN EOP EP1 EP2 EP3 EP5" & vbLf & "STORE CHAIN FENCE1 FN1 FN2" & vbLf, inp)
        Dim log As String = Output("site_log.txt")
        Assert.Contains(" WARNING: Code of point FN2 missing, set to UNKNOWN", log)
        Assert.DoesNotContain("FAILED", log)
        Assert.Contains("End processing", log)
    End Sub

    <Fact>
    Public Sub WindowConvertsWithItsCheckBoxesAndShowsProgress()
        Dim input As String = Site()
        Using form As New frmLandXMLConvert()
            form.Show()
            form.TextBoxInput.Text = input
            form.CheckBoxXMLChains.Checked = False
            form.CheckBoxRemoveSurveyMetadata.Checked = True
            form.CheckBoxINPPoints.Checked = False
            form.ButtonConvert.PerformClick()
            Assert.Equal("Finished Processing.", form.ToolStripStatusLabel1.Text)
            Assert.Equal(form.ToolStripProgressBar1.Maximum, form.ToolStripProgressBar1.Value)
        End Using
        Dim grouped As LandXML = LandXML.Read(Path.Combine(folder, "site_Grouped.xml"))
        Assert.Null(grouped.PlanFeatures)
        Assert.Equal({"Units", "Surfaces"}, grouped.Any.Select(Function(e) e.LocalName))
        Assert.Equal("STORE CHAIN EOP EP1 EP2 EP3 EP5" & vbLf & "STORE CHAIN FENCE1 FN1 FN2" & vbLf, Output("site.inp"))
        Assert.Contains("CN: FENCE1", Output("site.srv"))
    End Sub

    <Fact>
    Public Sub WindowAsksForAnExistingInputFile()
        Using form As New frmLandXMLConvert()
            form.Show()
            form.TextBoxInput.Text = Path.Combine(folder, "none.xml")
            form.ButtonConvert.PerformClick()
            Assert.Equal("Missing input file", form.ToolStripStatusLabel1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CommandLinePutsNamedOutputsAndLogInTheirFolder()
        Dim input As String = Site()
        Dim outFolder As String = Directory.CreateDirectory(Path.Combine(folder, "out")).FullName
        Main(input, Path.Combine(outFolder, "job.srv"), Path.Combine(outFolder, "job.inp"))
        Assert.True(File.Exists(Path.Combine(outFolder, "job.srv")))
        Assert.True(File.Exists(Path.Combine(outFolder, "job.inp")))
        Assert.True(File.Exists(Path.Combine(outFolder, "site_log.txt")))
        Assert.True(File.Exists(Path.Combine(folder, "site.kcp")))
        ' without /Z a point without elevation has none in the outputs
        Assert.Contains("FN1,5100.00,10000.00,,FENCE", File.ReadAllText(Path.Combine(folder, "site.kcp")))
    End Sub

    <Fact>
    Public Sub CommandLineReportsAMissingInputFile()
        Assert.Contains("Error converting data. Reason: Missing input file", Main(Path.Combine(folder, "none.xml")))
    End Sub

    <Fact>
    Public Sub CommandLineReportsAMissingInputFileForAShortArgumentOrAZSwitchAlone()
        Assert.Contains("Error converting data. Reason: Missing input file", Main("a"))
        Assert.Contains("Error converting data. Reason: Missing input file", Main("/Z"))
    End Sub

    <Fact>
    Public Sub BadPointsAreSkippedAndLoggedAndNumberedNamesStayWhole()
        Dim text As String = Main(Site("<CgPoints><CgPoint name=""101"" code=""C"">1 2 3</CgPoint><CgPoint name=""102"" code=""C"">4" & vbLf & "  5 6</CgPoint>" &
            "<CgPoint name=""103"" code=""C"">7</CgPoint></CgPoints><PlanFeatures><PlanFeature name=""L""><CoordGeom><Line><Start pntRef=""101""/><End pntRef=""102""/></Line>" &
            "</CoordGeom></PlanFeature></PlanFeatures>"))
        Assert.Contains("Check Conversion Log for error(s).", text)
        Dim log As String = Output("site_log.txt")
        Assert.Contains(" WARNING: CAiCE output skips point 103, coordinates ""7""", log)
        Assert.Contains(" WARNING: GEOPAK output skips point 103", log)
        Assert.Contains(" WARNING: Code of chain L missing, set to UNKNOWN", log)
        Dim srv As String = Output("site.srv")
        Assert.Contains("PN: 102" & vbLf & "NC: 4" & vbLf & "EC: 5" & vbLf & "EL: 6", srv)
        Assert.DoesNotContain("PN: 103", srv)
        Assert.Contains("CP: 101,,102" & vbLf, srv)
    End Sub

    <Fact>
    Public Sub UnreadableInputFailsEveryStageInTheLog()
        Dim input As String = Path.Combine(folder, "site.xml")
        File.WriteAllText(input, "not xml")
        Assert.Contains("Check Conversion Log for error(s).", Main(input))
        Dim log As String = Output("site_log.txt")
        Assert.Contains(" FAILED: Could not process input for LandXML Grouped output. Reason: ", log)
        Assert.Contains(" FAILED: Could not verify LandXML data", log)
        Assert.Contains(" FAILED: Could not process input for CAiCE SRV/KCP output.", log)
        Assert.Contains(" FAILED: Error processing input for GEOPAK output.", log)
    End Sub

    <Fact>
    Public Sub GroupingFlattensNestedGroupsAndLeavesTheReadDataAlone()
        LandXMLConvertModules.lxml = New LandXML With {.CgPoints = New CgPoints()}
        LandXMLConvertModules.lxml.CgPoints.CgPoint.Add(New CgPoint With {.Name = "A", .Code = "X"})
        Dim nested As New CgPoints With {.Name = "old"}
        nested.CgPoint.AddRange({New CgPoint With {.Name = "B", .Code = "W"}, New CgPoint With {.Name = "C"}})
        LandXMLConvertModules.lxml.CgPoints.Groups.Add(nested)
        Using sw As New StreamWriter(New MemoryStream())
            Dim byCode As LandXML = LandXMLConvertModules.XMLGroupBy(GroupBy.Code, sw, True)
            Assert.Equal({"UNKNOWN", "W", "X"}, byCode.CgPoints.Groups.Select(Function(g) g.Name))
            Assert.Empty(byCode.CgPoints.CgPoint)
            Dim flat As LandXML = LandXMLConvertModules.XMLGroupBy(GroupBy.None, sw, False)
            Assert.Equal({"A", "B", "C"}, flat.CgPoints.CgPoint.Select(Function(p) p.Name))
            Assert.Empty(flat.CgPoints.Groups)
        End Using
        Assert.Equal("old", LandXMLConvertModules.lxml.CgPoints.Groups.Single().Name)
    End Sub

End Class
