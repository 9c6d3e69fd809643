' Serves as the program's entry point and picks either a command-line conversion or the
' interactive form. With arguments, Main attaches to the parent console and handles the help
' switch. It then sorts the arguments into a Z-value switch and up to three file paths, fills in
' default output paths beside the input file, deletes existing .srv and .inp outputs, and passes
' everything to ModConvert.Convert as a six-element array. With no arguments it shows
' frmLandXMLConvert modally. Errors go to the console when attaching succeeded and to message
' boxes otherwise, chosen by the shared AttachedToConsole flag.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports LandXMLNamespace.LandXML_1._2

Public Class LandXMLConvert
    ''' <summary>
    ''' Passed to ModConvert.Convert. Nothing in Main assigns this shared field; the form path
    ''' declares its own local of the same name.
    ''' </summary>
    Public Shared frmMain As frmLandXMLConvert

    ''' <summary>
    ''' Z value used when a Z switch has no number after it. It is already in four-decimal form, so
    ''' the F4 reformatting later leaves it unchanged.
    ''' </summary>
    Public Const Default_Z = "-99999.9900"
    ''' <summary>
    ''' Zero in the same four-decimal text format as Default_Z.
    ''' </summary>
    Public Const Default_Zero = "0.0000"

    ' <summary>
    ' Attaches the calling process to the console of the specified process
    ' </summary>
    ' <param name="dwProcessId">PID of the process whose console is to be used or ATTACH_PARENT_PROCESS to use parent's console</param>
    ' <returns>true if success</returns>
    Declare Function AttachConsole Lib "kernel32.dll" (ByVal dwProcessId As Integer) As Boolean

    ' <summary>
    ' Detaches the calling process from its console
    ' </summary>
    ' <returns>true if success</returns>
    Declare Function FreeConsole Lib "kernel32.dll" () As Boolean

    ''' <summary>
    ''' Cleared before a command-line conversion and passed to ModConvert.Convert along with the
    ''' console flag.
    ''' </summary>
    Public Shared WindowsFormEnabled As Boolean = True
    ''' <summary>
    ''' Set only when arguments are present and AttachConsole succeeds. Every error branch checks it
    ''' to choose console output over a message box.
    ''' </summary>
    Public Shared AttachedToConsole As Boolean = False
    ' Begin subroutine Main.
    Public Shared Sub Main(ByVal CmdArgs() As String)
        ' Add command-line argument declaration and call to main program.

        If CmdArgs.Length > 0 Then
            Dim p As Process = System.Diagnostics.Process.GetCurrentProcess
            ' Minus one asks AttachConsole for the parent process's console, as described in its
            ' declaration comment.
            AttachedToConsole = AttachConsole(-1)

            Dim thisFile, CAiCEFile, GEOPAKFile_INP, GEOPAKFile_KCP, zSwitch As String
            ' Five positional slots, filled in order with the non-switch arguments. Only slots 0
            ' to 2 are read later.
            Dim Arguments() As String = {"", "", "", "", ""}
            Dim ArgIndex As Integer = 0
            Try
                ' Help is recognised only in the first argument; /H matches in either case through
                ' ToLower, but -? and /? must match exactly.
                If CmdArgs(0) = "/?" Or CmdArgs(0) = "-?" Or CmdArgs(0).ToLower = "/h" Then
                    Dim msg = vbLf & vbLf & "Usage: " & My.Application.Info.AssemblyName & " " & "[Z-Option] input [output.srv] [output.inp] [output.kcp]" & vbLf &
                        vbLf & "    1) The output file names are optional." & vbLf &
                        "    2) Output files names, if not specified are created from the input file name and the appropriate output type." & vbLf &
                        "    3) A log file is created using the input file name + ""_log.txt"" and the first output file path (if supplied)." & vbLf &
                        vbLf & "PELTELIN Electronic Field Book (SOLVETRA) LandXML data conversion support utility." & vbLf &
                        "Copyright (C) Contoso Transit Authority. All rights reserved." & vbLf &
                        vbLf & My.Application.Info.AssemblyName & ".exe -" & vbLf &
                        vbLf & "    Converts LandXML data output from SOLVETRA to CAiCE and GEOPAK input data." & vbLf &
                        "    Executing without parameters, invokes the forms version of the utility." & vbLf &
                        "    Output paths are based on input file path, if not specified." & vbLf &
                        vbLf & My.Application.Info.AssemblyName & ".exe /?" & vbLf & My.Application.Info.AssemblyName & ".exe [<LandXML>.xml]" & vbLf & My.Application.Info.AssemblyName & ".exe /Z[-99999.9900] [<LandXML>.xml] [<CAiCE>.srv] [<CAiCE>.kcp] [<GEOPOAK>.inp]" & vbLf &
                        vbLf & "    - OPTIONS -" & vbLf &
                        vbLf & "/?" & vbLf &
                        "    Displays usage information. Also displays with -? or /h." & vbLf &
                        vbLf & "/Z[double]" & vbLf &
                        "    Supplies missing Z value for CAiCE output. If a value is not supplied, ""-99999.9900"" is assumed." & vbLf &
                        "    Works the same with -Z[double] or lowercase z for either." & vbLf &
                        vbLf & "Informational, warnings and error messages are written to a log." & vbLf &
                        "The log file specification is based on output file path and input file name." & vbLf &
                        "Look for <LandXML>_log.txt in the first output file folder." & vbLf
                    If AttachedToConsole Then
                        Console.WriteLine(msg)
                        ' Ends the console output with the current directory and ">", so the
                        ' window finishes on a prompt-style line.
                        Console.Write(My.Computer.FileSystem.CurrentDirectory & ">")
                        FreeConsole()
                    Else
                        MessageBox.Show(msg, My.Application.Info.Title + " - Usage", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Return
                End If
            Catch ex As Exception
                If AttachedToConsole Then
                    Console.WriteLine("Error converting data. Reason: " & ex.Message)
                Else
                    MessageBox.Show("Error converting data. Reason: " & ex.Message, My.Application.Info.Title + " - Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return
            End Try

            ' From here on the run is a command-line conversion, and this flag is handed to
            ' Convert.
            WindowsFormEnabled = False

            ' Resetting to Nothing lets the later Is Nothing checks tell which output paths still
            ' need defaults.
            thisFile = Nothing
            CAiCEFile = Nothing
            GEOPAKFile_INP = Nothing
            GEOPAKFile_KCP = Nothing
            zSwitch = ""
            ArgIndex = 0

            'First pass is to determine input file/output content selection
            If CmdArgs.Length > 0 Then
                ' Only the first two characters of each argument are compared. Any argument
                ' starting with -z or /z, in either case, is the Z switch and does not take a file
                ' slot. If several Z switches are given, the last one wins.
                If Left(CmdArgs(0).ToLower, 2) <> "-z" And Left(CmdArgs(0).ToLower, 2) <> "/z" Then
                    ' A non-switch argument takes the next free slot, so switches may appear
                    ' anywhere. For example, "in.xml /z out.srv" gives slot 0 = in.xml and slot 1
                    ' = out.srv.
                    Arguments(0) = CmdArgs(0)
                    ArgIndex += 1
                Else
                    If CmdArgs(0).Length > 2 Then
                        zSwitch = CmdArgs(0).Substring(2)
                    Else
                        zSwitch = Default_Z
                    End If
                End If
            End If
            ' The same test is repeated for the second through fifth arguments. Anything beyond
            ' the fifth argument is ignored.
            If CmdArgs.Length > 1 Then
                If Left(CmdArgs(1).ToLower, 2) <> "-z" And Left(CmdArgs(1).ToLower, 2) <> "/z" Then
                    Arguments(ArgIndex) = CmdArgs(1)
                    ArgIndex += 1
                Else
                    If CmdArgs(1).Length > 2 Then
                        zSwitch = CmdArgs(1).Substring(2)
                    Else
                        zSwitch = Default_Z
                    End If
                End If
            End If
            If CmdArgs.Length > 2 Then
                If Left(CmdArgs(2).ToLower, 2) <> "-z" And Left(CmdArgs(2).ToLower, 2) <> "/z" Then
                    Arguments(ArgIndex) = CmdArgs(2)
                    ArgIndex += 1
                Else
                    If CmdArgs(2).Length > 2 Then
                        zSwitch = CmdArgs(2).Substring(2)
                    Else
                        zSwitch = Default_Z
                    End If
                End If
            End If
            If CmdArgs.Length > 3 Then
                If Left(CmdArgs(3).ToLower, 2) <> "-z" And Left(CmdArgs(3).ToLower, 2) <> "/z" Then
                    Arguments(ArgIndex) = CmdArgs(3)
                    ArgIndex += 1
                Else
                    If CmdArgs(3).Length > 2 Then
                        zSwitch = CmdArgs(3).Substring(2)
                    Else
                        zSwitch = Default_Z
                    End If
                End If
            End If
            If CmdArgs.Length > 4 Then
                If Left(CmdArgs(4).ToLower, 2) <> "-z" And Left(CmdArgs(4).ToLower, 2) <> "/z" Then
                    Arguments(ArgIndex) = CmdArgs(4)
                    ArgIndex += 1
                Else
                    If CmdArgs(4).Length > 2 Then
                        zSwitch = CmdArgs(4).Substring(2)
                    Else
                        zSwitch = Default_Z
                    End If
                End If
            End If
            ' GetFullPath resolves a relative path against the current directory. A blank slot
            ' leaves the variable as Nothing.
            If Arguments(0).Trim <> "" Then
                thisFile = System.IO.Path.GetFullPath(Arguments(0))
            End If

            ' The second slot becomes the .srv path and the third the .inp path. The third is read
            ' only when the second is present, which follows from slots being filled in order.
            If Arguments(1).Trim <> "" Then
                CAiCEFile = System.IO.Path.GetFullPath(Arguments(1))
                If Arguments(2).Trim <> "" Then
                    GEOPAKFile_INP = System.IO.Path.GetFullPath(Arguments(2))
                End If
            End If

            Try
                zSwitch = Trim(zSwitch)
                If zSwitch <> "" Then
                    ' Normalises the number to four decimals, e.g. "/Z12.5" gives "12.5" and then
                    ' "12.5000". CDbl follows the current culture. A non-numeric value such as
                    ' "/Zabc" throws and ends the run.
                    zSwitch = CDbl(zSwitch).ToString("F4")
                End If
            Catch exZswitch As Exception
                If AttachedToConsole Then
                    Console.WriteLine("Invalid Z value, """ & zSwitch & """. Must be valid double or nothing.")
                Else
                    MessageBox.Show("Invalid Z value, """ & zSwitch & """. Must be valid double or nothing.", My.Application.Info.Title + " - Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                Exit Sub
            End Try

            Try

                ' A missing or nonexistent input raises FileNotFoundException, which the Catch
                ' below reports through the same console-or-message path.
                If thisFile Is Nothing Then
                    Throw New System.IO.FileNotFoundException("Missing input file")
                End If
                Dim fi As New System.IO.FileInfo(thisFile)
                If fi.Exists Then
                    If CAiCEFile Is Nothing Then
                        ' Each default output sits beside the input and takes its base name. For
                        ' example, C:\d\a.xml gives C:\d\a.srv, C:\d\a.kcp and C:\d\a.inp.
                        CAiCEFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(thisFile), System.IO.Path.GetFileNameWithoutExtension(thisFile) & ".srv")
                    End If
                    If GEOPAKFile_KCP Is Nothing Then
                        GEOPAKFile_KCP = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(thisFile), System.IO.Path.GetFileNameWithoutExtension(thisFile) & ".kcp")
                    End If
                    If GEOPAKFile_INP Is Nothing Then
                        GEOPAKFile_INP = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(thisFile), System.IO.Path.GetFileNameWithoutExtension(thisFile) & ".inp")
                    End If

                    ' The log goes in the .srv file's folder but is named after the input. For
                    ' example, input C:\d\a.xml with output D:\o\b.srv gives D:\o\a_log.txt.
                    Dim logFile As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CAiCEFile), System.IO.Path.GetFileNameWithoutExtension(thisFile) & "_log.txt")

                    ' Positional contract with ModConvert.Convert: input, .srv, .kcp, .inp, log,
                    ' then the Z text, which stays empty when no switch was given.
                    Dim CallArg() As String = {thisFile, CAiCEFile, GEOPAKFile_KCP, GEOPAKFile_INP, logFile, zSwitch}

                    Dim ofi As System.IO.FileInfo

                    ' An existing .srv file is deleted before conversion. If the delete fails, the
                    ' run stops with a message and nothing is converted.
                    ofi = New System.IO.FileInfo(CAiCEFile)
                    If ofi.Exists Then
                        Try
                            ofi.Delete()
                        Catch exdel As Exception
                            If AttachedToConsole Then
                                Console.WriteLine("Error overwriting output file. " & exdel.Message)
                            Else
                                MessageBox.Show("Error overwriting output file. " & exdel.Message, My.Application.Info.Title + " - Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                            Exit Sub
                        End Try
                    End If

                    ' An existing .inp file is removed the same way, and the run aborts if that
                    ' fails.
                    ofi = New System.IO.FileInfo(GEOPAKFile_INP)
                    If ofi.Exists Then
                        Try
                            ofi.Delete()
                        Catch exdel As Exception
                            If AttachedToConsole Then
                                Console.WriteLine("Error overwriting output file. " & exdel.Message)
                            Else
                                MessageBox.Show("Error overwriting output file. " & exdel.Message, My.Application.Info.Title + " - Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                            Exit Sub
                        End Try
                    End If

                    'Perform main task
                    ModConvert.Convert(CallArg, LandXMLNamespace.GroupBy.Feature, frmMain, WindowsFormEnabled, AttachedToConsole)
                    ' Leaves Main directly once Convert returns, without reaching the closing
                    ' console check.
                    Exit Sub
                Else
                    Throw New System.IO.FileNotFoundException("Missing input file")
                End If
            Catch ex As Exception
                If AttachedToConsole Then
                    Console.WriteLine("Error converting data. Reason: " & ex.Message)
                    Console.Write(My.Computer.FileSystem.CurrentDirectory & ">")
                Else
                    MessageBox.Show("Error converting data. Reason: " & ex.Message, My.Application.Info.Title + " - Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try
        Else
            'if no command-line arguments, instantiate form and get started.
            Try
                ' Only reached with no arguments, so AttachConsole was never called and any error
                ' here goes to a message box.
                Application.EnableVisualStyles()
                Dim frmMain As frmLandXMLConvert = New frmLandXMLConvert()
                ' ShowDialog blocks until the form closes, after which Main falls through to the
                ' final console check and ends.
                frmMain.ShowDialog()
            Catch ex As Exception
                If AttachedToConsole Then
                    Console.WriteLine("Error converting data. Reason: " & ex.Message)
                    Console.Write(My.Computer.FileSystem.CurrentDirectory & ">")
                Else
                    MessageBox.Show("Error converting data. Reason: " & ex.Message, My.Application.Info.Title + " - Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try
        End If
        ' Detaches from the parent console only on paths that reach the end of Main.
        If AttachedToConsole Then
            FreeConsole()
        End If
    End Sub

    ' End subroutine Main.
End Class
