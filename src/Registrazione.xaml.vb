Imports System.IO
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Collects a new account's user name, password, mobile number and e-mail (typed twice) in a modal
''' WPF window and registers it through two form-encoded POST requests. Each text box's TextChanged
''' handler strips disallowed characters as they are typed and keeps the caret near where it was,
''' and Enter moves focus down the fields. OK_Click validates the fields in order, posts them with
''' CallToPhp and splits the reply on Costanti.Separatore1. Every message reaches Msg1opzioni1Riga
''' or Msg1OpzioneMultiRiga through My.Settings.Messaggio1Riga, set before ShowDialog, and
''' DialogResult reports the outcome.
''' </summary>
Public Class Registrazione


    ''' <summary>
    ''' Removes every character not in Costanti.charactersAllowed and puts the caret back, shifted
    ''' left by the number removed. Replace drops all copies of a bad character at once, but the
    ''' loop walks the unchanged Text, so each copy is still counted. Example: "ab#c" with the caret
    ''' at 3 loses one character, and the caret goes to 2.
    ''' </summary>
    Private Sub TextBoxUserName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxUserName.TextChanged

        Dim textHolder As String
        textHolder = Me.TextBoxUserName.Text
        Dim currentCharacter As String
        Dim positionHolder As Integer = Me.TextBoxUserName.SelectionStart
        Dim removalCount As Integer = 0

        For counter As Integer = 0 To TextBoxUserName.Text.Length - 1
            currentCharacter = TextBoxUserName.Text.Substring(counter, 1)
            If Not Costanti.charactersAllowed.Contains(currentCharacter) Then
                textHolder = textHolder.Replace(currentCharacter, String.Empty)
                removalCount += 1
            End If
        Next

        ' Clamp so the new caret is never negative: for "#a#" with the caret at 1, two removals
        ' are cut to 1 and the caret lands at 0.
        If removalCount > positionHolder Then
            removalCount = positionHolder
        End If

        ' Assigning Text raises TextChanged again; that nested pass finds only allowed characters
        ' and removes nothing.
        Me.TextBoxUserName.Text = textHolder
        Me.TextBoxUserName.Select(positionHolder - removalCount, 0)

    End Sub

    ''' <summary>
    ''' Same filter and caret handling as the user name box, using the same
    ''' Costanti.charactersAllowed set.
    ''' </summary>
    Private Sub TextBoxPassword_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxPassword.TextChanged


        Dim textHolder As String
        textHolder = Me.TextBoxPassword.Text
        Dim currentCharacter As String
        Dim positionHolder As Integer = Me.TextBoxPassword.SelectionStart
        Dim removalCount As Integer = 0

        For counter As Integer = 0 To TextBoxPassword.Text.Length - 1
            currentCharacter = TextBoxPassword.Text.Substring(counter, 1)
            If Not Costanti.charactersAllowed.Contains(currentCharacter) Then
                textHolder = textHolder.Replace(currentCharacter, String.Empty)
                removalCount += 1
            End If
        Next

        If removalCount > positionHolder Then
            removalCount = positionHolder
        End If

        Me.TextBoxPassword.Text = textHolder
        Me.TextBoxPassword.Select(positionHolder - removalCount, 0)

    End Sub

    ''' <summary>
    ''' Sends data as an application/x-www-form-urlencoded body to url with the given method and
    ''' returns the whole reply as a string. Any exception, from connecting through reading, is
    ''' caught and turned into the literal "ERROR", which callers see as a reply with too few parts
    ''' when it holds no separator.
    ''' </summary>
    Function CallToPhp(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim request As WebRequest = WebRequest.Create(url)

            ' Set the Method property of the request to POST.
            request.Method = method
            ' Create POST data and convert it to a byte array.
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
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
            ' End of POST code

            Return responseFromServer

        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        ' Setting DialogResult closes a window opened with ShowDialog and hands False back to the
        ' caller.
        DialogResult = False
    End Sub
    ''' <summary>
    ''' Checks the fields in a fixed order and stops at the first failure, showing one message and
    ''' leaving the window open for correction; only when every check passes does it contact the
    ''' server. If showing a message window throws, a system-modal MsgBox reports the exception
    ''' instead.
    ''' </summary>
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles OK.Click

        If (TextBoxUserName.Text = "") Then

            Try
                Dim finestraMessaggio As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "UserName non immesso"
                finestraMessaggio.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
            End Try

        ElseIf (TextBoxPassword.Text = "") Then

            Try
                Dim finestraMessaggio As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Immetti Password"
                finestraMessaggio.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
            End Try


        ElseIf TextBoxNumCell.Text.Length < 2 Then
            ' Only digits reach this box, so this rejects numbers with fewer than two digits.
            Try
                Dim finestraMessaggio As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Controlla il numero di cellulare immesso"
                finestraMessaggio.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
            End Try

        ElseIf TextBoxEmail.Text = "" Or Not TextBoxEmail.Text.Contains("@") Or Not TextBoxEmail.Text.Contains(".") Then
            ' Only the presence of "@" and "." anywhere in the text is checked, so "a.@" passes.
            Try
                Dim finestraMessaggio As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Controlla il valore della e-mail immessa"
                finestraMessaggio.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
            End Try
        ElseIf Not (TextBoxEmail.Text = email_Copy.Text) Then
            ' The confirmation box must hold the same text as the e-mail box.
            Try
                Dim finestraMessaggio As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Il valore delle mail immesse non sono uguali"
                finestraMessaggio.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
            End Try

        Else

            Dim userName As String
            Dim password As String
            Dim email As String
            Dim numeroCellulare As String

            userName = TextBoxUserName.Text
            password = TextBoxPassword.Text
            email = TextBoxEmail.Text
            numeroCellulare = TextBoxNumCell.Text


            ' Field values are joined into the form body as typed, with no encoding, so the
            ' character filters on the boxes decide what can reach the server; the reply is split
            ' on Costanti.Separatore1 into positional parts.
            Dim risposta As String() = Split(CallToPhp("https://portal.example/ControlPanelRegisterNuovo.php", "POST", "UserName=" + userName + "&Password=" + password + "&Email=" + email + "&NumeroCellulare=" + numeroCellulare + "&nomePiattaforma=" + Costanti.Piattaforma), Costanti.Separatore1)

            ' Fewer than two parts means there is no status part; Return leaves the window open so
            ' the user can try again.
            If risposta.Length < 2 Then
                Try
                    Dim finestraMessaggio As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    finestraMessaggio.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
                End Try
                Return
            End If

            ' Part 0 is not used; part 1 is the status, lower-cased and matched as "ok", "errore"
            ' or anything else.
            Dim response = risposta(1)
            If response.ToLower = "ok" Then

                ' On "ok", parts 2 to 5 carry the pin, user name, password and e-mail returned by
                ' the server, and these values, not the typed ones, are what go to InvioEmail.php.
                Dim pinDiRegistrazione = risposta(2)
                userName = risposta(3)
                password = risposta(4)
                email = risposta(5)

                'Here I send the e-mail
                Dim risposta2 As String() = Split(CallToPhp("https://portal.example/InvioEmail.php", "POST", "PinDiRegistrazione=" + pinDiRegistrazione + "&UserName=" + userName + "&Email=" + email + "&Password=" + password), Costanti.Separatore1)

                ' Returning here keeps the window open, although the first request has already
                ' been answered with "ok".
                If risposta2.Length < 2 Then
                    Try
                        Dim finestraMessaggio As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Server Connection Error"
                        finestraMessaggio.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
                    End Try
                    Return
                End If


                ' The confirmation text, with vbCr breaks, is shown in Msg1OpzioneMultiRiga; if
                ' showing it fails, the window closes with False instead of True.
                Try
                    Dim finestraMessaggio As New Msg1OpzioneMultiRiga
                    Dim msg1 = "I Dati immessi sono stati registrati nei nostri DataBase." + vbCr + "Una email è stata inviata al Tuo indirizzo email con le istruzioni per completare la registrazione ed attivare il Tuo account." + vbCr + vbCr
                    Dim msg2 = "Se non completi la registrazione, seguendo le istruzioni fornite nella email che ti è stata inviata, l'account con cui ti sei registrato non potrà essere usato"
                    My.Settings.Messaggio1Riga = msg1 + msg2
                    finestraMessaggio.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
                    DialogResult = False
                    Return
                End Try

                ' Reached only after both replies had at least two parts and the confirmation was
                ' shown.
                DialogResult = True

            ElseIf response.ToLower = "errore" Then
                ' An "errore" status shows the server's text from part 2 in a window owned by this
                ' one and sets no DialogResult, so the user can change the fields and press OK
                ' again.
                Dim msg1Riga As New Msg1opzioni1Riga
                msg1Riga.Owner = Me
                Try
                    My.Settings.Messaggio1Riga = risposta(2)
                    msg1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
                End Try

            Else
                ' Any other status shows part 2 in the multi-line window and then closes this
                ' window with False.
                Dim msgMulti As New Msg1OpzioneMultiRiga
                msgMulti.Owner = Me
                Try
                    My.Settings.Messaggio1Riga = risposta(2)
                    msgMulti.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground, Nothing)
                End Try
                DialogResult = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Keeps only characters that IsNumeric accepts one at a time, with the same caret adjustment
    ''' and clamping as the user name box.
    ''' </summary>
    Private Sub TextBoxNumCell_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxNumCell.TextChanged

        Dim textHolder As String
        textHolder = Me.TextBoxNumCell.Text
        Dim currentCharacter As String
        Dim positionHolder As Integer = Me.TextBoxNumCell.SelectionStart
        Dim removalCount As Integer = 0

        For counter As Integer = 0 To TextBoxNumCell.Text.Length - 1
            currentCharacter = TextBoxNumCell.Text.Substring(counter, 1)
            If Not IsNumeric(currentCharacter) Then
                textHolder = textHolder.Replace(currentCharacter, String.Empty)
                removalCount += 1
            End If
        Next

        If removalCount > positionHolder Then
            removalCount = positionHolder
        End If

        Me.TextBoxNumCell.Text = textHolder
        Me.TextBoxNumCell.Select(positionHolder - removalCount, 0)


    End Sub

    ''' <summary>
    ''' Puts the caret in the user name box when the window opens.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        TextBoxUserName.Focus()
    End Sub

    ''' <summary>
    ''' Enter moves focus down the chain user name, password, mobile number, e-mail, confirmation,
    ''' OK.
    ''' </summary>
    Private Sub TextBoxUserName_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TextBoxUserName.KeyDown
        If e.Key = Key.Enter Then
            TextBoxPassword.Focus()
        End If
    End Sub

    Private Sub TextBoxPassword_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TextBoxPassword.KeyDown
        If e.Key = Key.Enter Then
            TextBoxNumCell.Focus()
        End If
    End Sub

    Private Sub TextBoxNumCell_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TextBoxNumCell.KeyDown
        If e.Key = Key.Enter Then
            TextBoxEmail.Focus()
        End If
    End Sub

    Private Sub TextBoxEmail_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TextBoxEmail.KeyDown
        If e.Key = Key.Enter Then
            email_Copy.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The chain ends by moving focus to OK; it does not submit.
    ''' </summary>
    Private Sub email_Copy_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles email_Copy.KeyDown
        If e.Key = Key.Enter Then
            OK.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Filters the confirmation box to ASCII letters, digits and "@", ".", "-", "_", with the same
    ''' caret handling as the user name box.
    ''' </summary>
    Private Sub email_Copy_TextChanged(sender As Object, e As TextChangedEventArgs) Handles email_Copy.TextChanged

        Dim validCharacter As String
        validCharacter = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz1234567890@.-_"

        Dim textHolder As String
        textHolder = Me.email_Copy.Text
        Dim currentCharacter As String
        Dim positionHolder As Integer = Me.email_Copy.SelectionStart
        Dim removalCount As Integer = 0

        For counter As Integer = 0 To email_Copy.Text.Length - 1
            currentCharacter = email_Copy.Text.Substring(counter, 1)
            If Not validCharacter.Contains(currentCharacter) Then
                textHolder = textHolder.Replace(currentCharacter, String.Empty)
                removalCount += 1
            End If
        Next

        If removalCount > positionHolder Then
            removalCount = positionHolder
        End If

        Me.email_Copy.Text = textHolder
        Me.email_Copy.Select(positionHolder - removalCount, 0)
    End Sub

    ''' <summary>
    ''' Uses the same inline character set and caret handling as the confirmation box, so both boxes
    ''' strip the same characters and can still match.
    ''' </summary>
    Private Sub TextBoxEmail_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxEmail.TextChanged

        Dim validCharacter As String
        validCharacter = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz1234567890@.-_"

        Dim textHolder As String
        textHolder = Me.TextBoxEmail.Text
        Dim currentCharacter As String
        Dim positionHolder As Integer = Me.TextBoxEmail.SelectionStart
        Dim removalCount As Integer = 0

        For counter As Integer = 0 To TextBoxEmail.Text.Length - 1
            currentCharacter = TextBoxEmail.Text.Substring(counter, 1)
            If Not validCharacter.Contains(currentCharacter) Then
                textHolder = textHolder.Replace(currentCharacter, String.Empty)
                removalCount += 1
            End If
        Next

        If removalCount > positionHolder Then
            removalCount = positionHolder
        End If

        Me.TextBoxEmail.Text = textHolder
        Me.TextBoxEmail.Select(positionHolder - removalCount, 0)

    End Sub
End Class
