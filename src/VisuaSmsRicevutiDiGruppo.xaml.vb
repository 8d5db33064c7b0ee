Imports System.Threading
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Public Class VisuaSmsRicevutiDiGruppo
    ''' <summary>
    ''' Group name this window filters by; it must be set before the window loads, and the special
    ''' value compared in Visualizza_Loaded switches to the view of messages from senders found in
    ''' no group.
    ''' </summary>
    Public GruppoScelto As String = ""
    Dim view2 As New CollectionViewSource
    ''' <summary>
    ''' Rows bound to ListView1 through view2; being Shared, one collection serves every instance of
    ''' the window, which is why each load and each reload clears it before adding.
    ''' </summary>
    Public Shared WithEvents myVisuaDati As New System.Collections.ObjectModel.ObservableCollection(Of DatiTabellaIncomingSms)
    ''' <summary>
    ''' Every message parsed from the last server reply by CaricaIncomingSms, before any filtering.
    ''' </summary>
    Private arrDatiIncomingSms As New List(Of DatiIncomingSms)
    ''' <summary>
    ''' The subset of arrDatiIncomingSms kept by the current filter; it is the source of the
    ''' displayed rows.
    ''' </summary>
    Private arrDatiIncomingSmsScelti As New List(Of DatiIncomingSms)
    ''' <summary>
    ''' Ids picked on the UI thread in CancellaSms_Click and read by the background worker in
    ''' DoWork; it is filled completely before the worker starts.
    ''' </summary>
    Private ListaIdSmsDaInviare_PerBackGrownd As New List(Of String)

    Private WithEvents cancellaSmsBackground As BackgroundWorker

    Private Sub Uscita_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Uscita.Click
        ' Setting DialogResult on a window shown as a dialog also closes it.
        Me.DialogResult = True
    End Sub

    Private Sub Visualizza_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Visualizza.Loaded
        ' A fresh worker per load; its DoWork and RunWorkerCompleted handlers attach through
        ' WithEvents when it is assigned.
        cancellaSmsBackground = New BackgroundWorker
        Try
            ' Private view: a message is kept only when its sender matches no contact in any group
            ' of Costanti.datiRubrica.
            If GruppoScelto = "SmsPrivati_1234567890" Then
                Label2.Content = "Sms Privati, non appartenenti a nessun Gruppo"
                myVisuaDati.Clear()
                CaricaIncomingSms()
                Dim indx As Integer = 0
                arrDatiIncomingSmsScelti.Clear()
                For i = 0 To arrDatiIncomingSms.Count - 1
                    Dim trovato As Boolean = False
                    Dim ricevutoDa As String = arrDatiIncomingSms(i).Address.Trim()
                    For indx = 0 To Costanti.datiRubrica.Count - 1
                        For s = 0 To Costanti.datiRubrica(indx).ElencoContatti.Count - 1
                            ' Numbers are compared on their last nine characters only, so prefixes
                            ' are ignored: "+393331234567" and "3331234567" both end in
                            ' "331234567" and match.
                            If (Strings.Right(Costanti.datiRubrica(indx).ElencoContatti(s).PhoneNumber.Trim(), 9) = Strings.Right(ricevutoDa, 9)) Then
                                trovato = True
                                ' This leaves only the contact loop; the check on trovato below
                                ' then leaves the group loop too, so the search stops at the first
                                ' match.
                                Exit For
                            End If
                        Next
                        If trovato = True Then
                            Exit For
                        End If
                    Next
                    If (Not trovato) Then
                        arrDatiIncomingSmsScelti.Add(arrDatiIncomingSms(i))
                    End If
                Next
            Else
                Label2.Content = "Sms arrivati relativi al Gruppo: " & GruppoScelto
                ' Deleting and the select buttons are hidden in the group view, so deletion is
                ' offered only in the private view; RunWorkerCompleted relies on this when it
                ' rebuilds the list with the private filter.
                CancellaSms.Visibility = Windows.Visibility.Hidden
                DeSelezTutto.Visibility = Windows.Visibility.Hidden
                SelezionaTutto.Visibility = Windows.Visibility.Hidden
                myVisuaDati.Clear()
                CaricaIncomingSms()
                arrDatiIncomingSmsScelti.Clear()
                Dim indx As Integer = 0
                ' Finds the position of the chosen group in the address book by its name, stopping
                ' at the first match.
                For k As Integer = 0 To Costanti.datiRubrica.Count - 1
                    If (Costanti.datiRubrica(k).NomeGruppo = GruppoScelto) Then
                        indx = k
                        Exit For
                    End If
                Next

                For h = 0 To arrDatiIncomingSms.Count - 1
                    Dim ricevutoDa As String = arrDatiIncomingSms(h).Address.Trim()
                    For j = 0 To Costanti.datiRubrica(indx).ElencoContatti.Count - 1
                        If (Strings.Right(Costanti.datiRubrica(indx).ElencoContatti(j).PhoneNumber.Trim(), 9) = Strings.Right(ricevutoDa, 9)) Then
                            ' There is no exit after a match, so a message whose sender matches
                            ' two contacts of the group is added twice.
                            arrDatiIncomingSmsScelti.Add(arrDatiIncomingSms(h))
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ' Any failure while loading or filtering closes the window after the message.
            Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
            Me.DialogResult = True
            Exit Sub
        End Try
        ' With nothing to show, a one-line notice is displayed and the window closes; the display
        ' loop below then runs zero times.
        If (arrDatiIncomingSmsScelti.Count = 0) Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                ' The notice window takes its text from this setting, so it must be set before
                ' ShowDialog.
                My.Settings.Messaggio1Riga = "Non ci sono sms da mostrare"
                FinestraMessaggio1Riga.Owner = Me
                FinestraMessaggio1Riga.ShowDialog()
                Me.DialogResult = True
                Me.Close()
            Catch ex As Exception
                Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
                Me.DialogResult = True
                Exit Sub
            End Try
        End If
        Dim abyte As Byte
        Try
            For i = 0 To arrDatiIncomingSmsScelti.Count - 1
                Dim rowDatiIncomingSms As DatiIncomingSms = arrDatiIncomingSmsScelti.ElementAt(i)
                ' Texts are cut to 1000 characters and line breaks become spaces, so each row
                ' stays on one line. CR LF pairs are replaced before lone LFs; the other order
                ' would leave the CR behind.
                rowDatiIncomingSms.TextSms = Strings.Left(rowDatiIncomingSms.TextSms, 1000)
                rowDatiIncomingSms.TextSms = rowDatiIncomingSms.TextSms.Replace(vbCrLf, " ")
                rowDatiIncomingSms.TextSms = rowDatiIncomingSms.TextSms.Replace(vbLf, " ")

                Dim utf8_byte() As Byte = Nothing
                ' One byte per character; for an empty text ReDim with -1 gives an empty array and
                ' the message becomes an empty string.
                ReDim utf8_byte(rowDatiIncomingSms.TextSms.Length - 1)
                For j As Integer = 0 To rowDatiIncomingSms.TextSms.Length - 1
                    ' A character above 255 means the text is already decoded: it is shown as it is.
                    If AscW(rowDatiIncomingSms.TextSms(j)) > 255 Then utf8_byte = Encoding.UTF8.GetBytes(rowDatiIncomingSms.TextSms) : Exit For
                    ' Each character code of 255 or less is stored as a byte and the bytes are
                    ' then read as UTF-8, so text that holds UTF-8 bytes as single characters is
                    ' rebuilt: the two characters with codes 195 and 168 become "è".
                    abyte = Convert.ToInt32(rowDatiIncomingSms.TextSms(j))
                    utf8_byte(j) = abyte
                Next
                Dim msg As String = Encoding.UTF8.GetString(utf8_byte)


                myVisuaDati.Add(New DatiTabellaIncomingSms With {.OwnerId = rowDatiIncomingSms.OwnerId, _
                                                             .IdSms = rowDatiIncomingSms.IdSms, _
                                                             .TextSms = msg, _
                                                             .Address = rowDatiIncomingSms.Address, _
                                                             .TimeArrivoSms = rowDatiIncomingSms.TimeArrivoSms})

            Next
            ' The view is attached only after all rows are added.
            view2.Source = myVisuaDati
            ListView1.DataContext = view2
        Catch ex As Exception
            Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
            Me.DialogResult = True
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the user's received messages and replaces arrDatiIncomingSms with them. Both
    ''' Visualizza_Loaded and RunWorkerCompleted call it before filtering.
    ''' </summary>
    Private Sub CaricaIncomingSms()
        Dim result As String
        result = PHP("https://smsgateway.example/TuaSimIta/ControlPanelConBorsellino/VisuaSmsRicevuti.php", "POST", "&UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))

        arrDatiIncomingSms.Clear()
        ' The reply is split on Costanti.Separatore1; element 1 must be "ok", and each element
        ' from index 2 on is one message.
        Dim arrDati() As String = Split(result, Costanti.Separatore1)
        ' PHP returns "ERROR" on any failure, which gives a single element and so leads here.
        If (arrDati.Length < 2) Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()

            Catch ex As Exception
                Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
            ' The list was cleared above, so callers see no messages after an error.
            Exit Sub
        End If
        If (arrDati(1).ToLower() = "ok") Then
            Try
                If (arrDati.Count > 2) Then
                    For i = 2 To arrDati.Count - 1
                        If (arrDati(i) <> "") Then
                            ' Fields of one message, split on Costanti.Separatore2: id, sender
                            ' address, text, arrival time.
                            Dim arrDatiSingoloIncomingSms() As String = Split(arrDati(i), Costanti.Separatore2)
                            Dim rowDati As New DatiIncomingSms
                            rowDati.IdSms = arrDatiSingoloIncomingSms(0)
                            rowDati.Address = arrDatiSingoloIncomingSms(1)
                            rowDati.TextSms = arrDatiSingoloIncomingSms(2)
                            rowDati.TimeArrivoSms = arrDatiSingoloIncomingSms(3)
                            arrDatiIncomingSms.Add(rowDati)
                        End If
                    Next

                End If
            Catch exc As Exception
            End Try

            Try
                If (arrDatiIncomingSms.Count = 0) Then
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                End If

            Catch ex As Exception
                Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
        Else
            'Write to server Error
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Write error to server"
                FinestraMessaggio1Riga.ShowDialog()

            Catch ex As Exception
                Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Posts data as a UTF-8 form body and returns the whole reply as text, or "ERROR" on any
    ''' exception. It runs both on the UI thread and in the background worker.
    ''' </summary>
    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim req As WebRequest
            Dim resp As WebResponse
            Dim stream As IO.Stream

            req = WebRequest.Create(url)
            req.Method = method
            Dim bs As Byte() = System.Text.Encoding.UTF8.GetBytes(data)

            req.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is the byte count of the UTF-8 body, which for non-ASCII text is more
            ' than the character count.
            req.ContentLength = bs.Length

            stream = req.GetRequestStream()
            stream.Write(bs, 0, bs.Length)
            stream.Close()

            resp = req.GetResponse()
            stream = resp.GetResponseStream()
            Dim ReadStream As New IO.StreamReader(stream)
            Dim returndata As String = ReadStream.ReadToEnd()
            ReadStream.Close()
            stream.Close()
            resp.Close()
            Return returndata
        Catch
            Return "ERROR"
        End Try

    End Function

    ''' <summary>
    ''' Shows a one-line notice owned by this window; the text goes through
    ''' My.Settings.Messaggio1Riga, which the notice window reads.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
        FinestraMessaggio1Riga.Owner = Me
        Try
            FinestraMessaggio1Riga.ShowDialog()
        Catch ex As Exception
            Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub

    Private Sub CancellaSms_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancellaSms.Click
        ' Checks run in order: connection, then a non-empty selection, then user confirmation; any
        ' failure ends the click without contacting the server.
        If ConnessioneInternet.IsInternetAvailable() = False Then
            MyMsMsg1opzioni1Riga("Internet connection not present")
            Exit Sub
        End If
        ListaIdSmsDaInviare_PerBackGrownd.Clear()
        If ListView1.SelectedItems.Count = 0 Then
            MyMsMsg1opzioni1Riga("Non ci sono sms selezionati da cancellare")
            Exit Sub
        End If

        Dim Msg2 As New Msg2opzioni1Riga
        My.Settings.Messaggio1Riga = "Confermi cancellazione degli sms?"
        Msg2.ShowDialog()
        ' DialogResult is a nullable Boolean, so closing the confirmation without choosing also
        ' cancels.
        If Msg2.DialogResult <> True Then
            Exit Sub
        End If
        ' The ids are copied from the selection on the UI thread because the worker must not touch
        ' ListView1.
        For i = 0 To ListView1.SelectedItems.Count - 1
            Dim rowSel As DatiTabellaIncomingSms
            rowSel = ListView1.SelectedItems.Item(i)
            ListaIdSmsDaInviare_PerBackGrownd.Add(rowSel.IdSms)
        Next
        ' The worker starts before the wait window is shown; ShowDialog blocks here until
        ' RunWorkerCompleted closes it through EventClass.ChiudiWinDiAttesa, and being modal it
        ' prevents a second click while the worker runs.
        cancellaSmsBackground.RunWorkerAsync()
        Try
            Dim WinMsgDiAttesa As New MsgDiAttesa
            WinMsgDiAttesa.myMessage = "Cancellazione in corso ...."
            WinMsgDiAttesa.ShowDialog()
        Catch ex As Exception
            EventClass.ChiudiWinDiAttesa()
            Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub

    ''' <summary>
    ''' Sends deletions in packets of Costanti.NumSmsPacchettoPOST ids, each packet carrying the
    ''' credentials and its own id count. With a packet size of 2 and five ids, posts go out with 2,
    ''' 2 and then 1 id; keys restart at IdSmsKey_0 in each packet.
    ''' </summary>
    Private Sub cancellaSmsBackground_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles cancellaSmsBackground.DoWork
        Dim datiDaInviareASpeed As String = ""
        Dim value As String = ""
        Dim contatore As Integer = 0
        Dim retString As String = ""
        For i = 0 To ListaIdSmsDaInviare_PerBackGrownd.Count - 1
            value = ListaIdSmsDaInviare_PerBackGrownd.Item(i)
            datiDaInviareASpeed = datiDaInviareASpeed & "&IdSmsKey_" & contatore.ToString() & "=" & value
            contatore += 1
            If (contatore >= Costanti.NumSmsPacchettoPOST) Then
                ' The credentials and the count are put in front only when the packet is full,
                ' because the count is known only then.
                datiDaInviareASpeed = ("UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password) & "&NumIdSmsInviati_DorveNix=" & contatore.ToString()) & datiDaInviareASpeed
                retString = PHP("https://smsgateway.example/TuaSimIta/ControlPanelConBorsellino/CancellaIncomingSms.php", "POST", datiDaInviareASpeed)
                datiDaInviareASpeed = ""
                contatore = 0
                ' Short pause between posted packets.
                Thread.Sleep(300)
                Dim arrDati() As String = Split(retString, Costanti.Separatore1)
                ' A packet reply without a second field or without "ok" stops the remaining
                ' packets; that reply becomes the result for RunWorkerCompleted to report.
                If (arrDati.Length < 2) Then
                    e.Result = retString
                    Exit Sub
                Else
                    If (arrDati(1).ToLower() <> "ok") Then
                        e.Result = retString
                        Exit Sub
                    End If
                End If
            End If
        Next

        ' Sends any leftover ids. When the count fits full packets exactly, nothing is left and
        ' the result is the last packet's reply.
        If contatore > 0 Then
            datiDaInviareASpeed = ("UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password) & "&NumIdSmsInviati_DorveNix=" & contatore.ToString()) & datiDaInviareASpeed
            retString = PHP("https://smsgateway.example/TuaSimIta/ControlPanelConBorsellino/CancellaIncomingSms.php", "POST", datiDaInviareASpeed)
        End If
        e.Result = retString
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once DoWork ends; every branch closes the wait window, which is what
    ''' releases the ShowDialog in CancellaSms_Click.
    ''' </summary>
    Private Sub cancellaSmsBackground_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles cancellaSmsBackground.RunWorkerCompleted

        If Not (e.Error Is Nothing) Then
            EventClass.ChiudiWinDiAttesa()
            MessageBox.Show(e.Error.Message)
        Else
            ' The result has the same format as the list reply: element 1 is "ok" on success.
            Dim arrDati() As String = Split(e.Result, Costanti.Separatore1)
            If (arrDati.Length < 2) Then
                Try
                    EventClass.ChiudiWinDiAttesa()
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    FinestraMessaggio1Riga.ShowDialog()

                Catch ex As Exception
                    Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
                End Try
            Else
                If (arrDati(1).ToLower() = "ok") Then
                    Try
                        ' On success the list is downloaded again and rebuilt with the private
                        ' filter and the same text handling as Visualizza_Loaded, so the deleted
                        ' messages disappear from the view.
                        CaricaIncomingSms()
                        myVisuaDati.Clear()

                        arrDatiIncomingSmsScelti.Clear()
                        For i = 0 To arrDatiIncomingSms.Count - 1
                            Dim trovato As Boolean = False
                            Dim ricevutoDa As String = arrDatiIncomingSms(i).Address.Trim()
                            For indx = 0 To Costanti.datiRubrica.Count - 1
                                For s = 0 To Costanti.datiRubrica(indx).ElencoContatti.Count - 1
                                    If (Strings.Right(Costanti.datiRubrica(indx).ElencoContatti(s).PhoneNumber.Trim(), 9) = Strings.Right(ricevutoDa, 9)) Then
                                        trovato = True
                                        Exit For
                                    End If
                                Next
                                If trovato = True Then
                                    Exit For
                                End If
                            Next
                            If (Not trovato) Then
                                arrDatiIncomingSmsScelti.Add(arrDatiIncomingSms(i))
                            End If
                        Next

                        For i = 0 To arrDatiIncomingSmsScelti.Count - 1
                            Dim rowDatiIncomingSms As DatiIncomingSms = arrDatiIncomingSmsScelti.ElementAt(i)
                            rowDatiIncomingSms.TextSms = Strings.Left(rowDatiIncomingSms.TextSms, 1000)
                            rowDatiIncomingSms.TextSms = rowDatiIncomingSms.TextSms.Replace(vbCrLf, " ")
                            rowDatiIncomingSms.TextSms = rowDatiIncomingSms.TextSms.Replace(vbLf, " ")
                            Dim abyte As Byte
                            Dim utf8_byte() As Byte = Nothing
                            ReDim utf8_byte(rowDatiIncomingSms.TextSms.Length - 1)
                            For j As Integer = 0 To rowDatiIncomingSms.TextSms.Length - 1
                                ' A character above 255 means the text is already decoded: it is shown as it is.
                                If AscW(rowDatiIncomingSms.TextSms(j)) > 255 Then utf8_byte = Encoding.UTF8.GetBytes(rowDatiIncomingSms.TextSms) : Exit For
                                abyte = Convert.ToInt32(rowDatiIncomingSms.TextSms(j))
                                utf8_byte(j) = abyte
                            Next
                            Dim msg As String = Encoding.UTF8.GetString(utf8_byte)


                            myVisuaDati.Add(New DatiTabellaIncomingSms With {.OwnerId = rowDatiIncomingSms.OwnerId, _
                                                                         .IdSms = rowDatiIncomingSms.IdSms, _
                                                                         .TextSms = msg, _
                                                                         .Address = rowDatiIncomingSms.Address, _
                                                                         .TimeArrivoSms = rowDatiIncomingSms.TimeArrivoSms})


                        Next
                        view2.Source = myVisuaDati
                        ListView1.DataContext = view2
                        ' The wait window is closed only after the view is rebuilt.
                        EventClass.ChiudiWinDiAttesa()
                    Catch ex As Exception
                        EventClass.ChiudiWinDiAttesa()
                        Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
                    End Try
                Else
                    Try
                        EventClass.ChiudiWinDiAttesa()
                        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Write Error to Server"
                        FinestraMessaggio1Riga.ShowDialog()

                    Catch ex As Exception
                        Call MsgBox(ex.Message, vbSystemModal + MsgBoxStyle.MsgBoxSetForeground)
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub SelezionaTutto_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SelezionaTutto.Click
        ListView1.SelectAll()
    End Sub

    Private Sub DeSelezTutto_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DeSelezTutto.Click
        ' An index of -1 clears the whole selection.
        ListView1.SelectedIndex = -1
    End Sub

End Class
