' A container control that shows one page of a collection at a time and moves between pages with
' Next and Back buttons. Cancel, Finish and Help clicks are only raised as events for the host to
' act on. One index into the page collection decides which page is visible, what the title and
' description labels show, and which buttons are enabled. UpdateStatus lays out the pages, shows
' the current one and calls UpdateButtons, so most state changes end with a call to it. The
' collection's events keep the child controls in step with the pages and let the current page
' switch buttons on or off. In the designer, Next and Back still work, while Cancel, Finish and
' Help stay disabled.
Imports System.ComponentModel
Imports System.ComponentModel.Design

<ToolboxItem(True), Serializable(), Designer(GetType(ETwizard.WizardDesigner), GetType(IDesigner))> _
Partial Public Class Wizard

    ''' <summary>
    ''' The style flags give double-buffered, owner-drawn painting that repaints on resize.
    ''' UpdateStyles applies them after they are set.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Set the control style
        Me.SetStyle( _
            ControlStyles.AllPaintingInWmPaint Or ControlStyles.ContainerControl Or _
            ControlStyles.DoubleBuffer Or ControlStyles.ResizeRedraw Or _
            ControlStyles.Selectable Or ControlStyles.UserMouse Or _
            ControlStyles.UserPaint, True)
        'Refresh the control style
        Me.UpdateStyles()

    End Sub

#Region " Declarations "

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses in the Collection Events region receive this
    ''' collection's events. Assigning a new collection moves those handlers to it.
    ''' </summary>
    Private WithEvents m_colPages As PageCollection = New PageCollection
    Private m_SelectedItem As WizardPage = Nothing

    ''' <summary>
    ''' Index into Pages of the visible page. CurrentPage, SelectedPage and every button rule read
    ''' it.
    ''' </summary>
    Private m_lCurrentItem As Integer
    ''' <summary>
    ''' When above 0, this is the lowest index the Back button can reach at run time.
    ''' </summary>
    Private m_lStartItem As Integer
    Private m_sHelpTitle As String

#End Region

#Region " Custom Events "

    ''' <summary>
    ''' Raised only by Next, after the new page is already shown. Back raises no event.
    ''' </summary>
    Public Event OnMoveNext(ByVal NextWizPanel As WizardPage)
    Public Event CancelClick()
    Public Event FinishClick()
    Public Event HelpClick()

#End Region

#Region " Properties "

    ''' <summary>
    ''' With no pages, the first clamp below gives -1 and the second turns it into 0.
    ''' </summary>
    <Description("Start page for the Wizard")> _
    Public Property StartItemIndex() As Integer
        Get
            Return m_lStartItem
        End Get
        Set(ByVal Value As Integer)
            m_lStartItem = Value

            ' The value is clamped to 0..Pages.Count - 1, so with 3 pages a value of 7 becomes 2 and
            ' -2 becomes 0; the current page then jumps to the start page.
            If m_lStartItem >= Pages.Count Then
                m_lStartItem = Pages.Count - 1
            End If

            If m_lStartItem < 0 Then
                m_lStartItem = 0
            End If

            m_lCurrentItem = m_lStartItem

            UpdateStatus()
            Me.Invalidate()
        End Set
    End Property

    <Description("Wizard page collection"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property Pages() As PageCollection
        Get
            ' When the field is Nothing, a new empty collection is returned but not stored, so
            ' callers see a Count of 0 instead of a null reference.
            Return IIf(m_colPages Is Nothing, New PageCollection, m_colPages)
        End Get
        Set(ByVal Value As PageCollection)
            m_colPages = Value
            Me.Invalidate()
        End Set
    End Property

    <Description("Current page - read only")> _
    Public ReadOnly Property CurrentPage() As WizardPage
        Get
            Return Pages.Item(m_lCurrentItem)
        End Get
    End Property

    <Description("Selected page")> _
    Friend Property SelectedPage() As WizardPage
        Get
            ' Reads the page at the current index, the same as CurrentPage. The value given to the
            ' setter is not what this returns.
            Return Pages.Item(m_lCurrentItem)
        End Get
        Set(ByVal Value As WizardPage)
            Try
                m_SelectedItem = Value
            Catch ex As Exception
            End Try

            Me.Invalidate()
        End Set
    End Property

    <Description("Wizard page collection")> _
    Public Property HelpTitle() As String
        Get
            Return m_sHelpTitle
        End Get
        Set(ByVal Value As String)
            m_sHelpTitle = Value
        End Set
    End Property

#End Region

#Region " Control Events "

    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ' The index is advanced first and then checked. With 3 pages and the index at 2, it
        ' becomes 3, fails the check and is put back to 2, with no event raised.
        m_lCurrentItem += 1

        If m_lCurrentItem <= Pages.Count - 1 Then
            UpdateStatus()
            ' UpdateStatus has already run at this point, so handlers see the new page visible and
            ' the buttons updated.
            RaiseEvent OnMoveNext(Pages.Item(m_lCurrentItem))
            Me.Invalidate()
            Exit Sub
        Else
            m_lCurrentItem = Pages.Count - 1
            Me.Invalidate()
        End If
    End Sub

    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        m_lCurrentItem -= 1

        ' After clamping, UpdateButtons runs here and again inside UpdateStatus. The result is the
        ' same both times.
        If m_lCurrentItem < 0 Then m_lCurrentItem = 0

        UpdateButtons()

        UpdateStatus()
        Me.Invalidate()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' The wizard does not close or check anything itself. The host decides what Cancel, Finish
        ' and Help do.
        RaiseEvent CancelClick()
        Me.Invalidate()
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        RaiseEvent HelpClick()
        Me.Invalidate()
    End Sub

    Private Sub cmdFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFinish.Click
        RaiseEvent FinishClick()
        Me.Invalidate()
    End Sub

#End Region

#Region " Methods "

    Friend Sub UpdateStatus()
        Dim wPanel As WizardPage

        Try
            UpdateButtons()

            If Pages.Count > 0 Then
                ' Every page gets the same position and size below the header area. Only the page
                ' whose index matches the current index stays visible.
                For Each wPanel In Pages
                    wPanel.Location = New Point(0, 50)
                    wPanel.Size = New Size(285, 200)
                    wPanel.Visible = (m_lCurrentItem = Pages.IndexOf(wPanel))
                Next

                If Not (CurrentPage Is Nothing) Then
                    wPanel = CurrentPage
                    ' The title is the same for all pages. The description comes from the current
                    ' page's HelpText.
                    labTitle.Text = HelpTitle
                    labDescription.Text = wPanel.HelpText
                    labDescription.ForeColor = SystemColors.ControlText
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    Private Sub UpdateButtons()
        If m_lCurrentItem > 0 Then
            cmdBack.Enabled = True
        Else
            cmdBack.Enabled = False
        End If

        ' In the designer, only Next and Back are enabled, so an author can move between pages.
        ' The per-page flags are ignored there.
        If Me.DesignMode Then
            cmdNext.Enabled = m_lCurrentItem < Pages.Count - 1
            cmdBack.Enabled = m_lCurrentItem > 0
            cmdCancel.Enabled = False
            cmdFinish.Enabled = False
            cmdHelp.Enabled = False
            Exit Sub
        End If

        If Pages.Count > 0 Then
            Dim wizPage As WizardPage = SelectedPage

            If Not (wizPage Is Nothing) Then
                ' Example: with a start index of 1, Back is disabled on page 1 and is enabled on
                ' page 2 only if that page allows it.
                If m_lStartItem > 0 Then
                    cmdBack.Enabled = (m_lCurrentItem > m_lStartItem) And (SelectedPage.BackEnabled)
                Else
                    cmdBack.Enabled = (m_lCurrentItem > 0) And (SelectedPage.BackEnabled)
                End If

                ' Next can only be enabled before the last page, and Finish only on it.
                cmdNext.Enabled = (m_lCurrentItem < Pages.Count - 1) AndAlso (SelectedPage.NextEnabled)
                cmdFinish.Enabled = (m_lCurrentItem = Pages.Count - 1) AndAlso (SelectedPage.FinishEnabled)
            Else
                'Wizard pages may not have been added
                cmdFinish.Enabled = False
                cmdNext.Enabled = False
                cmdBack.Enabled = False
                cmdCancel.Enabled = False
                cmdHelp.Enabled = False
            End If
        Else
            cmdFinish.Enabled = False
            cmdNext.Enabled = False
            cmdBack.Enabled = False
            cmdCancel.Enabled = False
            cmdHelp.Enabled = False
        End If
    End Sub

    'Updates the design-time selection
    Friend Sub UpdateDesignTimeSelectedPage()
        If Not Me.DesignMode Then Exit Sub

        Dim arSelectedComponents As ArrayList
        Dim rDesignerSelections As ISelectionService
        Dim rComponentChangeSvc As IComponentChangeService = _
           CType(Me.GetService(GetType(IComponentChangeService)), IComponentChangeService)

        ' Tells the designer that the wizard changed, so it can repaint and save its state. It
        ' then selects the current page.
        rComponentChangeSvc.OnComponentChanged(Me, Nothing, Nothing, Nothing)
        rComponentChangeSvc = Nothing

        If Not (SelectedPage Is Nothing) Then
            'Cause a design-time change as the currently selected page is invisible
            rDesignerSelections = CType(Me.GetService(GetType(ISelectionService)), ISelectionService)
            arSelectedComponents = New ArrayList
            arSelectedComponents.Add(SelectedPage)

            rDesignerSelections.SetSelectedComponents(arSelectedComponents)
        End If

    End Sub

#End Region

#Region " Collection Events "

    Private Sub Pages_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_colPages.Changed
        Try
            UpdateStatus()
            ' Runs after UpdateStatus, so the page that becomes selected in the designer is the
            ' one just made visible.
            UpdateDesignTimeSelectedPage()
            Me.Invalidate()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub Pages_Added(ByVal o As Object) Handles m_colPages.Added
        Try
            If (Not (o Is Nothing)) Then
                ' The Contains check keeps a page from being added twice to the child controls.
                If (Not Me.Controls.Contains(CType(o, WizardPage))) Then Me.Controls.Add(CType(o, WizardPage))

                If Me.DesignMode Then
                    ' In the designer, the page just added becomes current, so it is the one
                    ' shown.
                    m_lCurrentItem = Pages.IndexOf(CType(o, WizardPage))
                End If

                UpdateStatus()
            End If

        Catch ex As Exception
            ' The original error is kept as the inner exception.
            Throw New Exception(ex.Message, ex)
        End Try

        Me.Invalidate()
    End Sub

    Private Sub Pages_ItemRemoved(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_colPages.ItemRemoved
        Dim o As WizardPage

        ' For this event, the sender is the page that was removed.
        o = CType(sender, WizardPage)

        Try
            If o.Visible Then o.Visible = False
            If Not (o Is Nothing) Then
                Me.Controls.Remove(o)
            End If

            ' Refresh repaints at once, instead of waiting as Invalidate does.
            Me.Refresh()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Sub

    Private Sub NextButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean) Handles m_colPages.NextButtonStateChange
        ' A page that is not current cannot change the buttons. Its flags are read again by
        ' UpdateButtons when it becomes current.
        If sender Is CurrentPage Then cmdNext.Enabled = isEnabled

        Me.Invalidate()
    End Sub

    Private Sub BackButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean) Handles m_colPages.BackButtonStateChange
        ' Same rule as for Next: only the current page's change reaches the Back button.
        If sender Is CurrentPage Then cmdBack.Enabled = isEnabled

        Me.Invalidate()
    End Sub

    Private Sub FinishButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean) Handles m_colPages.FinishButtonStateChange
        ' Same rule again, for the Finish button.
        If sender Is CurrentPage Then cmdFinish.Enabled = isEnabled

        Me.Invalidate()
    End Sub

#End Region

End Class
