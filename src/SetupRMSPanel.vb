' Runs a setup step that, on a button click, performs up to five optional install tasks chosen by
' checkboxes: registering a DLL through RegAsm, writing hook entries under HKLM, and copying
' report, status page and receipt template files into folders under Program Files. Start counts
' the checked boxes, locks the controls, runs the checked tasks one after another and unlocks the
' controls whether they succeed or fail. Each task writes to the info text box and advances the
' shared progress bar through UpdateSetupProgress, whose scaling depends on Selected, so Selected
' is set before any task runs. Each task logs and rethrows its error, so Start reports a single
' failure and skips the remaining tasks; only a full run sets SetupComplete, which enables Next.
Imports System.Threading
Imports xCore

Public Class SetupRMSPanel
    Inherits StepPanels.StepPanel

    Public Sub New()
        MyBase.New

        'This call is required by the Windows Form Designer. 
        InitializeComponent()
        ' The header text holds a {PROGRAM} placeholder that is swapped for the program's friendly
        ' name.
        SetupHeaderLbl.Text = SetupHeaderLbl.Text.Replace("{PROGRAM}", modUpdater.Program.FriendlyName)
        DisableBackReason = "You cannot go back at this stage."
        DisableNextReason = "Setup is not complete."
    End Sub

    ''' <summary>
    ''' Set only after every checked task finishes without an exception, and read by
    ''' DisableNextButton.
    ''' </summary>
    Private SetupComplete As Boolean = False

    ''' <summary>
    ''' Numerator of the progress scale factor and the basis of the bar maximum (4 * 100 = 400); it
    ''' is not the number of checkboxes, which is five.
    ''' </summary>
    Private Selections As Integer = 4
    Private Selected As Integer      'Number of True selctions from Me.OptionsGB.Controls

    ''' <summary>
    ''' Resets the panel each time the step is shown: it clears the log, empties the bar and unlocks
    ''' the controls so the user can pick tasks before pressing Start.
    ''' </summary>
    Public Overrides Function Setup() As Boolean
        SkipNext = 0

        'Prepare startup
        SetupProgressBar.Maximum = Selections * 100
        SetupInfoTxtBox.Text = ""
        SetupProgressBar.Value = 0
        PostStart()
        Return True
    End Function

    Public Overrides Sub CleanUp()

    End Sub

    ''' <summary>
    ''' Runs on the UI thread from the button click, so the UI stays responsive only through the
    ''' DoEvents call in UpdateSetupProgress.
    ''' </summary>
    Private Sub Start()

        'How many are selected
        Selected = 0
        If RegisterRMSCB.Checked Then Selected += 1
        If HooksCB.Checked Then Selected += 1
        If StatusCB.Checked Then Selected += 1
        If ReportsCB.Checked Then Selected += 1
        If ReceiptsCB.Checked Then Selected += 1

        ' With nothing checked, it returns before locking anything, which also keeps
        ' UpdateSetupProgress from dividing by zero.
        If Selected = 0 Then
            MessageBox.Show("Nothing selected.", "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If


        'Disable all controls
        PreStart()

        ' Any task that throws ends the block at once, so later tasks are skipped and
        ' SetupComplete stays False.
        Try
            If RegisterRMSCB.Checked Then RegisterRMS(modUpdater.Program.InstallDirectory)
            If HooksCB.Checked Then AddRmsHooks()
            If ReportsCB.Checked Then AddRmsReports(modUpdater.Program.InstallDirectory)
            If StatusCB.Checked Then AddRmsStatus(modUpdater.Program.InstallDirectory)
            If ReceiptsCB.Checked Then AddRmsRecieptTemplates(modUpdater.Program.InstallDirectory)




            'Complete
            UpdateSetupProgress(SetupProgressBar.Maximum + 1, "Setup Complete")
            ' Passing Maximum + 1 clamps the bar to full however much progress the tasks actually
            ' added.
            SetupComplete = True
            StartRetrySetupBtn.Text = "Retry"
            PostStart()
            ' Set after PostStart, which turns skipping back on, so a completed setup can no
            ' longer be skipped.
            AllowSkip = False

        Catch ex As Exception
            ' Shows the inner exception's message when there is one, so the underlying cause is
            ' reported rather than the wrapper.
            AddSetupInfo("Setup Failed: " & If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message))
            ' A value below Minimum makes UpdateSetupProgress reset the bar to empty.
            UpdateSetupProgress(SetupProgressBar.Minimum - 1, "Setup Failed")
            StartRetrySetupBtn.Text = "Retry"
            SetupInfoTxtBox.AppendText("-" & vbNewLine)
            PostStart()
        End Try
    End Sub

    ''' <summary>
    ''' Reverses PreStart; called after both success and failure so the user can change the
    ''' selection and retry.
    ''' </summary>
    Private Sub PostStart()
        StartRetrySetupBtn.Enabled = True
        AllowSkip = True
        AllowBack = True
        For Each xControl As Control In OptionsGB.Controls
            xControl.Enabled = True
        Next
    End Sub

    Private Sub PreStart()
        StartRetrySetupBtn.Enabled = False
        AllowSkip = False
        AllowBack = False
        For Each xControl As Control In OptionsGB.Controls
            xControl.Enabled = False
        Next
    End Sub

    ''' <summary>
    ''' Unregisters the DLL in Location and then registers it again with /Codebase and /tlb, judging
    ''' each step by searching the RegAsm output text for its success phrase.
    ''' </summary>
    Private Sub RegisterRMS(ByVal Location As String)
        Try
            Logger.Log("Enter")


            UpdateSetupProgress(33, "Unregistering...")
            Dim ReturnValue As String = xIO.Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm",
                                                          "/nologo /u /verbose               ""DalsafenRMS.dll""", Location, 30000, False)
            Thread.Sleep(250)
            ' A failed unregister only warns: the user may continue to the register step, and
            ' answering No aborts the whole setup.
            If ReturnValue.Contains("Types un-registered successfully") = True Then
                AddSetupInfo("Types unregistered successfully")
            Else
                AddSetupInfo("Error: Unable to unregister")
                If MessageBox.Show("Unable to unregister" & vbNewLine & "Continue?", "Updater", MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Error) _
                    = DialogResult.No Then
                    Throw New Exception("Unable to unregister")
                End If
            End If

            ' Each task feeds about 100 raw units into the bar (here three steps of 33) so that
            ' every selected task gets an equal share of the 400 maximum.
            UpdateSetupProgress(33, "Registering...")
            Dim ReturnValueReg As String = xIO.Process_Start("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm",
                                                             "/nologo /Codebase /tlb /verbose  ""DalsafenRMS.dll""", Location, 30000, False)
            Thread.Sleep(250)
            If ReturnValueReg.Contains("Types registered successfully") = True Then
                AddSetupInfo("Types registered in: " & Location)
                UpdateSetupProgress(33, "Types registered successfully")
            Else
                MessageBox.Show("Unable to register.", "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
                AddSetupInfo("Error: Unable to register.")
                UpdateSetupProgress(33, "Error: Unable to register.")
                Throw New Exception("Unable to register.")
            End If
            Thread.Sleep(250)

        Catch ex As Exception
            Logger.LogException(ex, "")
            AddSetupInfo("Error: Unable to register")
            ' Adding 0 leaves the bar where it is and only blanks the label.
            UpdateSetupProgress(0, " ")
            Throw
        Finally
            Logger.Log("Exit")
        End Try

    End Sub

    ''' <summary>
    ''' Adds four hooks, each worth 25 raw progress units; AddRmsHook returns early without error if
    ''' a hook with the same object name already exists.
    ''' </summary>
    Private Sub AddRmsHooks()
        'DalsafenRMS.Receipt
        UpdateSetupProgress(25, "Adding DalsafenRMS.Receipt...")
        AddRmsHook("1", "DalsafenRMS.Receipt", "1")
        'DalsafenRMS.Payment
        UpdateSetupProgress(25, "Adding DalsafenRMS.Payment...")
        AddRmsHook("15", "DalsafenRMS.Payment", "1")
        'DalsafenRMS.InitializeTransaction
        UpdateSetupProgress(25, "Adding DalsafenRMS.InitializeTransaction...")
        AddRmsHook("6", "DalsafenRMS.InitializeTransaction", "1")
        'DalsafenRMS.StartPOS
        UpdateSetupProgress(25, "Adding DalsafenRMS.StartPOS...")
        AddRmsHook("7", "DalsafenRMS.StartPos", "1")
    End Sub

    ''' <summary>
    ''' Appends one hook entry under the 32-bit view of the Hooks key, with its type, object name
    ''' and parameter, unless a subkey already holds the same ObjectName.
    ''' </summary>
    Private Sub AddRmsHook(ByVal hookType As String, ByVal objectName As String, ByVal parameter As String)
        Try
            Logger.Log("Enter")

            ' On a 64-bit OS the path goes through Wow6432Node, where 32-bit programs' HKLM keys
            ' live.
            Dim HookLocation As String = F("SOFTWARE\{0}Microsoft\Retail Management System\Store Operations\Hooks",
                                           If(Environment.Is64BitOperatingSystem, "Wow6432Node\", ""))
            Dim HookCount As Integer
            'Check for installed Hooks
            Using HooksKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HookLocation, True)
                For Each SubKeyName As String In HooksKey.GetSubKeyNames
                    Using HookKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HookLocation & "\" & SubKeyName)
                        ' A duplicate is detected by ObjectName alone; hookType and parameter are
                        ' not compared.
                        If HookKey.GetValue("ObjectName").Equals(objectName) Then
                            AddSetupInfo("Hook for " & objectName & " already added")
                            ' Exit Sub inside Using and Try still disposes the keys and runs the
                            ' Finally log line.
                            Exit Sub
                        End If
                    End Using
                Next
            End Using

            'Hook is not installed - add it
            With Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HookLocation, True)
                ' Count holds the number of hooks and names the next free slot: if Count is "3",
                ' the new hook goes in subkey "003" and Count becomes "4".
                HookCount = NzInt(.GetValue("Count"), 0)
                ' Count is written as a string value, and it is incremented before the new subkey
                ' is created.
                .SetValue("Count", (HookCount + 1).ToString, Microsoft.Win32.RegistryValueKind.String)
                .Close()
            End With

            ' CreateSubKey opens the key if it already exists, so values in an existing slot with
            ' this number are overwritten.
            With Microsoft.Win32.Registry.LocalMachine.CreateSubKey(HookLocation & "\" & HookCount.ToString("000"))
                .SetValue("HookType", hookType)
                .SetValue("ObjectName", objectName)
                .SetValue("Parameter", parameter)
                AddSetupInfo("Hook for " & objectName & " added")
                .Close()
            End With

        Catch ex As Exception
            Logger.LogException(ex, "")
            AddSetupInfo("Error: Could not add hook for " & objectName)
            UpdateSetupProgress(0, " ")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Copies two report files from the Reports folder under the install directory into the reports
    ''' folder, overwriting older copies.
    ''' </summary>
    Private Sub AddRmsReports(ByVal parentDirectory As String)
        Try
            Logger.Log("Enter")
            Dim FileName As String
            'Starting
            UpdateSetupProgress(33, "Adding custom reports to RMS Reports...")

            'Add reports
            Dim ReportsDirectory As String = F("C:\Program Files{0}\Microsoft Retail Management System\Store Operations\Reports",
                                               If(Environment.Is64BitOperatingSystem, " (x86)", ""))

            FileName = "Custom - Belvilix Token Report.qrp"
            UpdateSetupProgress(33, String.Format("Adding {0}...", FileName))
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "Reports", FileName),
                                System.IO.Path.Combine(ReportsDirectory, FileName), True)

            FileName = "Custom - Belvilix Transaction Report.qrp"
            UpdateSetupProgress(33, String.Format("Adding {0}...", FileName))
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "Reports", FileName),
                                System.IO.Path.Combine(ReportsDirectory, FileName), True)
            AddSetupInfo("Belvilix Transaction Report.qrp added")
        Catch ex As Exception
            ' Unlike the other tasks, this one uses the log-only logger call before rethrowing.
            Logger.LogException_LogOnly(ex, "")
            AddSetupInfo("Error: Could not add custom reports")
            ' Adds 50 raw units on failure, which only changes the bar position, because Start
            ' then resets it to empty.
            UpdateSetupProgress(50, " ")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Copies one HTML status page from the Status folder under the install directory into the
    ''' target HTML folder, replacing any existing file.
    ''' </summary>
    Private Sub AddRmsStatus(ByVal parentDirectory As String)
        Try
            Logger.Log("Enter")
            UpdateSetupProgress(33, "Adding custom info to RMS Status...")
            'Add Status
            Dim StatusDirectory As String = F("C:\Program Files{0}\Microsoft Retail Management System\Store Operations\HTML",
                                              If(Environment.Is64BitOperatingSystem, " (x86)", ""))
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "Status", "Belvilix Status Update.htm"),
                                System.IO.Path.Combine(StatusDirectory, "Belvilix Status Update.htm"), True)
            UpdateSetupProgress(33, "Adding Update.html to RMS Status...")
            AddSetupInfo("Belvilix Status Update.htm added")
        Catch ex As Exception
            Logger.LogException(ex, "")
            AddSetupInfo("Error: Could not add custom info to RMS Status")
            UpdateSetupProgress(50, " ")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Copies four receipt template XML files from ReceiptTemplates under the install directory,
    ''' overwriting older ones; if a copy fails, the files already copied stay in place.
    ''' </summary>
    Private Sub AddRmsRecieptTemplates(ByVal parentDirectory As String)
        Try
            Logger.Log("Enter")
            UpdateSetupProgress(33, "Adding custom Receipts to RMS ReceiptTemplates...")
            'Add Reciept
            Dim RecieptTemplatesDirectory As String = F(
                "C:\Program Files{0}\Microsoft Retail Management System\Store Operations\ReceiptTemplates",
                If(Environment.Is64BitOperatingSystem, " (x86)", ""))

            'Add cashback receipt
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "ReceiptTemplates", "receipt_cashback.xml"),
                                System.IO.Path.Combine(RecieptTemplatesDirectory, "receipt_cashback.xml"), True)
            AddSetupInfo("Belvilix custom receipt receipt_cashback.xml added")

            'Add Ewic receipt
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "ReceiptTemplates", "receipt_Ewic.xml"),
                                System.IO.Path.Combine(RecieptTemplatesDirectory, "receipt_Ewic.xml"), True)
            AddSetupInfo("Belvilix custom receipt receipt_Ewic.xml added")

            'Add FSA receipt
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "ReceiptTemplates", "receipt_FSA.xml"),
                                System.IO.Path.Combine(RecieptTemplatesDirectory, "receipt_FSA.xml"), True)
            AddSetupInfo("Belvilix custom receipt receipt_FSA.xml added")

            'Add Receipt_TipAndCardRemainingBalance receipt
            System.IO.File.Copy(System.IO.Path.Combine(parentDirectory, "ReceiptTemplates",
                                                       "Receipt_TipAndCardRemainingBalance.xml"),
                                System.IO.Path.Combine(RecieptTemplatesDirectory,
                                                       "Receipt_TipAndCardRemainingBalance.xml"), True)
            AddSetupInfo("Belvilix custom receipt Receipt_TipAndCardRemainingBalance.xml added")
        Catch ex As Exception
            Logger.LogException(ex, "")
            AddSetupInfo("Error: Could not add custom receipts to RMS ReceiptTemplates")
            UpdateSetupProgress(50, " ")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Always True, so Back stays disabled on this step no matter what state it is in.
    ''' </summary>
    Public Overrides Function DisableBackButton() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Next stays disabled until a full run sets SetupComplete.
    ''' </summary>
    Public Overrides Function DisableNextButton() As Boolean
        Return Not SetupComplete
    End Function

    Private Sub AddSetupInfo(ByVal message As String)
        SetupInfoTxtBox.AppendText(message & vbNewLine)
    End Sub

    ''' <summary>
    ''' Scales a raw step amount by CInt(Selections / Selected) and adds it to the bar, clamped to
    ''' Maximum. With 2 tasks checked the factor is 2, so 33 becomes 66; with 3 it is CInt(1.33) =
    ''' 1; with 5 it is CInt(0.8) = 1.
    ''' </summary>
    Private Sub UpdateSetupProgress(ByVal progress As Integer, Optional ByVal message As String = Nothing)

        If message IsNot Nothing Then SetupProgressLbl.Text = message

        'Set progress to 'Value / Options selected / Options avalible'
        progress = progress * CInt(Selections / Selected)

        ' Any negative result resets the bar to Minimum instead of subtracting from the current
        ' value.
        If progress < SetupProgressBar.Minimum Then
            SetupProgressBar.Value = SetupProgressBar.Minimum
        Else
            progress += SetupProgressBar.Value
            SetupProgressBar.Value = Math.Min(progress, SetupProgressBar.Maximum)
        End If

        ' Lets the form repaint and process messages while the long tasks run on the UI thread;
        ' the short sleep keeps each update visible.
        Application.DoEvents()
        Thread.Sleep(100)
    End Sub

    Private Sub StartRetryBtn_Click(sender As Object, e As EventArgs) Handles StartRetrySetupBtn.Click
        Start()
    End Sub


    ''' <summary>
    ''' Skipping this step tells the step framework to go straight to the final step.
    ''' </summary>
    Public Overrides Sub Skip()
        GoToLastStep = True
    End Sub

    ''' <summary>
    ''' Recolors the Start/Retry button as it is enabled or disabled, so its state is visible even
    ''' with custom button colors.
    ''' </summary>
    Private Sub Button_EnabledChanged(Sender As Object, E As EventArgs) Handles StartRetrySetupBtn.EnabledChanged
        Dim Btn As Button = DirectCast(Sender, Button)

        If Btn.Enabled Then
            Btn.BackColor = Color.FromArgb(229, 22, 70)
        Else
            Btn.BackColor = Color.FromArgb(201, 207, 213)
        End If

    End Sub
End Class
