''' <summary>
''' Shows the status and progress of a background operation. Other threads can call ShowMessage,
''' ShowError and CloseForm, which queue their work onto the form's thread with BeginInvoke. After
''' the first error, later messages no longer update the label or progress bar, and the button turns
''' into an Ok button that closes the form. A worker polls Canceled to learn that the user pressed
''' the button.
''' </summary>
Friend Class frmProcess
    Private bErrorOccured As Boolean = False
    Private bCanceled As Boolean = False

    Public Delegate Sub ShowMessageDelegate(ByVal message As String, ByVal bError As Boolean)
    Public Delegate Sub closeFormDelegate()

    Public Sub ShowMessage(ByVal message As String)
        Dim myShowMessageDelegate As New ShowMessageDelegate(AddressOf ShowMessageFunction)
        BeginInvoke(myShowMessageDelegate, New Object() {message, False})
    End Sub
    Public Sub ShowError(ByVal message As String)
        Dim myShowMessageDelegate As New ShowMessageDelegate(AddressOf ShowMessageFunction)
        BeginInvoke(myShowMessageDelegate, New Object() {message, True})
    End Sub
    Public Sub CloseForm()
        Dim myFormCloseDelegate As New closeFormDelegate(AddressOf formCloseFunction)
        BeginInvoke(myFormCloseDelegate)
    End Sub

    Private Sub ShowMessageFunction(ByVal message As String, ByVal bError As Boolean)
        ' Once an error is shown, its text stays visible and later status updates are dropped.
        If bErrorOccured = False Then
            lbStatus.Text = message
            pbStatus.Value += 1
        End If
        If bError = True Then
            bErrorOccured = True
            btnCancel.Text = "Ok"
            PictureBox1.Image = My.Resources._error
        End If
    End Sub

    Private Sub formCloseFunction()
        Me.Close()
    End Sub


    ''' <summary>
    ''' Becomes True on any button click, including the Ok click after an error.
    ''' </summary>
    Function Canceled() As Boolean
        Canceled = bCanceled
    End Function
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bCanceled = True
        If bErrorOccured = True Then
            Me.Close()
        End If
    End Sub
End Class
