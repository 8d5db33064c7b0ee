Imports System.IO
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Partial Class ModificaPassword
    Inherits Window
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Removes every character not in Costanti.charactersAllowed and puts the caret back near where
    ''' it was. Example: typing '#' at the start of "ab" gives "#ab" with caret 1; if '#' is not
    ''' allowed, newText becomes "ab", movedCaret becomes 1 and the caret moves to 0.
    ''' </summary>
    Private Sub TextBoxNuovaPassword_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles TextBoxNuovaPassword.TextChanged
        Dim newText As String = TextBoxNuovaPassword.Text
        Dim charText As String
        Dim oldSelectionStart As Integer = TextBoxNuovaPassword.SelectionStart
        Dim movedCaret As Integer = 0
        For stringPosition As Integer = 0 To TextBoxNuovaPassword.Text.Length - 1
            charText = TextBoxNuovaPassword.Text.Substring(stringPosition, 1)
            ' Replace removes every occurrence of the character at once. movedCaret still grows
            ' once for each disallowed position, including positions after the caret.
            If Costanti.charactersAllowed.Contains(charText) = False Then
                newText = newText.Replace(charText, String.Empty)
                movedCaret += 1
            End If
        Next stringPosition
        ' Caps the shift at the old caret position so the Select start never goes negative.
        If movedCaret > oldSelectionStart Then movedCaret = oldSelectionStart
        ' Assigning Text raises TextChanged again. That pass removes nothing, so movedCaret stays
        ' 0 and the caret stays where it is.
        TextBoxNuovaPassword.Text = newText
        TextBoxNuovaPassword.Select(oldSelectionStart - movedCaret, 0)
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles okButton.Click

        ' Both buttons stay disabled while the request runs, so the change cannot be sent twice.
        ' The validation and failure paths below enable them again.
        okButton.IsEnabled = False
        cancelButton.IsEnabled = False


        If TextBoxNickName.Text = "" Then
            MyMsgBox1Riga("Enter UserName")
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            Exit Sub
        End If

        If TextBoxPassword.Text = "" Then
            MyMsgBox1Riga("Enter Password")
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            Exit Sub
        End If

        ' An empty new password shows the same prompt as an empty current password.
        If TextBoxNuovaPassword.Text = "" Then
            MyMsgBox1Riga("Enter Password")
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            Exit Sub
        End If

        Dim UserName As String = TextBoxNickName.Text
        Dim VecchiaPassword As String = TextBoxPassword.Text
        Dim NuovaPassword As String = TextBoxNuovaPassword.Text


        ' Sends the three fields as a url-encoded POST body, with each value passed through
        ' CodificaParametro. The reply is split on Costanti.Separatore1: field 1 is the status and
        ' field 2 is the message.
        Dim results() As String = Split(CallToPhp("https://smsgateway.example/TuaSimIta/ControlPanelConBorsellino/ControlPanelModificaPassword.php", "POST", "UserName=" & CodificaParametro(UserName) & "&VecchiaPassword=" & CodificaParametro(VecchiaPassword) & "&NuovaPassword=" & CodificaParametro(NuovaPassword)), Costanti.Separatore1)
        ' Fewer than three fields counts as a connection failure. This includes the "ERROR" string
        ' that CallToPhp returns on any exception, because it splits into a single element.
        If results.Length < 3 Then
            Try
                Dim win4 As New Msg1opzioni1Riga()
                ' The setting is assigned after the dialog is created but before ShowDialog. That
                ' is enough because Msg1opzioni1Riga reads it in its Loaded handler.
                My.Settings.Messaggio1Riga = "Server Connection Error"
                win4.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                Exit Sub
            End Try
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            Exit Sub
        End If

        ' The comparison ignores case, so "OK" also counts as success.
        If results(1).ToLower = "ok" Then
            Try
                Dim win4 As New Msg1opzioni1Riga()
                ' The stored password is replaced only after the server confirms the change.
                My.Settings.Password = NuovaPassword
                My.Settings.Messaggio1Riga = "La Password è stata cambiata"
                win4.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                Exit Sub
            End Try
            ' Setting DialogResult to True closes the window, and the caller's ShowDialog returns
            ' True.
            Me.DialogResult = True
            Exit Sub
        End If

        Dim MyMsg1win As New Msg1opzioni1Riga()
        MyMsg1win.Owner = Me
        Try
            ' Any other status shows the server's message from field 2 and leaves the window open
            ' for another attempt.
            My.Settings.Messaggio1Riga = results(2)
            MyMsg1win.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
        okButton.IsEnabled = True
        cancelButton.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Shows a one-line message modally over this window. The text is passed through
    ''' My.Settings.Messaggio1Riga.
    ''' </summary>
    Private Sub MyMsgBox1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim dlg As New Msg1opzioni1Riga()
        dlg.Owner = Me
        Try
            dlg.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
        End Try

    End Sub

    ''' <summary>
    ''' Sends data to url with the given method and returns the whole response body as a string. It
    ''' returns "ERROR" if anything throws, including HTTP error statuses raised by GetResponse.
    ''' </summary>
    Public Function CallToPhp(ByVal url As String, _
                               ByVal method As String, _
                               ByVal data As String) _
                        As Object

        Try

            Dim request As WebRequest = WebRequest.Create(url)
            ' Set the Method property of the request to POST.
            request.Method = method
            ' Create POST data and convert it to a byte array.
            Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            ' Set the ContentType property of the WebRequest.
            request.ContentType = "application/x-www-form-urlencoded"
            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = byteArray.Length
            ' Get the request stream.
            Dim dataStream As Stream = request.GetRequestStream()
            ' Write the data to the request stream.
            dataStream.Write(byteArray, 0, byteArray.Length)
            ' Close the Stream object.
            dataStream.Close()
            ' Get the response.
            Dim response As WebResponse = request.GetResponse()
            ' Get the stream containing content returned by the server.
            dataStream = response.GetResponseStream()
            ' Open the stream using a StreamReader for easy access.
            Dim reader As New StreamReader(dataStream)
            ' Read the content.
            Dim responseFromServer As String = reader.ReadToEnd()
            ' Clean up the streams.
            reader.Close()
            dataStream.Close()
            response.Close()

            Return responseFromServer
        Catch ex As Exception
            ' A server reply that is literally "ERROR" looks the same as a failure to the caller.
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Closing with False tells the caller's ShowDialog that the change was not confirmed.
    ''' </summary>
    Private Sub cancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cancelButton.Click
        Me.DialogResult = False
    End Sub

    Private Sub TextBoxPassword_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles TextBoxPassword.TextChanged
        Dim newText As String = TextBoxPassword.Text
        Dim charText As String
        Dim oldSelectionStart As Integer = TextBoxPassword.SelectionStart
        Dim movedCaret As Integer = 0
        For stringPosition As Integer = 0 To TextBoxPassword.Text.Length - 1
            charText = TextBoxPassword.Text.Substring(stringPosition, 1)
            If Costanti.charactersAllowed.Contains(charText) = False Then
                newText = newText.Replace(charText, String.Empty)
                movedCaret += 1
            End If
        Next stringPosition
        If movedCaret > oldSelectionStart Then movedCaret = oldSelectionStart
        TextBoxPassword.Text = newText
        TextBoxPassword.Select(oldSelectionStart - movedCaret, 0)
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TextBoxNickName.Focus()
    End Sub

    ''' <summary>
    ''' Pressing Enter moves focus from user name to old password to new password, then back to user
    ''' name. Enter never submits.
    ''' </summary>
    Private Sub TextBoxNickName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxNickName.KeyDown
        If e.Key = Key.Enter Then
            TextBoxPassword.Focus()
        End If
    End Sub

    Private Sub TextBoxPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxPassword.KeyDown
        If e.Key = Key.Enter Then
            TextBoxNuovaPassword.Focus()
        End If
    End Sub

    Private Sub TextBoxNuovaPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxNuovaPassword.KeyDown
        If e.Key = Key.Enter Then
            TextBoxNickName.Focus()
        End If
    End Sub



End Class
