Namespace StepPanels
    ''' <summary>
    ''' The wizard window: shows one step at a time with Back, Next and Skip below it. Moving past
    ''' the last step finishes the wizard and closes the window.
    ''' </summary>
    Public Class WizardForm
        Private ReadOnly Steps As New List(Of StepPanel)
        Private Index As Integer = -1

        Public Sub New(ByVal ParamArray steps As StepPanel())
            InitializeComponent()
            Me.Steps.AddRange(steps)
            For Each StepItem As StepPanel In steps
                AddHandler StepItem.AllowChanged, AddressOf UpdateButtons
            Next
            ShowStep(0, 1)
        End Sub

        Private ReadOnly Property Current As StepPanel
            Get
                Return Steps(Index)
            End Get
        End Property

        ''' <summary>
        ''' Leaves the current step and shows the one at target; a step whose Setup returns False is
        ''' passed over in the direction of travel. Past the last step the wizard finishes.
        ''' </summary>
        Private Sub ShowStep(ByVal target As Integer, ByVal direction As Integer)
            If Index >= 0 Then
                Current.CleanUp()
                StepHostPanel.Controls.Clear()
            End If
            Do While target >= 0 AndAlso target < Steps.Count
                Index = target
                StepHostPanel.Controls.Add(Current)
                If Current.Setup() Then
                    UpdateButtons(Current, EventArgs.Empty)
                    Return
                End If
                StepHostPanel.Controls.Clear()
                target += direction
            Loop
            If target >= Steps.Count Then Close()
        End Sub

        Private Sub UpdateButtons(ByVal sender As Object, ByVal e As EventArgs)
            If Index < 0 OrElse sender IsNot Current Then Return
            BackBtn.Enabled = Current.AllowBack
            SkipBtn.Enabled = Current.AllowSkip
        End Sub

        Private Sub BackBtn_Click(sender As Object, e As EventArgs) Handles BackBtn.Click
            If Current.DisableBackButton() Then
                MessageBox.Show(Current.DisableBackReason, "Updater", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf Index > 0 Then
                ShowStep(Index - 1, -1)
            End If
        End Sub

        Private Sub NextBtn_Click(sender As Object, e As EventArgs) Handles NextBtn.Click
            If Current.DisableNextButton() Then
                MessageBox.Show(Current.DisableNextReason, "Updater", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ShowStep(Index + 1 + Current.SkipNext, 1)
            End If
        End Sub

        Private Sub SkipBtn_Click(sender As Object, e As EventArgs) Handles SkipBtn.Click
            Current.Skip()
            If Current.GoToLastStep AndAlso Index < Steps.Count - 1 Then
                ShowStep(Steps.Count - 1, -1)
            Else
                ShowStep(Index + 1, 1)
            End If
        End Sub
    End Class
End Namespace
