''' <summary>
''' The Wizard on a shown form (under Xvfb), driven through its own buttons.
''' </summary>
Public Class WizardTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor runs for each test and xUnit calls Dispose after it, so every test gets a
    ''' fresh shown form with three pages whose help texts are "help 0" to "help 2".
    ''' </summary>
    Private ReadOnly frm As New Form
    Private ReadOnly wiz As New Wizard
    Private ReadOnly pages As New List(Of WizardPage)

    Public Sub New()
        For i As Integer = 0 To 2
            Dim p As New WizardPage
            p.HelpText = "help " & i
            pages.Add(p)
            wiz.Pages.Add(p)
        Next
        frm.Controls.Add(wiz)
        frm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Close()
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub Next_ShowsNextPageAndRaisesOnMoveNextWithIt()
        Dim moved As New List(Of WizardPage)
        ' The handler receives the page just moved to.
        AddHandler wiz.OnMoveNext, Sub(p) moved.Add(p)

        Assert.Same(pages(0), wiz.CurrentPage)
        wiz.cmdNext.PerformClick()

        Assert.Same(pages(1), wiz.CurrentPage)
        Assert.Equal({pages(1)}, moved)
        Assert.True(pages(1).Visible)
        Assert.False(pages(0).Visible)
        ' The description label shows the current page's HelpText.
        Assert.Equal("help 1", wiz.labDescription.Text)
    End Sub

    <Fact>
    Public Sub Back_StopsAtTheStartPage()
        ' Setting StartItemIndex moves to that page at once and disables Back there.
        wiz.StartItemIndex = 1
        Assert.False(wiz.cmdBack.Enabled)

        wiz.cmdNext.PerformClick()
        Assert.True(wiz.cmdBack.Enabled)
        wiz.cmdBack.PerformClick()

        Assert.Same(pages(1), wiz.CurrentPage)
        Assert.False(wiz.cmdBack.Enabled)
        wiz.cmdBack.PerformClick()
        ' Back on the start page changes nothing.
        Assert.Same(pages(1), wiz.CurrentPage)

        ' A start index past the last page starts on the last page.
        wiz.StartItemIndex = 7
        Assert.Same(pages(2), wiz.CurrentPage)
    End Sub

    <Fact>
    Public Sub Finish_EnabledOnlyOnLastPageAndRaisesFinishClick()
        Dim finished As Integer = 0
        AddHandler wiz.FinishClick, Sub() finished += 1

        ' Finish stays off until the last page, where Next turns off instead.
        Assert.False(wiz.cmdFinish.Enabled)
        wiz.cmdNext.PerformClick()
        Assert.False(wiz.cmdFinish.Enabled)
        wiz.cmdNext.PerformClick()

        Assert.True(wiz.cmdFinish.Enabled)
        Assert.False(wiz.cmdNext.Enabled)
        wiz.cmdFinish.PerformClick()
        Assert.Equal(1, finished)
    End Sub

    <Fact>
    Public Sub NextEnabledFalse_DisablesNextOnlyWhileThatPageIsShown()
        pages(1).NextEnabled = False
        ' The flag acts only while its page is shown.
        Assert.True(wiz.cmdNext.Enabled)

        wiz.cmdNext.PerformClick()
        Assert.False(wiz.cmdNext.Enabled)
        ' Clicking the disabled Next leaves the wizard on pages(1).
        wiz.cmdNext.PerformClick()
        Assert.Same(pages(1), wiz.CurrentPage)

        pages(1).NextEnabled = True
        ' Changing the flag on the shown page updates Next at once.
        Assert.True(wiz.cmdNext.Enabled)
        pages(1).NextEnabled = False
        Assert.False(wiz.cmdNext.Enabled)

        wiz.cmdBack.PerformClick()
        ' Leaving the page re-enables Next.
        Assert.True(wiz.cmdNext.Enabled)
    End Sub

    <Fact>
    Public Sub RemovingAPage_TakesItOffTheControl()
        Assert.True(wiz.Controls.Contains(pages(2)))

        ' Removing a page from Pages also removes its control from the wizard.
        wiz.Pages.Remove(pages(2))

        Assert.False(wiz.Controls.Contains(pages(2)))
        Assert.Equal(2, wiz.Pages.Count)
        wiz.cmdNext.PerformClick()
        ' With two pages left, one Next reaches the last page.
        Assert.True(wiz.cmdFinish.Enabled)
    End Sub

    <Fact>
    Public Sub CancelAndHelp_RaiseTheirEvents()
        Dim log As New List(Of String)
        AddHandler wiz.CancelClick, Sub() log.Add("cancel")
        AddHandler wiz.HelpClick, Sub() log.Add("help")

        wiz.cmdHelp.PerformClick()
        wiz.cmdCancel.PerformClick()

        ' The events arrive in click order.
        Assert.Equal({"help", "cancel"}, log)
    End Sub

End Class
