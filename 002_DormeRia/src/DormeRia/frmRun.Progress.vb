' Progress dialog that a long-running caller drives. Public fields configure it before it loads,
' the init methods reset range, step and labels between stages, and updateProgress moves the bar
' and the text. Every update repaints and calls Application.DoEvents, so the window and its Cancel
' button keep responding while the caller works on the UI thread. The caller polls cancelPressed
' to stop, and all errors are swallowed silently.
Namespace DormeRia
Public Class frmRun
    Public titleText As String
    Public descriptionText As String
    Public progressMessage As String
    Public minRange As Integer
    Public maxRange As Integer
    Public stepValue As Integer
    Public curPosition As Integer
    ''' <summary>
    ''' Set by the Cancel button; only the Load handler resets it.
    ''' </summary>
    Public cancelPressed As Boolean

    Private Sub frmRun_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.Text = titleText
            cancelPressed = False
            DescriptionLabel.Text = descriptionText
            ProgressBarControl.Minimum = minRange
            ProgressBarControl.Maximum = maxRange
            ProgressBarControl.Step = stepValue
            ProgressBarControl.Value = minRange
            ' With no message, the label falls back to the current position and the maximum
            ' separated by a space, for example "0 100".
            If progressMessage = String.Empty Then
                ProgressLabel.Text = curPosition.ToString() & " " & maxRange.ToString() & ""
            Else
                ProgressLabel.Text = progressMessage
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts a new stage: both labels change and the bar returns to minR.
    ''' </summary>
    Public Sub initStep(ByVal desc As String, ByVal mess As String, ByVal minR As Integer, ByVal maxR As Integer, ByVal iStep As Integer)
        Try
            descriptionText = desc
            progressMessage = mess
            minRange = minR
            maxRange = maxR
            stepValue = iStep
            curPosition = minRange
            DescriptionLabel.Text = desc
            ProgressLabel.Text = mess
            ProgressBarControl.Minimum = minR
            ProgressBarControl.Maximum = maxR
            ProgressBarControl.Step = iStep
            ProgressBarControl.Value = minRange
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Like initStep, but leaves the description label and descriptionText as they are.
    ''' </summary>
    Public Sub initBar(ByVal mess As String, ByVal minR As Integer, ByVal maxR As Integer, ByVal iStep As Integer)
        Try
            progressMessage = mess
            minRange = minR
            maxRange = maxR
            stepValue = iStep
            curPosition = minRange
            ProgressLabel.Text = mess
            ProgressBarControl.Minimum = minR
            ProgressBarControl.Maximum = maxR
            ProgressBarControl.Step = iStep
            ProgressBarControl.Value = minRange
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Like initStep, but places the bar at curPos. A curPos outside minR..maxR makes the
    ''' ProgressBar reject the value, and that exception is swallowed after the labels have already
    ''' changed.
    ''' </summary>
    Public Sub initOne(ByVal desc As String, ByVal mess As String, ByVal minR As Integer, ByVal maxR As Integer, ByVal iStep As Integer, ByVal curPos As Integer)
        Try
            descriptionText = desc
            progressMessage = mess
            minRange = minR
            maxRange = maxR
            stepValue = iStep
            ' curPosition is set to curPos, the position the bar shows.
            curPosition = curPos
            DescriptionLabel.Text = desc
            ProgressLabel.Text = mess
            ProgressBarControl.Minimum = minR
            ProgressBarControl.Maximum = maxR
            ProgressBarControl.Step = iStep
            ProgressBarControl.Value = curPos
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub updateProgress(ByVal desc As String, ByVal mess As String, ByVal newValue As Integer)
        Try
            curPosition = newValue
            ' An empty desc or mess keeps the current text, so callers can update one label alone.
            If desc <> String.Empty Then
                DescriptionLabel.Text = desc
            End If

            If mess <> String.Empty Then
                ProgressLabel.Text = mess
            Else
                If progressMessage = String.Empty Then
                    ProgressLabel.Text = curPosition.ToString() & " " & maxRange.ToString() & ""
                Else
                    ProgressLabel.Text = progressMessage
                End If
            End If
            ' Out-of-range values still update curPosition and the label but leave the bar where
            ' it was, which avoids the ProgressBar's range exception.
            If curPosition <= ProgressBarControl.Maximum And curPosition >= ProgressBarControl.Minimum Then
                ProgressBarControl.Value = curPosition
            End If
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only records the request and resets the display; stopping the work is up to the caller
    ''' reading cancelPressed.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Try
            cancelPressed = True
            curPosition = 0
            DescriptionLabel.Text = "Cancelled ..."
            ProgressLabel.Text = String.Empty
            ProgressBarControl.Value = 0
            Me.Refresh()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
