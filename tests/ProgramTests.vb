Imports MarineWeightSchedule.MarineWeightSchedule

''' <summary>Jobs 0 to 2: loading the plug-in, its licence and its about box.</summary>
Public Class ProgramTests

    <Fact>
    Public Sub ConsoleHost_LoadsThePlugIn_AboutShowsItsNameAndVersion_GBlockCommandsNeedALicence()
        Dim dir = IO.Path.GetDirectoryName(PlugInPath)
        ' Starts the console host under mono with the plug-in path. Each line written to its
        ' standard input becomes a command line.
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(dir, "RhinoHost.exe") & """ """ & PlugInPath & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim host = Process.Start(start)
        host.StandardInput.WriteLine("MWS_About")
        host.StandardInput.WriteLine("GBlock_GetList")
        ' Closing standard input ends the host's read loop, so ReadToEnd can return.
        host.StandardInput.Close()
        Dim output = host.StandardOutput.ReadToEnd()
        host.WaitForExit()
        Dim info = GetType(MarineWeightSchedulePlugIn).Assembly.GetName()
        Assert.Contains("Marine Weigth Schedule 1.x", output)
        ' The about text carries the plug-in assembly's name and version.
        Assert.Contains(info.Name & " " & info.Version.ToString(), output)
        Assert.Contains("GBlock_GetList: no valid licence", output)
        Assert.Contains("GBlock_GetList: Failure", output)
    End Sub

    <Fact>
    Public Sub LicensedCommand_WithoutLicence_FailsAndDoesNotRun()
        NewDoc()
        ' The leading dash runs the command in its scripted form, with prompts instead of dialogs.
        Dim output = Script("-GBlock_GetList")
        Assert.Contains("no valid licence", output)
        Assert.Contains("GBlock_GetList: Failure", output)
        ' The list header never appears, so the command body did not run after the licence check
        ' failed.
        Assert.DoesNotContain("GBlocks of the model", output)
    End Sub

    <Fact>
    Public Sub License_TakesEmailAndKey_TheServerRefusesThem()
        NewDoc()
        ' Email and key are typed on the command line. The server refuses them.
        Dim output = Script("-MWS_License someone@example.com ABCD-EFGH-1234")
        Assert.Contains("refused", output)
        Assert.Contains("MWS_License: Failure", output)
        ' The key is kept in the settings even though it was refused, and the licence stays
        ' invalid.
        Assert.Equal("ABCD-EFGH-1234", MarineWeightSchedulePlugIn.Instance.Settings_ProductKey)
        Assert.False(MarineWeightSchedulePlugIn.Instance.LicenseIsValid)
        Assert.Contains("GBlock_GetList: Failure", Script("GBlock_GetList"))
    End Sub
End Class
