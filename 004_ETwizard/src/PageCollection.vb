''' <summary>
''' The Wizard's pages in order. Adding or removing a page, and a page's button flags changing, are
''' raised as events that the Wizard handles.
''' </summary>
Public Class PageCollection
    Implements IEnumerable

    Private m_colItems As New List(Of WizardPage)

    Public Event Added(ByVal o As Object)
    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
    ' sender is the removed page.
    Public Event ItemRemoved(ByVal sender As Object, ByVal e As EventArgs)
    ' sender is the page whose flag changed.
    Public Event NextButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
    Public Event BackButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
    Public Event FinishButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)

    Public ReadOnly Property Count() As Integer
        Get
            Return m_colItems.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As WizardPage
        Get
            Return m_colItems(index)
        End Get
    End Property

    Public Function IndexOf(ByVal page As WizardPage) As Integer
        Return m_colItems.IndexOf(page)
    End Function

    ''' <summary>
    ''' Appends a page; raises Added, then Changed.
    ''' </summary>
    Public Sub Add(ByVal page As WizardPage)
        m_colItems.Add(page)
        AddHandler page.NextButtonStateChange, AddressOf Page_NextButtonStateChange
        AddHandler page.BackButtonStateChange, AddressOf Page_BackButtonStateChange
        AddHandler page.FinishButtonStateChange, AddressOf Page_FinishButtonStateChange

        RaiseEvent Added(page)
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Takes a page out; raises ItemRemoved with the page as sender, then Changed.
    ''' </summary>
    Public Sub Remove(ByVal page As WizardPage)
        If Not m_colItems.Remove(page) Then Exit Sub
        RemoveHandler page.NextButtonStateChange, AddressOf Page_NextButtonStateChange
        RemoveHandler page.BackButtonStateChange, AddressOf Page_BackButtonStateChange
        RemoveHandler page.FinishButtonStateChange, AddressOf Page_FinishButtonStateChange

        RaiseEvent ItemRemoved(page, EventArgs.Empty)
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_colItems.GetEnumerator()
    End Function

    Private Sub Page_NextButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
        RaiseEvent NextButtonStateChange(sender, isEnabled)
    End Sub

    Private Sub Page_BackButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
        RaiseEvent BackButtonStateChange(sender, isEnabled)
    End Sub

    Private Sub Page_FinishButtonStateChange(ByVal sender As Object, ByVal isEnabled As Boolean)
        RaiseEvent FinishButtonStateChange(sender, isEnabled)
    End Sub

End Class
