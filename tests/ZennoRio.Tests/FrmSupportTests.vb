Imports System.Drawing
Imports System.IO

Public Class FrmSupportTests
    Private Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "ZennoRio.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Sub Run(fileName As String, arguments As String, Optional folder As String = Nothing, Optional output As StringWriter = Nothing)
        Dim start As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = output IsNot Nothing}
        If folder IsNot Nothing Then start.WorkingDirectory = folder
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(start)
            If output IsNot Nothing Then output.Write(p.StandardOutput.ReadToEnd())
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' The program, copied beside three pictures and two info files, lists the pictures by name with
    ''' bracket-free upper-case captions and shows each picked picture's info text; Exit ends it.
    ''' </summary>
    <Fact>
    Public Sub GalleryShowsThePicturesBesideTheProgramWithTheirInfoTexts()
        Dim folder = NewFolder()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        For Each file In {"ZennoRio.exe", "ZennoRio.GalleryProbe.exe"}.Concat(Directory.GetFiles(bin, "System.*.dll").Select(AddressOf Path.GetFileName))
            IO.File.Copy(Path.Combine(bin, file), Path.Combine(folder, file))
        Next
        For Each picture In {"2 Road (New).jpg", "10 Bridge.jpg", "Culvert.jpg"}
            Using bitmap As New Bitmap(64, 48)
                bitmap.Save(Path.Combine(folder, picture), Imaging.ImageFormat.Jpeg)
            End Using
        Next
        IO.File.WriteAllText(Path.Combine(folder, "2 ROAD (NEW).info"), "Road template." & vbLf & "Second line.")
        IO.File.WriteAllText(Path.Combine(folder, "10 BRIDGE.info"), "Bridge notes.")
        IO.File.WriteAllText(Path.Combine(folder, "notes.txt"), "not a picture")

        Dim output As New StringWriter
        Run("mono", "ZennoRio.GalleryProbe.exe", folder, output)

        Assert.Equal({"10 BRIDGE|0|Bridge notes.", "2 ROAD NEW|1|Road template. Second line.", "CULVERT|2|"},
                     output.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(vbCr(0))))
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' A stand-in "explorer.exe" first in PATH writes down what it is handed, so no address is opened.
    ''' </summary>
    <Fact>
    Public Sub MenuItemsHandTheirAddressOrTheInstallFolderToExplorer()
        Dim folder = NewFolder()
        Dim opened = Path.Combine(folder, "opened.txt")
        IO.File.WriteAllText(Path.Combine(folder, "explorer.exe"), "#!/bin/sh" & vbLf & "echo ""$*"" >> """ & opened & """" & vbLf)
        Run("chmod", "+x explorer.exe", folder)
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", folder & IO.Path.PathSeparator & searchPath)
        Try
            Using form As New ZennoRio.frmSupport
                form.Show()
                form.AASHTOWebsiteToolStripMenuItem.PerformClick()
                WaitForLines(opened, 1)
                ' Lower-cased, less "apps\staff" (a Windows path's backslashes would be taken as escapes here).
                form.ExePath = "/opt/C3D/Apps\Staff"
                form.ExploreFDOTC3DInstallDirectoryToolStripMenuItem.PerformClick()
                Assert.Equal({"http://www.transportation.org", "/opt/c3d/"}, WaitForLines(opened, 2))
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
            Directory.Delete(folder, True)
        End Try
    End Sub

    Private Shared Function WaitForLines(file As String, count As Integer) As String()
        For i = 1 To 100
            If IO.File.Exists(file) AndAlso IO.File.ReadAllLines(file).Length >= count Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Return IO.File.ReadAllLines(file)
    End Function

    <Fact>
    Public Sub ClickingThePictureSpeaksThroughTheVoice()
        Dim console As New StringWriter
        Dim standardOutput = System.Console.Out
        System.Console.SetOut(console)
        Try
            Using form As New ZennoRio.frmSupport
                form.Show()
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.PictureBox1, {EventArgs.Empty})
            End Using
        Finally
            System.Console.SetOut(standardOutput)
        End Try
        Assert.Equal("spvoice: Roadway Agency, - Production Support Office - CAD", console.ToString().Trim())
    End Sub
End Class
