Imports System.Data
Imports Microsoft.VisualBasic
Imports System
Imports System.Threading.Thread
Imports System.IO
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class Login
    Dim myPassword As String
    ''' <summary>
    ''' Both buttons are disabled while the input is checked and the server is called. Every failure
    ''' exit that is not in a Catch turns them back on. A successful login instead closes the
    ''' window, because it sets DialogResult on a window opened with ShowDialog.
    ''' </summary>
    Private Sub okButton_Click(sender As Object, e As RoutedEventArgs) Handles okButton.Click
        okButton.IsEnabled = False
        cancelButton.IsEnabled = False
        ' An empty user name or password shows a message through MyMsgBox1Riga and returns before
        ' any settings are written or any request is sent.
        If TextBoxNickName.Text = "" Then
            MyMsgBox1Riga("Enter UserName")
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            Return
        End If
        If TextBoxPassword.Password = "" Then
            MyMsgBox1Riga("Enter Password")
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            Return
        End If

            ' The checkbox decides what MyLogin_Loaded prefills next time. When it is unchecked,
            ' Checked and NickName are cleared, so the next load starts with an empty form.
            If CheckBox1.IsChecked Then
                My.Settings.NickName = TextBoxNickName.Text
                My.Settings.Password = TextBoxPassword.Password
                My.Settings.Checked = True
                My.Settings.Save()
            Else
                My.Settings.Checked = False
                My.Settings.NickName = ""
                My.Settings.Save()
            End If

            Dim User As String = TextBoxNickName.Text
            Dim Password As String = TextBoxPassword.Password
            Dim strDati As String()
            ' The password is escaped with Uri.EscapeDataString so that characters such as & or =
            ' cannot split the form body. The reply is split on Costanti.Separatore1: field 1 is
            ' the status, and on success field 2 is the customer id.
            strDati = Split(CallToPhp("https://panel.example/TuaSimIta/ControlPanelConBorsellino/CtrPanelLoginNuovo.php", "POST", "UserName=" & User & "&Password=" & Uri.EscapeDataString(Password)), Costanti.Separatore1)
            Dim strRisFinal As String
            ' A reply with fewer than two fields has no status. This covers CallToPhp's "ERROR"
            ' fallback whenever that text has no separator in it.
            If strDati.Length < 2 Then
                Try
                    Dim FinestraMessaggio1Riga = New Msg1opzioni1Riga()
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    FinestraMessaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                    Return
                End Try
                My.Settings.Logged = False
                okButton.IsEnabled = True
                cancelButton.IsEnabled = True
                Me.DialogResult = False
                Return
            Else
                strRisFinal = strDati(1)
                ' The status is compared in lower case, so "OK" and "ok" are treated the same. On
                ' success the id and credentials are saved and Logged is set before the dialog
                ' closes with True.
                If strRisFinal.ToLower = "ok" Then
                    Dim idCliente As String = strDati(2)
                    My.Settings.IdCliente = idCliente
                    My.Settings.NickName = User
                    My.Settings.Password = TextBoxPassword.Password
                    My.Settings.Save()
                    My.Settings.Logged = True
                    My.Settings.IdCliente = idCliente
                    Me.DialogResult = True
                    Return
                Else
                    ' Only "errore" gets the wrong-credentials message. Any other status shows
                    ' nothing and falls through to the shared failure exit below.
                    If strRisFinal.ToLower = "errore" Then
                        Dim FinestraMessaggio1Riga = New Msg1opzioni1Riga()
                    FinestraMessaggio1Riga.Owner = Me
                    Try
                        My.Settings.Messaggio1Riga = "UserName o Passord non corrette"
                        FinestraMessaggio1Riga.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                        Return
                    End Try
                    End If

                End If
            End If
            ' This is the shared failure exit: Logged is cleared, the buttons are re-enabled, and
            ' setting DialogResult to False closes the dialog.
            My.Settings.Logged = False
            okButton.IsEnabled = True
            cancelButton.IsEnabled = True
            My.Settings.Logged = False
            Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Sends data as a UTF-8 form-encoded body with the given method and returns the whole response
    ''' text. Any exception, including the WebException that GetResponse raises for an HTTP error
    ''' status, collapses into the string "ERROR".
    ''' </summary>
    Function CallToPhp(url As String, method As String, data As String)
        Try
            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            req.Method = method

            ' Impostazione dei dati da inviare mediante POST  
            Dim postData() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            req.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength must be the byte count, not the character count. For example, "é" is
            ' one character but two UTF-8 bytes.
            req.ContentLength = postData.Length

            'Scrittura su Stream  
            Dim reqStream As IO.Stream = req.GetRequestStream()
            reqStream.Write(postData, 0, postData.Length)
            reqStream.Close()

            'Ricezione del flusso dei dati ricevuti
            Dim resp As System.Net.WebResponse = req.GetResponse()
            ' The request stream variable is reused to hold the response stream once the body has
            ' been sent.
            reqStream = resp.GetResponseStream()
            Dim readerd As IO.StreamReader = New IO.StreamReader(reqStream)
            Dim res As String = readerd.ReadToEnd()
            readerd.Close()
            reqStream.Close()
            resp.Close()
            Return res
        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function

    Private Sub cancelButton_Click(sender As Object, e As RoutedEventArgs) Handles cancelButton.Click
        cancelButton.IsEnabled = True
        ' Setting DialogResult closes the dialog, and False tells the caller that no login
        ' happened.
        Me.DialogResult = False
    End Sub
    ''' <summary>
    ''' When no connection is detected, a message is shown and the window closes with False before
    ''' the user can type. Otherwise the saved credentials are prefilled only when Checked is set.
    ''' </summary>
    Private Sub MyLogin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Me.DialogResult = False
            Return
        End If


        If My.Settings.Checked = False Then
            CheckBox1.IsChecked = False
            TextBoxNickName.Focus()
        Else
            myPassword = My.Settings.Password
            TextBoxNickName.Text = My.Settings.NickName
            TextBoxPassword.Password = My.Settings.Password

            CheckBox1.IsChecked = True
            TextBoxNickName.Focus()
            ' A selection of zero length starting at the nickname's length puts the caret after
            ' the last character.
            TextBoxNickName.Select(My.Settings.NickName.Length, 0)
        End If
    End Sub

    ''' <summary>
    ''' Passes the text through My.Settings.Messaggio1Riga, the setting this class writes before
    ''' every Msg1opzioni1Riga window is shown.
    ''' </summary>
    Private Sub MyMsgBox1Riga(messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim FinestraMessaggio1Riga = New Msg1opzioni1Riga()
        FinestraMessaggio1Riga.Owner = Me
        Try
            FinestraMessaggio1Riga.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Return
        End Try
    End Sub

    Private Sub ModificaPassword_Click(sender As Object, e As RoutedEventArgs) Handles ModificaPassword.Click
        Dim FinestraModificaPassword = New ModificaPassword()
        FinestraModificaPassword.Owner = Me
        Try
            FinestraModificaPassword.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
        End Try
        ' DialogResult is a nullable Boolean, so a window closed without a result counts as False
        ' here. On True the password box is reloaded from My.Settings.Password.
        If FinestraModificaPassword.DialogResult Then
            TextBoxPassword.Password = My.Settings.Password
        End If
    End Sub


    ''' <summary>
    ''' Strips every character that is not in Costanti.charactersAllowed and moves the caret back by
    ''' the number of characters removed. A non-zero Length counts as True.
    ''' </summary>
    Private Sub TextBoxNickName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxNickName.TextChanged
        If TextBoxNickName.Text.Length Then
            Dim editString As String
            Dim temp As String
            editString = TextBoxNickName.Text
            Dim pos As Integer = TextBoxNickName.SelectionStart
            Dim numeroSvuotati As Integer = 0
            ' The loop walks the original text, and numeroSvuotati counts each rejected position.
            ' For example, typing "#" into "ab" gives "ab#" with pos 3; one character is removed
            ' and the caret moves to 2, the end of "ab".
            For i As Integer = 0 To TextBoxNickName.Text.Length - 1
                temp = TextBoxNickName.Text.Substring(i, 1)
                If Costanti.charactersAllowed _
                .Contains(temp) = False Then
                    'String.Replace returns a *new* string
                    editString = editString.Replace(temp, String.Empty)
                    numeroSvuotati += 1
                End If
            Next
            ' The clamp keeps the caret index from going negative. For example, "x#" with pos 0
            ' removes one character, but the caret stays at 0 instead of -1.
            If numeroSvuotati > pos Then numeroSvuotati = pos
            TextBoxNickName.Text = editString
            TextBoxNickName.Select(pos - numeroSvuotati, 0)
        End If
    End Sub


    ''' <summary>
    ''' Opens the RecoverPassword window as a child of this one; an exception raised while it is
    ''' shown is reported in a message box.
    ''' </summary>
    Private Sub RecuperaPassword_Click(sender As Object, e As RoutedEventArgs) Handles RecuperaPassword.Click
        Dim FinestraRecuperaPassword = New RecuperaPassword()
        FinestraRecuperaPassword.Owner = Me
        Try
            FinestraRecuperaPassword.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
        End Try
    End Sub


    ''' <summary>
    ''' Enter in the nickname box moves focus to the password box, so the user can move between the
    ''' fields with the keyboard.
    ''' </summary>
    Private Sub TextBoxNickName_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxNickName.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            TextBoxPassword.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Enter in the password box sends focus back to the nickname box. Every key press here also
    ''' places the nickname caret at the saved nickname's length.
    ''' </summary>
    Private Sub TextBoxPassword_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxPassword.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            TextBoxNickName.Focus()
        End If
        TextBoxNickName.Select(My.Settings.NickName.Length, 0)
    End Sub
End Class
