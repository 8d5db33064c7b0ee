Imports System.Web
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Dialog that lets the user replace the custom sender with one of the approved aliases. On load it
''' asks the server for the current sender and the alias list, then shows up to ten radio buttons.
''' OK validates the choice, asks for confirmation and posts it back. Server replies are split on
''' Costanti.Separatore1: part 1 is the status word, and the parts after it carry the message or the
''' data.
''' </summary>
Public Class SelezionaAlias
    ''' <summary>
    ''' Current sender as sent by the server in part 2 of an "ok" reply. Button_OK_Click compares
    ''' the chosen alias against it. It stays Nothing when the load reply was not "ok".
    ''' </summary>
    Dim MittentePersonalizzatoAttuale As String
    ''' <summary>
    ''' Raw comma-separated alias list from part 3 of the "ok" reply, or the exact sentinel
    ''' "AliasNonDisponibili" when the account has none. The loader trims and splits it in place.
    ''' </summary>
    Dim ElencoAliasDisponibili As String
    ''' <summary>
    ''' Alias picked in Button_OK_Click, read from the label of the checked radio button; "" means
    ''' nothing was checked.
    ''' </summary>
    Dim scelta As String
    ''' <summary>
    ''' Runs once when the window loads. It fetches the current sender and the aliases, then either
    ''' closes the dialog (server error, or no aliases) or fills radio slots 1..n. Credentials come
    ''' from My.Settings and are URL-encoded so characters such as &amp; or = cannot break the form
    ''' body.
    ''' </summary>
    Private Sub ImpostaMittente_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImpostaMittente.Loaded

        Dim ParteDestra As String

        Dim str() As String
        ' Part 0 of the split reply is never read; the status is always taken from part 1.
        str = Split(PHP("https://sms-gateway.example/TuaSimIta/ControlPanelConBorsellino/GetMittentePersonalizzatoAttuale.php", "POST", "UserName=" + WebUtility.UrlEncode(My.Settings.NickName) + "&Password=" + WebUtility.UrlEncode(My.Settings.Password)), Costanti.Separatore1)

        ' A reply with no separator, such as the fallback text PHP returns on any exception,
        ' splits into a single element and lands here. This branch does not set DialogResult, so
        ' the window stays open with no radio buttons shown.
        If str.Length < 2 Then
            Try

                Dim Messaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                Messaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
            End Try
        Else
            ParteDestra = str(1)
            ' ToLower makes the status test case-insensitive, so "Errore" and "ERRORE" also match.
            ' The error branch closes the dialog with False; the "no aliases" paths below close it
            ' with True.
            If ParteDestra.ToLower = "errore" Then
                Dim Messaggio1Riga As New Msg1opzioni1Riga()
                ' Only this error box gets this window as Owner. The other message boxes in this
                ' class are shown without one.
                Messaggio1Riga.Owner = Me
                Try
                    ' Part 2 is read inside the Try, so an "errore" reply with only two parts
                    ' raises an index error here. The Catch shows that error and exits, which
                    ' leaves the dialog open.
                    My.Settings.Messaggio1Riga = str(2)
                    Messaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                    Exit Sub
                End Try
                Me.DialogResult = False
                Exit Sub
            End If
            ' An "ok" reply must have at least four parts, because part 3 is read here outside any
            ' Try. With any status other than "ok" or "errore" both fields stay Nothing. In that
            ' case Trim(Nothing) gives "", the split yields zero entries, and flow reaches Case 0.
            If ParteDestra.ToLower = "ok" Then
                MittentePersonalizzatoAttuale = str(2)
                ElencoAliasDisponibili = str(3)
            End If


            lblVecchioMittente.Content = MittentePersonalizzatoAttuale
            ' The sentinel must match exactly; a list that only looks empty, such as ",", is
            ' handled later by Case 0 instead.
            If ElencoAliasDisponibili = "AliasNonDisponibili" Then
                Try
                    Dim Messaggio As New Msg1opzioni2righe()
                    My.Settings.Messaggio1Riga = "Non puoi modificare il Mittente Personalizzato."
                    My.Settings.Messaggio2Riga = "Non hai Alias approvate."
                    Messaggio.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                    Exit Sub
                End Try
                ' True is the same result the Cancel button gives, so the caller closes the dialog
                ' without any change being sent.
                Me.DialogResult = True
            Else
                ' Trim removes only leading and trailing spaces, Replace removes every line feed,
                ' and RemoveEmptyEntries drops empty pieces. For example " A,B,\n" becomes "A,B,"
                ' after Trim and Replace, then {"A","B"}, so n = 2. Carriage returns and spaces
                ' inside an entry are kept, so "A, B" yields "A" and " B".
                Dim separators As Char() = New Char() {","}
                ElencoAliasDisponibili = Trim(ElencoAliasDisponibili)
                ElencoAliasDisponibili = ElencoAliasDisponibili.Replace(vbLf, String.Empty)
                Dim Alias_() As String = ElencoAliasDisponibili.Split(separators, StringSplitOptions.RemoveEmptyEntries)
                Dim n As Integer = Alias_.Count
                ' Only ten radio slots exist. A list of 12 aliases gives n = 10, and the last two
                ' are never offered.
                If n > 10 Then n = 10
                ' Each case fills slots 1..n with Alias_(0)..Alias_(n-1) and makes both the radio
                ' button and its label visible. Slots above n are not touched here, so they keep
                ' whatever visibility the markup gives them. Button_OK_Click reads the choice back
                ' from these labels.
                Select Case n
                    ' Reached when the list held only commas, spaces or line feeds, or when the
                    ' reply status was neither "ok" nor "errore". The user sees the same message
                    ' as for the "AliasNonDisponibili" sentinel.
                    Case 0
                        Try
                            Dim Messaggio As New Msg1opzioni2righe()
                            My.Settings.Messaggio1Riga = "Non puoi modificare il Mittente Personalizzato."
                            My.Settings.Messaggio2Riga = "Non hai Alias approvate."
                            Messaggio.ShowDialog()
                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                            Exit Sub
                        End Try
                        Me.DialogResult = True
                    ' From here on, case k repeats the previous case and adds slot k, so case 3
                    ' shows slots 1, 2 and 3.
                    Case 1
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible
                    Case 2
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible
                    Case 3
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible
                    Case 4
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible
                    Case 5
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible

                        labelRadio5.Content = Alias_(4)
                        radioButton5.Visibility = Windows.Visibility.Visible
                        labelRadio5.Visibility = Windows.Visibility.Visible
                    Case 6
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible

                        labelRadio5.Content = Alias_(4)
                        radioButton5.Visibility = Windows.Visibility.Visible
                        labelRadio5.Visibility = Windows.Visibility.Visible

                        labelRadio6.Content = Alias_(5)
                        radioButton6.Visibility = Windows.Visibility.Visible
                        labelRadio6.Visibility = Windows.Visibility.Visible
                    Case 7
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible

                        labelRadio5.Content = Alias_(4)
                        radioButton5.Visibility = Windows.Visibility.Visible
                        labelRadio5.Visibility = Windows.Visibility.Visible

                        labelRadio6.Content = Alias_(5)
                        radioButton6.Visibility = Windows.Visibility.Visible
                        labelRadio6.Visibility = Windows.Visibility.Visible

                        labelRadio7.Content = Alias_(6)
                        radioButton7.Visibility = Windows.Visibility.Visible
                        labelRadio7.Visibility = Windows.Visibility.Visible
                    Case 8
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible

                        labelRadio5.Content = Alias_(4)
                        radioButton5.Visibility = Windows.Visibility.Visible
                        labelRadio5.Visibility = Windows.Visibility.Visible

                        labelRadio6.Content = Alias_(5)
                        radioButton6.Visibility = Windows.Visibility.Visible
                        labelRadio6.Visibility = Windows.Visibility.Visible

                        labelRadio7.Content = Alias_(6)
                        radioButton7.Visibility = Windows.Visibility.Visible
                        labelRadio7.Visibility = Windows.Visibility.Visible

                        labelRadio8.Content = Alias_(7)
                        radioButton8.Visibility = Windows.Visibility.Visible
                        labelRadio8.Visibility = Windows.Visibility.Visible
                    Case 9
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible

                        labelRadio5.Content = Alias_(4)
                        radioButton5.Visibility = Windows.Visibility.Visible
                        labelRadio5.Visibility = Windows.Visibility.Visible

                        labelRadio6.Content = Alias_(5)
                        radioButton6.Visibility = Windows.Visibility.Visible
                        labelRadio6.Visibility = Windows.Visibility.Visible

                        labelRadio7.Content = Alias_(6)
                        radioButton7.Visibility = Windows.Visibility.Visible
                        labelRadio7.Visibility = Windows.Visibility.Visible

                        labelRadio8.Content = Alias_(7)
                        radioButton8.Visibility = Windows.Visibility.Visible
                        labelRadio8.Visibility = Windows.Visibility.Visible

                        labelRadio9.Content = Alias_(8)
                        radioButton9.Visibility = Windows.Visibility.Visible
                        labelRadio9.Visibility = Windows.Visibility.Visible
                    ' n is capped at 10 above, so this is the largest case; there is no Case Else.
                    Case 10
                        labelRadio1.Content = Alias_(0)
                        radioButton1.Visibility = Windows.Visibility.Visible
                        labelRadio1.Visibility = Windows.Visibility.Visible

                        labelRadio2.Content = Alias_(1)
                        radioButton2.Visibility = Windows.Visibility.Visible
                        labelRadio2.Visibility = Windows.Visibility.Visible

                        labelRadio3.Content = Alias_(2)
                        radioButton3.Visibility = Windows.Visibility.Visible
                        labelRadio3.Visibility = Windows.Visibility.Visible

                        labelRadio4.Content = Alias_(3)
                        radioButton4.Visibility = Windows.Visibility.Visible
                        labelRadio4.Visibility = Windows.Visibility.Visible

                        labelRadio5.Content = Alias_(4)
                        radioButton5.Visibility = Windows.Visibility.Visible
                        labelRadio5.Visibility = Windows.Visibility.Visible

                        labelRadio6.Content = Alias_(5)
                        radioButton6.Visibility = Windows.Visibility.Visible
                        labelRadio6.Visibility = Windows.Visibility.Visible

                        labelRadio7.Content = Alias_(6)
                        radioButton7.Visibility = Windows.Visibility.Visible
                        labelRadio7.Visibility = Windows.Visibility.Visible

                        labelRadio8.Content = Alias_(7)
                        radioButton8.Visibility = Windows.Visibility.Visible
                        labelRadio8.Visibility = Windows.Visibility.Visible

                        labelRadio9.Content = Alias_(8)
                        radioButton9.Visibility = Windows.Visibility.Visible
                        labelRadio9.Visibility = Windows.Visibility.Visible

                        ' Slot 10 holds the tenth alias, Alias_(9), because the array is
                        ' zero-based.
                        labelRadio10.Content = Alias_(9)
                        radioButton10.Visibility = Windows.Visibility.Visible
                        labelRadio10.Visibility = Windows.Visibility.Visible
                End Select

            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends data as a UTF-8 form-encoded body to url and returns the whole response body as text.
    ''' Any exception returns the literal "ERROR", including a failed connection, a timeout, or the
    ''' WebException that GetResponse raises for an HTTP error status. It is declared without As, so
    ''' the result is Object, and callers pass it to Split through implicit conversion to String.
    ''' </summary>
    Function PHP(url As String, method As String, data As String)
        Try
            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = method
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(data)
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength has to be the byte count, set before the request stream is opened.
            ' With UTF-8 a non-ASCII character takes more than one byte, so "Però" is 4 characters
            ' but 5 bytes.
            request.ContentLength = byteArray.Length
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            ' Closing the request stream finishes the body before GetResponse sends the request
            ' and waits for the reply.
            dataStream.Close()
            Dim response As WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            ' StreamReader uses UTF-8 by default, with byte-order-mark detection, to decode the
            ' reply.
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()
            Return responseFromServer
        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Cancel sets the same True result as the success and "no aliases" paths, so the caller cannot
    ''' tell these outcomes apart from DialogResult alone.
    ''' </summary>
    Private Sub Button_Cancell_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button_Cancell.Click
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Validates the selection, confirms it with the user, and posts it to SetNuovoAlias.php.
    ''' Choosing nothing, re-choosing the current alias, or declining the confirmation leaves the
    ''' dialog open for another try. Every server reply with two or more parts ends with the dialog
    ''' closing.
    ''' </summary>
    Private Sub Button_OK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button_OK.Click
        ' Reset so that a choice from an earlier click cannot carry over.
        scelta = ""
        ' The checks run in slot order and each one overwrites the last, so if several buttons
        ' were checked the highest-numbered slot would win. Label Content is an Object and is
        ' converted to String on assignment.
        If radioButton1.IsChecked Then scelta = labelRadio1.Content
        If radioButton2.IsChecked Then scelta = labelRadio2.Content
        If radioButton3.IsChecked Then scelta = labelRadio3.Content
        If radioButton4.IsChecked Then scelta = labelRadio4.Content
        If radioButton5.IsChecked Then scelta = labelRadio5.Content
        If radioButton6.IsChecked Then scelta = labelRadio6.Content
        If radioButton7.IsChecked Then scelta = labelRadio7.Content
        If radioButton8.IsChecked Then scelta = labelRadio8.Content
        If radioButton9.IsChecked Then scelta = labelRadio9.Content
        If radioButton10.IsChecked Then scelta = labelRadio10.Content
        ' "" is the only value that signals "nothing checked", because the loader drops empty
        ' entries and so never puts an empty alias in a label.
        If scelta = "" Then
            Try
                Dim Messaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Non hai scelto nessun Alias"
                Messaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
            End Try
        Else
            ' The labels hold split, LF-stripped list entries, while MittentePersonalizzatoAttuale
            ' is part 2 of the reply taken as is. The two only match when the text is identical,
            ' so "A" differs from " A".
            If scelta = MittentePersonalizzatoAttuale Then
                Try
                    Dim Messaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Hai scelto l'Alias attualmente già in uso"
                    Messaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                End Try
            Else
                Try
                    ' The two-option box returns its answer through DialogResult; a False result
                    ' ends the handler with this dialog still open.
                    Dim Messaggio2opzioni As New Msg2opzioni1Riga
                    My.Settings.Messaggio1Riga = "Confermi l'Alias scelto: '" + scelta + "' ?"
                    Messaggio2opzioni.ShowDialog()
                    If Not (Messaggio2opzioni.DialogResult) Then Exit Sub
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                    Exit Sub
                End Try

                Dim str() As String
                ' Same credentials as the load request, plus the chosen alias, URL-encoded so that
                ' an alias containing & or = stays a single field.
                str = Split(PHP("https://sms-gateway.example/TuaSimIta/ControlPanelConBorsellino/SetNuovoAlias.php", "POST", "UserName=" + WebUtility.UrlEncode(My.Settings.NickName) + "&Password=" + WebUtility.UrlEncode(My.Settings.Password) + "&NuovoAlias=" + WebUtility.UrlEncode(scelta)), Costanti.Separatore1)
                ' Unlike the load path, a failed connection here closes the dialog with True once
                ' the message has been shown.
                If str.Length < 2 Then
                    Try
                        Dim Messaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Server Connection Error"
                        Messaggio1Riga.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                        Exit Sub
                    End Try
                    Me.DialogResult = True
                    Exit Sub
                End If

                Dim ParteDestra As String
                ' Same reply layout as the load request: part 1 is the status, and part 2 is the
                ' error text when the status is "errore".
                ParteDestra = str(1)
                If ParteDestra.ToLower = "errore" Then
                    Dim Messaggio1Riga As New Msg1opzioni1Riga
                    Messaggio1Riga.Owner = Me
                    Try
                        ' Part 2 is read inside the Try, so an "errore" reply with two parts is
                        ' caught, and the Exit Sub leaves the dialog open.
                        My.Settings.Messaggio1Riga = str(2)
                        Messaggio1Riga.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                        Exit Sub
                    End Try
                    Me.DialogResult = True
                End If
                ' Only "ok" (in any case) shows the success message. Any other status skips it and
                ' still reaches the close below.
                If ParteDestra.ToLower = "ok" Then
                    Try
                        Dim Messaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Nuovo Alias impostato correttamente"
                        Messaggio1Riga.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                        Exit Sub
                    End Try
                End If
                ' Every reply with at least two parts ends here unless one of the message boxes
                ' threw, including a status that is neither "ok" nor "errore".
                Me.DialogResult = True
            End If

        End If

    End Sub

End Class
