''' <summary>
''' Starts the updater by filling Program, taking the install folder from the first argument or else
''' the startup folder, then runs the wizard on one setup step.
''' </summary>
Public Module modUpdater
    Public Program As ProgramInfo

    Public Sub Main(ByVal args As String())
        ' SetupRMSPanel's constructor reads Program.FriendlyName, so Program is filled first.
        Program = New ProgramInfo With {
            .Name = "DalsafenRMS",
            .FriendlyName = "DalsafenRMS",
            .InstallDirectory = If(args.Length > 0, args(0), Application.StartupPath)
        }
        Application.EnableVisualStyles()
        Application.Run(New StepPanels.WizardForm(New SetupRMSPanel))
    End Sub
End Module
