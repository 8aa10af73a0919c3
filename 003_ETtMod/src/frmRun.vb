''' <summary>
''' Progress dialog for a long-running caller. The caller sets the public fields before showing the
''' form, and Load copies them into the labels and bar. The caller then calls initStep for each
''' stage and updateProgress for each item. Both methods, and the Cancel click, call Refresh and
''' DoEvents so the form repaints and handles clicks during the caller's loop. Every handler
''' swallows its exceptions silently.
''' </summary>
Public Class frmRun
    Public titleText As String
    Public descriptionText As String
    Public progressMessage As String
    Public minRange As Integer
    Public maxRange As Integer
    Public stepValue As Integer
    Public curPosition As Integer
    Public cancelPressed As Boolean
    Private Sub frmRun_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = titleText
            cancelPressed = False
            labDesctiption.Text = descriptionText
            pBar.Minimum = minRange
            pBar.Maximum = maxRange
            pBar.Step = stepValue
            pBar.Value = minRange
            ' An empty message falls back to a count label, e.g. curPosition 0 and maxRange 50
            ' give "0 of 50".
            If progressMessage = String.Empty Then
                labProgress.Text = curPosition.ToString + " of " + maxRange.ToString + ""
            Else
                labProgress.Text = progressMessage
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub initStep(ByVal desc As String, ByVal mess As String, ByVal minR As Integer, ByVal maxR As Integer, ByVal iStep As Integer)
        Try
            descriptionText = desc
            progressMessage = mess
            minRange = minR
            maxRange = maxR
            stepValue = iStep
            ' Resetting the position to the new minimum makes a later count label start from this
            ' stage's range.
            curPosition = minRange
            labDesctiption.Text = desc
            labProgress.Text = mess
            pBar.Minimum = minR
            pBar.Maximum = maxR
            pBar.Step = iStep
            pBar.Value = minRange
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub updateProgress(ByVal desc As String, ByVal mess As String, ByVal newValue As Integer)
        Try
            curPosition = newValue
            ' An empty description leaves the current description label unchanged.
            If desc <> String.Empty Then labDesctiption.Text = desc
            If mess <> String.Empty Then
                labProgress.Text = mess
            Else
                ' The count label applies only when neither argument nor stored message is set,
                ' e.g. newValue 12 with maxRange 40 gives "12 of 40".
                If progressMessage = String.Empty Then
                    labProgress.Text = curPosition.ToString + " of " + maxRange.ToString + ""
                Else
                    labProgress.Text = progressMessage
                End If
            End If
            ' A value outside the bar's Minimum..Maximum throws, and the Catch then skips the
            ' Refresh and DoEvents below.
            pBar.Value = curPosition
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' The flag only signals; the caller must check cancelPressed to stop its work.
            cancelPressed = True
            curPosition = 0
            labDesctiption.Text = "Cancelling operation"
            labProgress.Text = String.Empty
            pBar.Value = 0
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try

    End Sub
End Class
