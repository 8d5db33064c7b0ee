' Lets a user ask the server to resend the registration PIN to a mobile number and, on success,
' opens the window that completes the registration. The number box strips non-numeric characters
' as it changes. The OK handler checks the number is present and at least nine characters long,
' then posts it with the platform name through CallToPhp. The reply is split on
' Costanti.Separatore1: its second field is the status, and its third is either an error text or a
' numeric outcome code. Each message's text is stored in My.Settings.Messaggio1Riga just before
' its dialog is shown.
Imports System.Text
Imports System.Net
Imports System.IO


Public Class RecuperoPinRegistrazione

    ''' <summary>
    ''' Joins the three paragraphs of the explanation with vbCr and puts the caret in the number box
    ''' so the user can type at once.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim messaggio As String = "Il recupero del PIN per la certificazione del cellulare è utile solo nel caso Tu abbia smarrito quello che ti è stato inviato senza aver prima completato l'operazione di registrazione." & vbCr
        messaggio = messaggio + "Senza questo PIN infatti non potresti più registrarti con lo stesso UserName e lo stesso numero di cellulare usato durante la prima registrazione." & vbCr
        messaggio = messaggio + "Inserisci il Tuo numero di cellulare nella casella sottostante e ti verrà nuovamente inviato il codice PIN che ti permetterà di completare la tua registrazione"
        Me.textBox.Text = messaggio
        Me.TextBoxNumCell.Focus()
    End Sub

    ''' <summary>
    ''' In this handler, only a completed registration sets DialogResult. Every other path returns
    ''' and leaves the window open.
    ''' </summary>
    Private Sub buttonOK_Click(sender As Object, e As RoutedEventArgs) Handles buttonOK.Click
        If Me.TextBoxNumCell.Text = "" Then
            Try
                Dim mess = New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Numero di Cellulare non immesso"
                mess.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
        ' Only the length is checked here, because the TextChanged filter already limits the box
        ' to characters IsNumeric accepts.
        If Me.TextBoxNumCell.Text.Length < 9 Then
            Try
                Dim mess = New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Controlla il numero di Cellulare immesso"
                mess.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
        Dim numCelldaPin = Me.TextBoxNumCell.Text
        ' The body is built by plain concatenation, which works for the number because the filter
        ' leaves only digits in it.
        Dim SplitResultado() As String = Split(CallToPhp("https://pin-service.example/TuaSimIta/ControlPanelConBorsellino/CtrPanelRecuperoPin.php", "POST", "NumeroCellulare=" & numCelldaPin & "&nomePiattaforma=" & Costanti.Piattaforma), Costanti.Separatore1)
        ' Split returns a single element when the separator is absent, so any reply without the
        ' separator ends here.
        If SplitResultado.Length < 2 Then
            Try
                Dim mess = New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                mess.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
        Dim esito As String = SplitResultado(1)
        If esito.ToLower = "errore" Then
            Dim mess = New Msg1opzioni1Riga
            mess.Owner = Me
            Try
                ' If the reply has no third field, the index error is caught and MsgBox shows its
                ' text.
                My.Settings.Messaggio1Riga = SplitResultado(2)
                mess.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
        ElseIf esito.ToLower = "ok" Then
            Dim esito1 As String = SplitResultado(2)
            ' Code 0 is the only outcome that moves on to completing the registration.
            If esito1 = "0" Then
                Dim mess = New Msg1OpzioneMultiRiga
                mess.Owner = Me
                My.Settings.Messaggio1Riga = "OK. Il PIN è stato inviato con un Sms al Tuo cellulare"
                mess.ShowDialog()
                Dim complRegFinestra As New CompletaRegDopoRecuperoPin
                complRegFinestra.Owner = Me
                Try
                    complRegFinestra.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                    Exit Sub
                End Try
                ' Passes success upward: setting DialogResult closes this window when it was
                ' opened with ShowDialog.
                If complRegFinestra.DialogResult = True Then
                    Me.DialogResult = True
                End If
                Exit Sub
            End If
            ' Codes 1 to 3 each show their message and return. Any other code, or a status other
            ' than errore or ok, shows nothing.
            If esito1 = "1" Then
                Dim mess = New Msg1OpzioneMultiRiga
                mess.Owner = Me
                My.Settings.Messaggio1Riga = "Il numero di cellulare immesso non è presente negli archivi"
                mess.ShowDialog()
                Exit Sub
            End If
            If esito1 = "2" Then
                Dim mess = New Msg1OpzioneMultiRiga
                mess.Owner = Me
                My.Settings.Messaggio1Riga = "Con il numero immesso è già stata completata una registrazione. Puoi richiedere l'Account nella finestra del Login"
                mess.ShowDialog()
                Exit Sub
            End If
            If esito1 = "3" Then
                Dim mess = New Msg1opzioni1Riga
                mess.Owner = Me
                My.Settings.Messaggio1Riga = "Errore lettura Archivi"
                mess.ShowDialog()
                Exit Sub
            End If
        End If
    End Sub

    Private Sub buttonCancel_Click(sender As Object, e As RoutedEventArgs) Handles buttonCancel.Click
        ' Closes with a False result when the window was opened with ShowDialog.
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object. Callers get the whole response body,
    ''' or the text ERROR for any exception, including the WebException raised for an HTTP error
    ''' status.
    ''' </summary>
    Public Function CallToPhp(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim request As WebRequest = WebRequest.Create(url)

            request.Method = method


            Dim encoding As Encoding = Encoding.UTF8
            Dim byteData() As Byte = encoding.GetBytes(data)

            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength counts encoded bytes, not characters; in UTF-8, è takes two bytes.
            request.ContentLength = byteData.Length

            Dim writeStream As Stream = request.GetRequestStream()

            writeStream.Write(byteData, 0, byteData.Length)
            ' All ContentLength bytes are written and the stream closed before GetResponse is
            ' called.
            writeStream.Close()

            Dim response As WebResponse = request.GetResponse()

            ' The same variable is reused for the response stream, which is closed along with the
            ' reader and the response.
            writeStream = response.GetResponseStream()

            Dim reader As New System.IO.StreamReader(writeStream)

            Dim webResponseString As String = reader.ReadToEnd()

            reader.Close()
            writeStream.Close()
            response.Close()
            Return webResponseString
        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function


    ''' <summary>
    ''' Replace drops every copy of a rejected character at once. toRemove never exceeds 1, so the
    ''' caret moves back one place however many characters were removed.
    ''' </summary>
    Private Sub TextBoxNumCell_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxNumCell.TextChanged
        Dim inputText As String = Me.TextBoxNumCell.Text
        Dim currentCharacter As String
        Dim startPosition As Integer = Me.TextBoxNumCell.SelectionStart
        Dim toRemove As Integer = 0
        For i As Integer = 0 To (Me.TextBoxNumCell.Text.Length - 1)
            currentCharacter = Me.TextBoxNumCell.Text.Substring(i, 1)
            If Not IsNumeric(currentCharacter) Then
                inputText = inputText.Replace(currentCharacter, String.Empty)
                toRemove = 1
            End If
        Next
        Me.TextBoxNumCell.Text = inputText
        ' Typing a after 12 in 123 gives 12a3 with SelectionStart 3; the text becomes 123 and the
        ' caret lands at 2, between 12 and 3.
        Me.TextBoxNumCell.Select(startPosition - toRemove, 0)
    End Sub

End Class
