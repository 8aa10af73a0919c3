''' <summary>
''' Example host of the Wizard control: a form with a three-page wizard. Next and Back step through
''' the pages; page 2 holds Next back until its box is ticked; Finish (on page 3) and Cancel close
''' the form; Help and each move by Next are shown in the form's title (Back raises no event, so the
''' title keeps the last page that Next showed).
''' </summary>
Module WizardExample

    Private WithEvents wiz As Wizard
    Private frm As Form

    Sub Main()
        Application.EnableVisualStyles()

        frm = New Form
        frm.Text = "Wizard example"
        frm.AutoSize = True

        wiz = New Wizard
        ' The control scales its contents to the default font, which is wider here than the 6x13 it
        ' is laid out for, but keeps its fixed 460x290 size; lift the limit and fit it to them.
        wiz.MaximumSize = Size.Empty
        wiz.Size = New Size(wiz.pnlHelp.Right, wiz.pnlHelp.Bottom + wiz.pnlNav.Height)
        wiz.HelpTitle = "Example"

        Dim chk As New CheckBox
        chk.Text = "Ready to go on"
        chk.Location = New Point(10, 40)
        chk.AutoSize = True

        wiz.Pages.Add(NewPage("Page 1: press Next.", "First page."))
        Dim p2 As WizardPage = NewPage("Page 2: tick the box, then press Next.", "Next waits for the box.")
        p2.NextEnabled = False
        p2.Controls.Add(chk)
        AddHandler chk.CheckedChanged, Sub() p2.NextEnabled = chk.Checked
        wiz.Pages.Add(p2)
        wiz.Pages.Add(NewPage("Page 3: press Finish.", "Last page."))

        frm.Controls.Add(wiz)
        Application.Run(frm)
    End Sub

    Private Function NewPage(ByVal sText As String, ByVal sHelp As String) As WizardPage
        Dim page As New WizardPage
        page.HelpText = sHelp
        Dim lab As New Label
        lab.Text = sText
        lab.Location = New Point(10, 10)
        lab.AutoSize = True
        page.Controls.Add(lab)
        Return page
    End Function

    Private Sub wiz_OnMoveNext(ByVal page As WizardPage) Handles wiz.OnMoveNext
        frm.Text = "Wizard example - page " & (wiz.Pages.IndexOf(page) + 1)
    End Sub

    Private Sub wiz_HelpClick() Handles wiz.HelpClick
        frm.Text = "Wizard example - help: " & wiz.CurrentPage.HelpText
    End Sub

    Private Sub wiz_CancelClick() Handles wiz.CancelClick
        frm.Close()
    End Sub

    Private Sub wiz_FinishClick() Handles wiz.FinishClick
        frm.Close()
    End Sub

End Module
