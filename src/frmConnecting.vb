''' <summary>
''' Shows a connecting message for a Connect2Server, falling back to the active one when none was
''' assigned before Load. A 100 ms Windows Forms timer adds a dot on each tick and resets the text
''' once it passes 50 characters. When CloseAfter is positive, each tick adds the interval to a
''' running count and closes the form once the total exceeds CloseAfter. For example, 500 closes on
''' the sixth tick (600 &gt; 500). Zero or less keeps the form open, and closing it stops the timer.
''' </summary>
Friend Class frmConnecting

    Private WithEvents mTimer As New System.Windows.Forms.Timer
    Public CloseAfter As Integer = 500
    Public DefaultMessage As String = "Connect to Server "
    Private count As Integer

    Public mConnect2Server As Connect2Server

    Private Sub frmConnecting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mTimer.Interval = 100
        mTimer.Enabled = True
        mTimer.Start()
        If mConnect2Server Is Nothing Then
            mConnect2Server = Connect2Server.ActiveConnect2Server
        End If
        lbStatus.Text = DefaultMessage & mConnect2Server.ServerAddress & " ..."
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        If lbStatus.Text.Length > 50 Then
            If mConnect2Server Is Nothing Then
                mConnect2Server = Connect2Server.ActiveConnect2Server
            End If
            lbStatus.Text = DefaultMessage & mConnect2Server.ServerAddress & " ..."
        Else
            lbStatus.Text &= "."
        End If

        If CloseAfter > 0 Then
            count += mTimer.Interval
            If count > CloseAfter Then
                mTimer.Stop()
                Me.Close()
            End If
        End If

    End Sub

    Private Sub frmConnecting_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            mTimer.Stop()
        Catch ex As Exception

        End Try

    End Sub
End Class
