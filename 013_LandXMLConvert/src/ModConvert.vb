' Runs one LandXML conversion pass. It reads the input file, checks it, and writes a grouped
' LandXML copy beside the input, then hands off to the CAiCE SRV/KCP and GEOPAK converters,
' logging each stage to a log file. Arguments arrive as a six-entry positional array, and the read
' result goes into the module-level lxml rather than being passed to the later stages. Each stage
' sits in its own Try, so a failure is logged and flagged in err while the later stages still run.
' Progress goes to the form's status strip when the form is enabled, otherwise to the console when
' one is attached.
Imports System.Windows.Forms
Imports LandXMLNamespace
Imports LandXMLConvertModules

Module ModConvert
    Public Sub Convert(ByVal cmdargs() As String, ByVal Group As GroupBy, ByVal frmMain As frmLandXMLConvert, ByVal WindowsFormEnabled As Boolean, ByVal AttachedToConsole As Boolean)

        Dim ParamInput As String 'input filename
        Dim ParamCAIOutput As String 'CAiCE output filename
        Dim ParamCAIKCPOutput As String 'CAiCE KCP output filename
        Dim ParamGEOPAKOutput As String 'GEOPAK output directory name
        Dim ParamLogFile As String 'conversion log filename
        Dim ParamOutputCount As String
        Dim err As Boolean = False 'keep running track on errors
        ' Builds a Major.Minor.Build string, e.g. version 2.1.305 with revision 7 gives "2.1.305",
        ' for the console banner and log header.
        Dim version As String = My.Application.Info.Version.Major.ToString + "." + My.Application.Info.Version.Minor.ToString + "." + My.Application.Info.Version.Build.ToString

        ' cmdargs must hold at least six entries in this order; fewer raises
        ' IndexOutOfRangeException before the log is opened.
        ParamInput = cmdargs(0)
        ParamCAIOutput = cmdargs(1)
        ParamCAIKCPOutput = cmdargs(2)
        ParamGEOPAKOutput = cmdargs(3)
        ParamLogFile = cmdargs(4)
        ParamOutputCount = cmdargs(5)
        ' The writer is created outside the outer Try, so if the log path cannot be opened the
        ' exception leaves Convert with no log and no final status.
        Using sw As New System.IO.StreamWriter(ParamLogFile, False) 'overwrite the file if it exists

            Try
                'update status if necessary
                If WindowsFormEnabled Then
                    ' In form mode the bar is stepped five times over the run: once here, twice
                    ' before grouping, once before CAiCE and once before GEOPAK.
                    frmMain.ToolStripProgressBar1.PerformStep()
                    frmMain.ToolStripStatusLabel1.Text = "Reading LandXML Input file..."
                    frmMain.StatusStrip1.Refresh()
                Else
                    If AttachedToConsole Then
                        Console.WriteLine(ControlChars.Lf & My.Application.Info.ProductName & " " & version & " " & My.Application.Info.Copyright)
                        Console.WriteLine(ControlChars.Lf & "Processing...")
                    End If
                End If

                'Write to a text file.  
                'append mode set to false will ensure the file is always empty
                sw.WriteLine("*** " & Now().ToString & " Begin processing *** " + My.Application.Info.ProductName + " " + version + " " + My.Application.Info.Copyright)
                sw.WriteLine(ControlChars.Lf & "Begin reading input file - " & ParamInput & ControlChars.Lf)

                ' Lets pending window messages run so the status text repaints before the possibly
                ' long read blocks the thread.
                System.Windows.Forms.Application.DoEvents()

                'Read the input landxml file

                Try
                    lxml = LandXML.Read(ParamInput)
                Catch ex As Exception
                    ' Drops the data of an earlier conversion, so the later stages fail instead of writing it again.
                    lxml = Nothing
                    Dim readError As String = ex.Message
                    ' Appending the inner exception's message keeps the underlying cause in the
                    ' log when the read exception wraps another one.
                    If ex.InnerException IsNot Nothing Then
                        readError = readError & "; " & ex.InnerException.Message
                    End If
                    sw.WriteLine(" FAILED: Could not process input for LandXML Grouped output. Reason: " & readError)
                    err = True
                End Try


                Try
                    'verify LandXML data for missing elements, add them with unknown value
                    VerifyLandXML(sw)
                Catch ex As Exception
                    sw.WriteLine(" FAILED: Could not verify LandXML data for Grouped output. Reason: " & ex.Message)
                    err = True
                End Try


                ' Both flags start True, so without the form the grouped output keeps points, pipe
                ' networks and plan features.
                Dim OutputCgPoints As Boolean = True
                Dim OutputChains As Boolean = True
                Try
                    'convert to LandXML grouped output first, 
                    If WindowsFormEnabled Then
                        frmMain.ToolStripProgressBar1.PerformStep()
                        System.Windows.Forms.Application.DoEvents()
                        OutputCgPoints = frmMain.CheckBoxXMLPoints.Checked
                        OutputChains = frmMain.CheckBoxXMLChains.Checked

                        frmMain.ToolStripProgressBar1.PerformStep()
                        frmMain.ToolStripStatusLabel1.Text = "Sorting XML for LandXML Grouped Output..."
                        frmMain.StatusStrip1.Refresh()
                    End If

                    ' AndAlso short-circuits, so the form's checkbox is read only when the form is
                    ' enabled, and console runs always pass False.
                    Dim xDoc As LandXML = XMLGroupBy(Group, sw, WindowsFormEnabled AndAlso frmMain.CheckBoxRemoveSurveyMetadata.Checked)
                    If OutputCgPoints = False Then
                        ' Clearing sections on xDoc before Write only leaves them out of the
                        ' grouped file; the unchecked chains box drops both pipe networks and plan
                        ' features.
                        xDoc.CgPoints = Nothing
                    End If
                    If OutputChains = False Then
                        xDoc.PipeNetworks = Nothing
                        xDoc.PlanFeatures = Nothing
                    End If
                    ' The grouped file goes next to the input, not to any output path argument,
                    ' e.g. C:\data\site.xml gives C:\data\site_Grouped.xml.
                    Dim NewFileName As String = IO.Path.Combine(IO.Path.GetDirectoryName(ParamInput), IO.Path.GetFileNameWithoutExtension(ParamInput) & "_Grouped.xml")
                    xDoc.Write(NewFileName)
                    sw.WriteLine("Converting to Grouped XML output complete - " & NewFileName & ControlChars.Lf)

                Catch ex As Exception
                    sw.WriteLine(" FAILED: Could not process input for LandXML Grouped output. Reason: " & ex.Message)
                    err = True
                End Try

                'convert to CAiCE SRV and KCP output out format
                Try
                    If WindowsFormEnabled Then
                        frmMain.ToolStripProgressBar1.PerformStep()

                        frmMain.ToolStripStatusLabel1.Text = "Converting data to CAiCE SRV and CAiCE KCP format..."
                        frmMain.StatusStrip1.Refresh()
                    End If

                    ' Convert2CAiCE reports trouble by returning True instead of throwing, so both
                    ' the return value and the Catch below set err.
                    If Convert2CAiCE(ParamCAIOutput, ParamCAIKCPOutput, sw, ParamOutputCount, frmMain, WindowsFormEnabled) Then
                        'Error detected, return gracefully
                        err = True
                    End If
                Catch ex As Exception
                    sw.WriteLine(" FAILED: Could not process input for CAiCE SRV/KCP output. Reason: " & ex.Message)
                    err = True
                End Try

                'convert to GEOPAK INPUT out format
                Dim OutputSurfPoints As Boolean = True
                Dim OutputSurfChains As Boolean = True

                Try
                    If WindowsFormEnabled Then
                        frmMain.ToolStripProgressBar1.PerformStep()

                        frmMain.ToolStripStatusLabel1.Text = "Converting data to GEOPAK INP format..."
                        frmMain.StatusStrip1.Refresh()
                        OutputSurfPoints = frmMain.CheckBoxINPPoints.Checked
                        OutputSurfChains = frmMain.CheckBoxINPChains.Checked
                    End If

                    ' The two flags only decide whether the GEOPAK conversion runs at all and are
                    ' not passed on; in console mode both stay True, so it always runs.
                    If OutputSurfPoints = True Or OutputSurfChains = True Then
                        If Convert2GEOPAK(ParamGEOPAKOutput, sw, frmMain, WindowsFormEnabled) Then
                            'Error detected, return gracefully
                            err = True
                        End If
                    End If

                Catch ex As Exception
                    sw.WriteLine(" FAILED: Error processing input for GEOPAK output. Reason: " & ex.Message)
                    err = True
                End Try

            Catch ex As Exception
                sw.WriteLine(" FAILED: Error reading/initializing for conversion process. Reason: " & ex.Message) 'can't open it, something is wrong
                err = True
            End Try
            ' Written after the outer Try, so the end marker appears whether or not a stage
            ' failed.
            sw.WriteLine(ControlChars.Lf & "*** " & Now().ToString & " End processing ***" & ControlChars.Lf)
            sw.Close()
        End Using
        ' err collects failures from every stage, so one failed stage is enough to show the log
        ' warning instead of the finished message.
        If WindowsFormEnabled Then
            If err = True Then
                frmMain.ToolStripStatusLabel1.Text = "Check Conversion Log for error(s)."
            Else
                frmMain.ToolStripStatusLabel1.Text = "Finished Processing."
            End If
        Else
            If AttachedToConsole Then
                If err = True Then
                    Console.Write(ControlChars.Lf & "Check Conversion Log for error(s).")
                End If

                Console.WriteLine(ControlChars.Lf & "Finished Processing.")
                ' Writes the current directory followed by ">" with no line break, leaving the
                ' cursor after a prompt-like string.
                Console.Write(My.Computer.FileSystem.CurrentDirectory + ">")
            End If
        End If
    End Sub

End Module
