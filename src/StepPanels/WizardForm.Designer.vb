Namespace StepPanels
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class WizardForm
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
        Friend WithEvents StepHostPanel As System.Windows.Forms.Panel
        Friend WithEvents BackBtn As System.Windows.Forms.Button
        Friend WithEvents NextBtn As System.Windows.Forms.Button
        Friend WithEvents SkipBtn As System.Windows.Forms.Button

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.StepHostPanel = New System.Windows.Forms.Panel()
            Me.BackBtn = New System.Windows.Forms.Button()
            Me.NextBtn = New System.Windows.Forms.Button()
            Me.SkipBtn = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'StepHostPanel
            '
            Me.StepHostPanel.BackColor = System.Drawing.Color.White
            Me.StepHostPanel.Location = New System.Drawing.Point(0, 0)
            Me.StepHostPanel.Name = "StepHostPanel"
            Me.StepHostPanel.Size = New System.Drawing.Size(576, 438)
            Me.StepHostPanel.TabIndex = 0
            '
            'BackBtn
            '
            Me.BackBtn.Location = New System.Drawing.Point(246, 447)
            Me.BackBtn.Name = "BackBtn"
            Me.BackBtn.Size = New System.Drawing.Size(100, 31)
            Me.BackBtn.TabIndex = 1
            Me.BackBtn.Text = "< Back"
            Me.BackBtn.UseVisualStyleBackColor = True
            '
            'NextBtn
            '
            Me.NextBtn.Location = New System.Drawing.Point(352, 447)
            Me.NextBtn.Name = "NextBtn"
            Me.NextBtn.Size = New System.Drawing.Size(100, 31)
            Me.NextBtn.TabIndex = 2
            Me.NextBtn.Text = "Next >"
            Me.NextBtn.UseVisualStyleBackColor = True
            '
            'SkipBtn
            '
            Me.SkipBtn.Location = New System.Drawing.Point(464, 447)
            Me.SkipBtn.Name = "SkipBtn"
            Me.SkipBtn.Size = New System.Drawing.Size(100, 31)
            Me.SkipBtn.TabIndex = 3
            Me.SkipBtn.Text = "Skip"
            Me.SkipBtn.UseVisualStyleBackColor = True
            '
            'WizardForm
            '
            Me.ClientSize = New System.Drawing.Size(576, 488)
            Me.Controls.Add(Me.StepHostPanel)
            Me.Controls.Add(Me.BackBtn)
            Me.Controls.Add(Me.NextBtn)
            Me.Controls.Add(Me.SkipBtn)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.MaximizeBox = False
            Me.Name = "WizardForm"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Updater"
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
