Namespace StepPanels
    ''' <summary>
    ''' One step of the wizard. The wizard window reads these members to drive its Back, Next and
    ''' Skip buttons.
    ''' </summary>
    Public Class StepPanel
        Inherits UserControl

        ''' <summary>Raised when AllowBack or AllowSkip changes, so the buttons follow at once.</summary>
        Public Event AllowChanged As EventHandler

        Public DisableBackReason As String
        Public DisableNextReason As String
        ''' <summary>How many steps after this one Next jumps over.</summary>
        Public SkipNext As Integer
        ''' <summary>Where set by Skip, the wizard goes to the last step rather than the next.</summary>
        Public GoToLastStep As Boolean

        Private _AllowBack As Boolean = True
        Private _AllowSkip As Boolean = True

        Public Property AllowBack As Boolean
            Get
                Return _AllowBack
            End Get
            Set(ByVal value As Boolean)
                _AllowBack = value
                RaiseEvent AllowChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property AllowSkip As Boolean
            Get
                Return _AllowSkip
            End Get
            Set(ByVal value As Boolean)
                _AllowSkip = value
                RaiseEvent AllowChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Called when the step is shown; a step that returns False is passed over.</summary>
        Public Overridable Function Setup() As Boolean
            Return True
        End Function

        ''' <summary>Called when the wizard leaves the step.</summary>
        Public Overridable Sub CleanUp()
        End Sub

        Public Overridable Function DisableBackButton() As Boolean
            Return False
        End Function

        Public Overridable Function DisableNextButton() As Boolean
            Return False
        End Function

        Public Overridable Sub Skip()
        End Sub
    End Class
End Namespace
