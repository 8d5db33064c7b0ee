' Recovers an account by email. After a rough address check, okButton_Click posts the address and
' platform name with CallToPhp and splits the reply on Costanti.Separatore1. It reads field 1 as
' the status and field 2 as the server's message. Only an "ok" status closes the window with
' DialogResult True; every other outcome shows a message through the shared Messaggio1Riga setting
' and leaves the window open for another try.
Imports System.Windows
Imports System.Windows.Documents

Public Class RecuperaPassword
    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles okButton.Click
        Dim str As String = TextBoxEmail.Text
        ' Only requires both characters somewhere in the text, so "a.b@c" passes while "a@b" is
        ' refused.
        If (TextBoxEmail.Text.Contains("@") And TextBoxEmail.Text.Contains(".")) Then
            Dim arrMsg() As String
            ' The body is form-encoded as IndirizzoEmail=<encoded
            ' address>&nomePiattaforma=<platform>.
            arrMsg = Split(CallToPhp("https://messaging.example/ControlPanelConBorsellino/ControlPanelRecuperaAccount.php", "POST", "IndirizzoEmail=" & CodificaParametro(str) & "&nomePiattaforma=" & Costanti.Piattaforma), Costanti.Separatore1)
            ' Fewer than three fields is shown as a connection error whatever the reply said; this
            ' covers the "ERROR" string CallToPhp returns on failure when that string holds no
            ' separator.
            If arrMsg.Length < 3 Then
                Try
                    Dim w As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Errore di connessione al Server"
                    w.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                End Try
            Else
                ' The comparison ignores case, so "OK" and "Ok" also count as success.
                If arrMsg(1).ToLower = "ok" Then
                    Try
                        Dim w As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "L'account richiesto è stato inviato al tuo indirizzo email"
                        w.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                        ' If the confirmation cannot be shown, DialogResult is left unset and the
                        ' window stays open.
                        Exit Sub
                    End Try
                    Me.DialogResult = True
                Else
                    Dim w As New Msg1opzioni1Riga
                    w.Owner = Me
                    Try
                        ' The third field is the server's own explanation; the window stays open
                        ' so the address can be corrected.
                        My.Settings.Messaggio1Riga = arrMsg(2)
                        w.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                    End Try
                End If
            End If
        Else
            MyMsgBox1Riga("Controlla la email immessa")
        End If
    End Sub

    Private Sub MyMsgBox1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim w As New Msg1opzioni1Riga
        w.Owner = Me
        Try
            w.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub
    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cancelButton.Click
        Me.DialogResult = False
    End Sub
    ''' <summary>
    ''' The instructions replace the RichTextBox document on each load, and focus moves to the email
    ''' box.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim flowDocument As New FlowDocument()
        Dim r As New Run("Immetti l'indirizzo email con cui ti sei registrato. Lì riceverai i dati del tuo account")
        Dim p As New Paragraph()
        p.Inlines.Add(r)
        flowDocument.Blocks.Add(p)
        Me.RichTextBox1.Document = flowDocument
        TextBoxEmail.Focus()
    End Sub
    ''' <summary>
    ''' Sends data as a UTF-8 form body to url and returns the whole reply as text. The body is
    ''' written for any method. Any exception, including connection failures and the HTTP error
    ''' statuses raised by GetResponse, becomes the string "ERROR" instead of reaching the caller.
    ''' The function is declared without a return type, so it returns Object.
    ''' </summary>
    Public Function CallToPhp(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim objRequest As System.Net.WebRequest
            Dim objResponse As System.Net.WebResponse
            Dim objStreamReader As System.IO.StreamReader
            Dim objStream As System.IO.Stream
            objRequest = System.Net.WebRequest.Create(url)
            objRequest.Method = method 'Eg POST, GET
            Dim encoding As New System.Text.UTF8Encoding()
            Dim postData As Byte() = encoding.GetBytes(data)
            objRequest.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is the byte count, not the character count: an address containing "è"
            ' adds two bytes for that letter.
            objRequest.ContentLength = postData.Length
            objStream = objRequest.GetRequestStream()
            objStream.Write(postData, 0, postData.Length)
            objStream.Close()
            objResponse = objRequest.GetResponse()
            objStream = objResponse.GetResponseStream()
            objStreamReader = New System.IO.StreamReader(objStream)
            Dim pageContent As String = objStreamReader.ReadToEnd()
            objStreamReader.Close()
            objStream.Close()
            objResponse.Close()
            Return pageContent
        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function

    Private Sub TextBoxEmail_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxEmail.TextChanged

    End Sub
End Class
