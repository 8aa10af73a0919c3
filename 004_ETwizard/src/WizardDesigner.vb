''' <summary>
''' Design-time support for the Wizard: a parent control designer (pages are dropped onto it) that
''' lets clicks on Next and Back reach the control, so the developer can browse the pages.
''' </summary>
Public Class WizardDesigner
    Inherits System.Windows.Forms.Design.ParentControlDesigner

    Protected Overrides Function GetHitTest(ByVal point As Point) As Boolean
        Dim wiz As Wizard = CType(Me.Control, Wizard)

        For Each cmd As Button In New Button() {wiz.cmdNext, wiz.cmdBack}
            If cmd.Enabled AndAlso cmd.ClientRectangle.Contains(cmd.PointToClient(point)) Then Return True
        Next

        Return False
    End Function

End Class
