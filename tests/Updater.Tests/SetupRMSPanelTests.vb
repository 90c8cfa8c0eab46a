''' <summary>
''' Drives the wizard's setup step on the shared machine from RmsMachine and checks registry hooks,
''' copied files, info text, message boxes and the log. Most tests open a fresh wizard through
''' OpenWizard, which resets the machine first. They then tick options and click buttons through
''' Click, so message boxes get answered, and read controls by name. The tests run one at a time
''' because they share the registry, the working folder and the log file.
''' </summary>
Public Class SetupRMSPanelTests
    ''' <summary>
    ''' The info box is where a run writes its results and errors, as the asserts below read them.
    ''' </summary>
    Private Shared Function Info(ByVal wizard As Form) As String
        Return Find(Of TextBox)(wizard, "SetupInfoTxtBox").Text
    End Function

    Private Shared Function RmsFile(ByVal folder As String, ByVal name As String) As Boolean
        Return File.Exists(Path.Combine(StoreOperations, folder, name))
    End Function

    <Fact>
    Public Sub Main_OpensTheWizardOnTheSetupStep()
        ' Main opens the wizard itself, so only the machine is reset here rather than going
        ' through OpenWizard.
        Reset()
        Dim Seen As String = Nothing
        ' Main blocks in Application.Run until the wizard closes, so this timer ticks inside that
        ' message loop, reads the step and closes the window to let Main return.
        Using Closer As New Timer With {.Interval = 100}
            AddHandler Closer.Tick,
                Sub()
                    Dim Wizard = Application.OpenForms.OfType(Of StepPanels.WizardForm).FirstOrDefault
                    If Wizard Is Nothing Then Return
                    Closer.Stop()
                    ' Joins the header, the button text and the ticked options sorted by text, so
                    ' one compare checks the opening state, where all five options start ticked.
                    Seen = String.Join("|", Find(Of Label)(Wizard, "SetupHeaderLbl").Text, Find(Of Button)(Wizard, "StartRetrySetupBtn").Text,
                                       String.Join(",", Find(Of GroupBox)(Wizard, "OptionsGB").Controls.OfType(Of CheckBox).
                                                   Where(Function(b) b.Checked).Select(Function(b) b.Text).OrderBy(Function(t) t)))
                    Wizard.Close()
                End Sub
            Closer.Start()
            modUpdater.Main({InstallFolder})
        End Using
        Assert.Equal("Setting up DalsafenRMS|Start|Add Hooks,Add Receipts,Add Reports,Add Status,Register RMS", Seen)
        ' The first argument becomes the install folder instead of the startup folder.
        Assert.Equal(InstallFolder, modUpdater.Program.InstallDirectory)
    End Sub

    <Fact>
    Public Sub Start_WithNothingTicked_SaysSoAndRunsNothing()
        Using Wizard = OpenWizard()
            ' Passing no names unticks every option.
            Tick(Wizard)
            Assert.Equal({"Nothing selected."}, Click(Wizard, "StartRetrySetupBtn", "OK"))
            Assert.Equal("", Info(Wizard))
            Assert.Empty(HookNames)
            ' The refusal comes before anything runs: there are no hooks and no info text, and
            ' because Reset deleted the log, no log file either.
            Assert.False(File.Exists(xCore.Logger.LogFile))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterRMS_UnregistersThenRegistersWithRegAsm()
        Using Wizard = OpenWizard()
            Tick(Wizard, "RegisterRMSCB")
            ' An empty list means no message box came up.
            Assert.Empty(Click(Wizard, "StartRetrySetupBtn"))
            Assert.Contains("Types unregistered successfully" & vbNewLine & "Types registered in: " & InstallFolder, Info(Wizard))
            Assert.True(File.Exists(Path.Combine(InstallFolder, "DalsafenRMS.tlb")))
            ' Logger prefixes each line with the caller's name, so these lines come from
            ' RegisterRMS itself.
            Dim Log = File.ReadAllText(xCore.Logger.LogFile)
            Assert.Contains("RegisterRMS: Enter", Log)
            Assert.Contains("RegisterRMS: Exit", Log)
        End Using
    End Sub

    <Fact>
    Public Sub AddHooks_AddsEachHookOnce()
        Using Wizard = OpenWizard()
            Tick(Wizard, "HooksCB")
            Assert.Empty(Click(Wizard, "StartRetrySetupBtn"))
            ' The four hooks are written as subkeys 000 to 003, and Count holds the total as a
            ' string.
            Assert.Equal({"000", "001", "002", "003"}, HookNames)
            Assert.Equal("4", Registry.LocalMachine.OpenSubKey(HooksKey).GetValue("Count"))
            Dim Hook = Registry.LocalMachine.OpenSubKey(HooksKey & "\001")
            Assert.Equal({"15", "DalsafenRMS.Payment", "1"}, {Hook.GetValue("HookType"), Hook.GetValue("ObjectName"), Hook.GetValue("Parameter")})

            ' A second run finds the hooks already present and adds neither subkeys nor count.
            Click(Wizard, "StartRetrySetupBtn")
            Assert.Contains("Hook for DalsafenRMS.StartPos already added", Info(Wizard))
            Assert.Equal(4, HookNames.Length)
            Assert.Equal("4", Registry.LocalMachine.OpenSubKey(HooksKey).GetValue("Count"))
        End Using
    End Sub

    <Fact>
    Public Sub AddHooks_NamesTheNewSubkeyFromAnExistingCount()
        Using Wizard = OpenWizard()
            ' Count is 4 with no subkeys under it, so numbering follows Count: the first new hook
            ' goes to 004, and Count rises from 4 to 8.
            Registry.LocalMachine.OpenSubKey(HooksKey, True).SetValue("Count", "4")
            Tick(Wizard, "HooksCB")
            Click(Wizard, "StartRetrySetupBtn")
            Assert.Equal("DalsafenRMS.Receipt", Registry.LocalMachine.OpenSubKey(HooksKey & "\004").GetValue("ObjectName"))
            Assert.Equal("8", Registry.LocalMachine.OpenSubKey(HooksKey).GetValue("Count"))
        End Using
    End Sub

    <Fact>
    Public Sub AddFiles_CopiesReportsStatusAndReceipts_AndCompletes()
        Using Wizard = OpenWizard()
            Tick(Wizard, "ReportsCB", "StatusCB", "ReceiptsCB")
            Click(Wizard, "StartRetrySetupBtn")
            Assert.True(RmsFile("Reports", "Custom - Belvilix Token Report.qrp"))
            Assert.True(RmsFile("Reports", "Custom - Belvilix Transaction Report.qrp"))
            Assert.True(RmsFile("HTML", "Belvilix Status Update.htm"))
            For Each Receipt In {"receipt_cashback.xml", "receipt_Ewic.xml", "receipt_FSA.xml", "Receipt_TipAndCardRemainingBalance.xml"}
                Assert.True(RmsFile("ReceiptTemplates", Receipt), Receipt)
            Next
            Dim Bar = Find(Of ProgressBar)(Wizard, "SetupProgressBar")
            Assert.Equal("Setup Complete", Find(Of Label)(Wizard, "SetupProgressLbl").Text)
            ' On success the bar ends at its maximum and the start button becomes Retry.
            Assert.Equal(Bar.Maximum, Bar.Value)
            Assert.Equal("Retry", Find(Of Button)(Wizard, "StartRetrySetupBtn").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FailingStep_StopsTheRun()
        Using Wizard = OpenWizard()
            ' Nothing is ticked here, so the default options all run, and the status step fails
            ' because its source file is gone.
            File.Delete(Path.Combine(InstallFolder, "Status", "Belvilix Status Update.htm"))
            Click(Wizard, "StartRetrySetupBtn", "OK", "OK")
            Assert.Contains("Setup Failed: Could not find file", Info(Wizard))
            Assert.Equal("Setup Failed", Find(Of Label)(Wizard, "SetupProgressLbl").Text)
            ' A failed run sets the bar back to 0.
            Assert.Equal(0, Find(Of ProgressBar)(Wizard, "SetupProgressBar").Value)
            Assert.Equal("Retry", Find(Of Button)(Wizard, "StartRetrySetupBtn").Text)
            ' One report is copied but one receipt template is not, which shows that the run stops
            ' at the failing step, after reports and before receipts.
            Assert.True(RmsFile("Reports", "Custom - Belvilix Transaction Report.qrp"))
            Assert.False(RmsFile("ReceiptTemplates", "receipt_FSA.xml"))
            ' Next stays refused after a failed run, and the wizard remains open.
            Assert.Equal({"Setup is not complete."}, Click(Wizard, "NextBtn", "OK"))
            Assert.True(Wizard.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub MissingHooksKey_FailsTheRunAndLogsTheException()
        Using Wizard = OpenWizard()
            Registry.LocalMachine.DeleteSubKeyTree(HooksKey)
            Tick(Wizard, "HooksCB", "ReportsCB")
            Assert.Equal(1, Click(Wizard, "StartRetrySetupBtn", "OK").Count)
            Assert.Contains("Error: Could not add hook for DalsafenRMS.Receipt" & vbNewLine & "Setup Failed: ", Info(Wizard))
            ' Hooks run before reports, so the failed hook leaves the reports uncopied.
            Assert.False(RmsFile("Reports", "Custom - Belvilix Token Report.qrp"))
            Assert.Contains("Exception", File.ReadAllText(xCore.Logger.LogFile))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterRMS_WhenRegAsmFails()
        Using Wizard = OpenWizard()
            ' Without the library, RegAsm can neither unregister nor register.
            File.Delete(Path.Combine(InstallFolder, "DalsafenRMS.dll"))
            Tick(Wizard, "RegisterRMSCB", "StatusCB")
            ' Declining to continue leaves registering out and fails the run.
            Assert.Equal({"Unable to unregister" & vbNewLine & "Continue?", "Unable to unregister"}, Click(Wizard, "StartRetrySetupBtn", "No", "OK"))
            ' Answering No ends the run before any register attempt.
            Assert.DoesNotContain("Unable to register.", Info(Wizard))
            Assert.Contains("Setup Failed: Unable to unregister", Info(Wizard))

            ' Answering Yes goes on to register, which fails and raises two boxes with the same
            ' text.
            Assert.Equal({"Unable to unregister" & vbNewLine & "Continue?", "Unable to register.", "Unable to register."}, Click(Wizard, "StartRetrySetupBtn", "Yes", "OK", "OK"))
            Assert.Contains("Error: Unable to register." & vbNewLine & "Error: Unable to register" & vbNewLine & "Setup Failed: Unable to register.", Info(Wizard))
            Assert.Equal("Setup Failed", Find(Of Label)(Wizard, "SetupProgressLbl").Text)
            ' The status file, though ticked, is never copied because the failure ends the run.
            Assert.False(RmsFile("HTML", "Belvilix Status Update.htm"))

            ' A RegAsm that cannot be started fails the run.
            Dim RegAsm = Path.Combine(Folder, "C:", "Windows", "Microsoft.NET", "Framework", "v4.0.30319", "RegAsm")
            File.Delete(RegAsm)
            Try
                Assert.Equal(1, Click(Wizard, "StartRetrySetupBtn", "OK").Count)
                Assert.Contains("Setup Failed: ", Info(Wizard))
            Finally
                ' This goes in Finally because Reset does not bring RegAsm back, and later tests
                ' need it even if an assert above fails.
                File.Copy(Path.Combine(Stubs, "RegAsm"), RegAsm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Wizard_BackNextAndSkipFollowTheStep()
        Using Wizard = OpenWizard()
            Assert.Equal({"You cannot go back at this stage."}, Click(Wizard, "BackBtn", "OK"))
            Assert.Equal({"Setup is not complete."}, Click(Wizard, "NextBtn", "OK"))
            Assert.True(Wizard.Visible)

            Dim DuringRun As New List(Of Boolean)
            ' Records whether Back and Skip are enabled at each progress label change, so their
            ' state during the run can be checked after Click returns.
            AddHandler Find(Of Label)(Wizard, "SetupProgressLbl").TextChanged,
                Sub() DuringRun.AddRange({Find(Of Button)(Wizard, "BackBtn").Enabled, Find(Of Button)(Wizard, "SkipBtn").Enabled})
            Tick(Wizard, "StatusCB")
            Click(Wizard, "StartRetrySetupBtn")
            Assert.Equal({False, False, False, False}, DuringRun.Take(4))
            Assert.False(Find(Of Button)(Wizard, "SkipBtn").Enabled)
            ' After a complete run, Next moves past the only step, which closes the wizard.
            Click(Wizard, "NextBtn")
            Assert.False(Wizard.Visible)
        End Using
        Using Wizard = OpenWizard()
            ' Skip on a fresh wizard also moves past the only step and closes it.
            Click(Wizard, "SkipBtn")
            Assert.False(Wizard.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ProcessStart_EndsAProgramPastItsTimeout()
        Dim Watch = Stopwatch.StartNew
        ' With a 500 ms timeout Process_Start kills sleep and returns its empty output, and the
        ' 10000 ms bound shows it did not wait the full 30 seconds.
        Assert.Equal("", xCore.xIO.Process_Start("sleep", "30", Folder, 500, False))
        Assert.InRange(Watch.ElapsedMilliseconds, 0, 10000)
    End Sub
End Class
