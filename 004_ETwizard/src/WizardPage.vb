''' <summary>
''' One page of the Wizard: a panel holding the page's controls, its help text and the flags that
''' enable the Back, Next and Finish buttons while it is shown.
''' </summary>
Public Class WizardPage
    Inherits Panel

    Private m_sHelpText As String
    Private m_bBackEnabled As Boolean = True
    Private m_bNextEnabled As Boolean = True
    Private m_bFinishEnabled As Boolean = True

    ' Raised when a flag changes; the PageCollection holding the page passes them on to the Wizard.
    Friend Event BackButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
    Friend Event NextButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
    Friend Event FinishButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)

    <Description("Help text shown in the Wizard's help panel while this page is current")> _
    Public Property HelpText() As String
        Get
            Return m_sHelpText
        End Get
        Set(ByVal Value As String)
            m_sHelpText = Value
        End Set
    End Property

    <Description("Back button enabled on this page")> _
    Public Property BackEnabled() As Boolean
        Get
            Return m_bBackEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Value = m_bBackEnabled Then Exit Property
            m_bBackEnabled = Value
            RaiseEvent BackButtonStateChange(Me, Value)
        End Set
    End Property

    <Description("Next button enabled on this page")> _
    Public Property NextEnabled() As Boolean
        Get
            Return m_bNextEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Value = m_bNextEnabled Then Exit Property
            m_bNextEnabled = Value
            RaiseEvent NextButtonStateChange(Me, Value)
        End Set
    End Property

    <Description("Finish button enabled on this page (it is offered on the last page only)")> _
    Public Property FinishEnabled() As Boolean
        Get
            Return m_bFinishEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Value = m_bFinishEnabled Then Exit Property
            m_bFinishEnabled = Value
            RaiseEvent FinishButtonStateChange(Me, Value)
        End Set
    End Property

End Class
