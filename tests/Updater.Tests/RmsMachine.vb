<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One stand-in RMS machine (stubs/rms-machine.sh) for the whole test run, made the working folder,
''' and the wizard opened on it as modUpdater.Main does. Reset gives each test a clean machine and a
''' fresh copy of the sample install folder.
''' </summary>
Public Module RmsMachine
    Public Const HooksKey As String = "SOFTWARE\Wow6432Node\Microsoft\Retail Management System\Store Operations\Hooks"
    Public ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rms-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly StoreOperations As String = Path.Combine(Folder, "C:", "Program Files (x86)", "Microsoft Retail Management System", "Store Operations")
    Public ReadOnly InstallFolder As String = Path.Combine(Folder, "DalsafenRMS")

    Sub New()
        Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}""", Path.Combine(Stubs, "rms-machine.sh"), Folder)) With {.UseShellExecute = False}).WaitForExit()
        ' Mono reads MONO_REGISTRY_PATH at the first registry use in the process.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"))
        Environment.CurrentDirectory = Folder
    End Sub

    Public Sub Reset()
        Registry.LocalMachine.DeleteSubKeyTree(HooksKey, False)
        Registry.LocalMachine.CreateSubKey(HooksKey).Close()
        For Each FileName In Directory.GetFiles(StoreOperations, "*", SearchOption.AllDirectories)
            File.Delete(FileName)
        Next
        If Directory.Exists(InstallFolder) Then Directory.Delete(InstallFolder, True)
        FileIO.FileSystem.CopyDirectory(Path.Combine(Stubs, "DalsafenRMS"), InstallFolder)
        File.Delete(xCore.Logger.LogFile)
    End Sub

    ''' <summary>A clean machine and the wizard on a new SetupRMSPanel, shown, as modUpdater.Main joins them.</summary>
    Public Function OpenWizard() As StepPanels.WizardForm
        Reset()
        modUpdater.Program = New ProgramInfo With {.Name = "DalsafenRMS", .FriendlyName = "DalsafenRMS", .InstallDirectory = InstallFolder}
        Dim Wizard As New StepPanels.WizardForm(New SetupRMSPanel)
        Wizard.Show()
        Return Wizard
    End Function

    Public Function Find(Of T As Control)(ByVal wizard As Form, ByVal name As String) As T
        Return DirectCast(wizard.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Ticks only the named options of the step.</summary>
    Public Sub Tick(ByVal wizard As Form, ByVal ParamArray options As String())
        For Each Box As CheckBox In Find(Of GroupBox)(wizard, "OptionsGB").Controls
            Box.Checked = options.Contains(Box.Name)
        Next
    End Sub

    ''' <summary>
    ''' Clicks the named button and answers each message box that comes up meanwhile with the next
    ''' of answers (a button's text); returns the boxes' messages.
    ''' </summary>
    Public Function Click(ByVal wizard As Form, ByVal button As String, ByVal ParamArray answers As String()) As List(Of String)
        Dim Messages As New List(Of String)
        Dim BoxType = GetType(MessageBox).GetNestedType("MessageBoxForm", Reflection.BindingFlags.NonPublic)
        Using Answerer As New Timer With {.Interval = 50}
            AddHandler Answerer.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms
                        If BoxType.IsInstanceOfType(Box) AndAlso Box.Visible Then
                            Messages.Add(CStr(BoxType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box)))
                            ' A box beyond the answers expected is closed with its first button, so the test fails rather than waits.
                            Dim Answer = answers.ElementAtOrDefault(Messages.Count - 1)
                            Box.Controls.OfType(Of Button).First(Function(b) Answer Is Nothing OrElse b.Text = Answer).PerformClick()
                            Return
                        End If
                    Next
                End Sub
            Answerer.Start()
            Find(Of Button)(wizard, button).PerformClick()
        End Using
        Return Messages
    End Function

    Public Function HookNames() As String()
        Return Registry.LocalMachine.OpenSubKey(HooksKey).GetSubKeyNames.OrderBy(Function(n) n).ToArray
    End Function
End Module
