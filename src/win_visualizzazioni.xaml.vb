' Each handler asks a server script for one report about the user's account and shows the result.
' It posts the stored nickname and password through PHP, then splits the text reply on
' Costanti.Separatore1: field 0 is never read, field 1 is the outcome, and fields from index 2 on
' are either records or a single value. Records are split again on Costanti.Separatore2 and built
' into objects. These go into a shared list in Costanti, into the window's arrDatiIncomingSms
' field, or into a local list that is handed to the viewer. Every short message reaches its window
' through My.Settings.Messaggio1Riga, which is always assigned before ShowDialog. A reply with
' fewer than two fields, including PHP's "ERROR" unless Separatore1 occurs in it, gives the
' "Server Connection Error" message.
Imports System.Web
Imports System.IO
Imports System.Net
Imports System.Text
Partial Public Class WinVisualizzazioni

    ''' <summary>
    ''' Holds the records parsed by IncomingSms_Click. It is cleared at the start of each call, so
    ''' it only ever reflects the latest reply, and its count decides between the "no text message"
    ''' notice and the VisuaIncomingSms viewer.
    ''' </summary>
    Dim arrDatiIncomingSms As New List(Of DatiIncomingSms)

    ''' <summary>
    ''' Turns Nothing into an empty string so EscapeDataString never receives Nothing, then
    ''' percent-encodes the value so characters such as "&amp;" or "=" cannot break the form body.
    ''' For example, a password "a&amp;b" is sent as "a%26b" rather than ending the field early.
    ''' </summary>
    Private Shared Function CodificaParametro(ByVal valore As String) As String
        Return Uri.EscapeDataString(If(valore, ""))
    End Function

    ''' <summary>
    ''' Sends data as a UTF-8 form-urlencoded body using the given method and returns the whole
    ''' response body as text. Any exception from creating the request, writing the body or reading
    ''' the response is caught, including the WebException that GetResponse raises for an HTTP error
    ''' status, and the string "ERROR" is returned in its place. Callers therefore cannot tell a
    ''' failed call from a server that literally replied "ERROR". Declared without an As clause, the
    ''' function returns Object, which each caller converts to String on assignment.
    ''' </summary>
    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = method
            ' ContentLength must be the byte count, not the character count. A non-ASCII character
            ' such as "è" takes two bytes in UTF-8, so a header built from data.Length would be
            ' too short.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(data)
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteArray.Length
            ' The whole body is written and the request stream closed before GetResponse, because
            ' the request is only complete once ContentLength bytes have been sent.
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            ' Get response
            Dim response As WebResponse = request.GetResponse()
            ' Get Stream containing Content returned by the Server
            dataStream = response.GetResponseStream()
            ' Open the Stream using a StreamReader for easy access
            Dim reader As New StreamReader(dataStream)
            ' Read The content fully upto the end
            Dim responseFromServer As String = reader.ReadToEnd()
            ' Closing the reader, the stream and the response releases the underlying connection.
            ' They are closed only on the success path.
            reader.Close()
            dataStream.Close()
            response.Close()
            Return responseFromServer
        Catch ex As Exception
            ' Callers tell this sentinel apart only by splitting it on Separatore1 and counting
            ' fields.
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Lists the SMS messages received on the account. The method has no Handles clause, so it runs
    ''' only when something else attaches it to an event.
    ''' </summary>
    Private Sub IncomingSms_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The connectivity check comes before any request, so an offline machine shows a message
        ' and never calls PHP.
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            ' The message window gets its text from this setting instead of a parameter, so the
            ' assignment must happen before ShowDialog.
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        ' Unlike the DelayedSms, ConnectedMobiles and SmsInviatiNelMese requests, this body starts
        ' with "&", which puts an empty pair ahead of the user name field.
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/VisualizzaIncomingSms.php", "POST", "&UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________
        arrDatiIncomingSms.Clear()
        ' VB's Split on an empty reply returns one empty field, so an empty body also takes the
        ' length < 2 branch. A reply shaped like p0, S1, "ok", S1, rec, S1, rec splits into four
        ' fields: 0 ignored, 1 the outcome, 2 and 3 records.
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)

        If dati_restituiti.Length < 2 Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        Else
            ' ToLower makes the test case-insensitive, so "OK", "Ok" and "ok" all take the success
            ' path.
            Dim Esito As String = dati_restituiti(1)   'se è OK oppure ERRORE
            If Esito.ToLower = "ok" Then
                Try
                    ' Empty fields are skipped, so a trailing Separatore1 after the last record
                    ' adds no blank entry.
                    If dati_restituiti.Count > 2 Then
                        For r As Integer = 2 To dati_restituiti.Count - 1
                            If dati_restituiti(r) <> "" Then
                                ' Each record needs at least four subfields: text, address,
                                ' arrival time and id. A shorter record throws
                                ' IndexOutOfRangeException, which the empty Catch swallows. The
                                ' loop stops there, records already added are kept and later ones
                                ' are dropped. With records at indexes 2, 3 and 4 where index 4 is
                                ' short, the list ends with two entries.
                                Dim arrDati As String() = Split(dati_restituiti(r), Costanti.Separatore2)
                                Dim datiIcomSms As New DatiIncomingSms
                                datiIcomSms.TextSms = arrDati(0)
                                datiIcomSms.Address = arrDati(1)
                                datiIcomSms.TimeArrivoSms = arrDati(2)
                                datiIcomSms.IdSms = arrDati(3)
                                arrDatiIncomingSms.Add(datiIcomSms)
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' An OK reply with no usable records takes this branch, the same as a reply
                    ' whose first record failed to parse.
                    If arrDatiIncomingSms.Count = 0 Then
                        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "No text message to be displayed"
                        FinestraMessaggio1Riga.ShowDialog()
                    Else
                        Dim VisuaIncomingSms_Win As New VisuaIncomingSms
                        VisuaIncomingSms_Win.ShowDialog()
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try

                Exit Sub
            Else                                'identificatolo stato di errore
                Try
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Write error to server"
                    FinestraMessaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try
                Exit Sub
            End If
        End If
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________
    End Sub
    ''' <summary>
    ''' Lists the account's purchases with the same request, split and parse flow as
    ''' IncomingSms_Click. The records go into the shared Costanti.arrDatiAcquisti, and the viewer
    ''' is constructed without arguments.
    ''' </summary>
    Private Sub ShowPurchases_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ShowPurchases.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/VisualizzaAcquisti.php", "POST", "&UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________
        Costanti.arrDatiAcquisti.Clear()
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)

        If dati_restituiti.Length < 2 Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        Else
            Dim Esito As String = dati_restituiti(1)   'se è OK oppure ERRORE
            If Esito.ToLower = "ok" Then
                Try
                    If dati_restituiti.Count > 2 Then
                        For r As Integer = 2 To dati_restituiti.Count - 1
                            If dati_restituiti(r) <> "" Then
                                ' A purchase record needs two subfields, the top-up amount and the
                                ' purchase time. Extra subfields are ignored, and a shorter record
                                ' ends parsing through the empty Catch.
                                Dim arrDati As String() = Split(dati_restituiti(r), Costanti.Separatore2)
                                Dim datiAcquisti As New DatiAcquisti
                                datiAcquisti.EuroDiRicarica = arrDati(0)
                                datiAcquisti.TimeAcquisto = arrDati(1)
                                Costanti.arrDatiAcquisti.Add(datiAcquisti)
                            End If

                        Next
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' The count of the shared list, not the reply length, decides between the
                    ' notice and the viewer.
                    If Costanti.arrDatiAcquisti.Count = 0 Then
                        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "No Purchases to be displayed"
                        FinestraMessaggio1Riga.ShowDialog()
                    Else
                        Dim VisuaAcquistiWin As New VisuaAcquisti
                        VisuaAcquistiWin.ShowDialog()
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try

                Exit Sub
            Else                                'identificatolo stato di errore
                Try
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Write error to server"
                    FinestraMessaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try
                Exit Sub
            End If
        End If
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________

    End Sub
    ''' <summary>
    ''' Fetches the delayed SMS and leaves all parsing and display to VisualizzaDelayedSms. Its body
    ''' has no leading "&amp;".
    ''' </summary>
    Private Sub DelayedSms_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DelayedSms.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/VisuaDelayedSms.php", "POST", "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        VisualizzaDelayedSms(rispostaServer)
    End Sub
    ''' <summary>
    ''' Parses a delayed-SMS reply into the shared Costanti.arrSmsInviatiDaTutti and opens
    ''' VisuaDelayedSms. It differs from the other parsers in three ways. The record's field order
    ''' is not positional: the date is at index 3 and the id at index 4. An empty recipient gets
    ''' placeholder text. On a non-ok outcome, the server's own text at index 2 is shown.
    ''' </summary>
    Private Sub VisualizzaDelayedSms(ByVal rispostaServer As String)
        ' Clearing first means that a failed or empty reply leaves no stale entries from an
        ' earlier call in the shared list.
        Costanti.arrSmsInviatiDaTutti.Clear()
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)
        If dati_restituiti.Length < 2 Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        Else
            Dim Esito As String = dati_restituiti(1)   'se è OK oppure ERRORE
            If Esito.ToLower = "ok" Then
                Try
                    If dati_restituiti.Count > 2 Then
                        For r As Integer = 2 To dati_restituiti.Count - 1
                            If dati_restituiti(r) <> "" Then
                                ' Each record needs five subfields, read as sender id, text,
                                ' recipient, send date and id.
                                Dim arrDati As String() = Split(dati_restituiti(r), Costanti.Separatore2)
                                Dim DatiInviati As New DatiSms
                                DatiInviati.SenderId = arrDati(0)
                                DatiInviati.SmsText = arrDati(1)

                                Dim recipient As String = arrDati(2)
                                ' Replacing an empty recipient keeps the viewer from showing a
                                ' blank number cell.
                                If recipient = "" Then recipient = "Numero non corretto"
                                DatiInviati.recipient = recipient                'numero utente
                                DatiInviati.IdSms = arrDati(4)
                                Dim strDataInvio As String = arrDati(3)
                                ' DateTime.Parse uses the current culture. A date it cannot read
                                ' throws, and the empty Catch below ends the loop with only the
                                ' earlier records kept, just as a short record would.
                                Dim DataLetta As DateTime = DateTime.Parse(strDataInvio)
                                ' ToLocalTime treats a parsed value with no offset as UTC. A time
                                ' read as 12:00 becomes 14:00 on a machine two hours ahead of UTC.
                                ' A string that carries its own offset is already local after
                                ' Parse and is left unchanged.
                                Dim DataLocale As DateTime = DataLetta.ToLocalTime
                                ' The converted time is stored back as text in the current
                                ' culture's default format, so its look depends on the machine's
                                ' regional settings.
                                strDataInvio = DataLocale.ToString
                                DatiInviati.DataInvio = strDataInvio
                                Costanti.arrSmsInviatiDaTutti.Add(DatiInviati)
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Costanti.arrSmsInviatiDaTutti.Count = 0 Then
                        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Non ci sono Sms posticipati da visualizzare"
                        FinestraMessaggio1Riga.ShowDialog()
                    Else
                        Dim VisuaDelayedSms_win As New VisuaDelayedSms
                        VisuaDelayedSms_win.ShowDialog()
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try
                Exit Sub
            Else                                'identificatolo stato di errore
                Try
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    ' This shows the server's explanation from index 2. If the reply has only two
                    ' fields, the read throws and the Catch shows the exception message in a
                    ' MsgBox instead.
                    My.Settings.Messaggio1Riga = dati_restituiti(2)
                    FinestraMessaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the SMS cost viewer directly, with no connectivity check and no request from this
    ''' window.
    ''' </summary>
    Private Sub CostoSms_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CostoSms.Click
        Dim VisuaCostoSms_Win As New VisuaCostoSms
        VisuaCostoSms_Win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lists the account's SMS that were not sent, with the same flow as IncomingSms_Click, into
    ''' the shared Costanti.arrDatiSmsBlocked.
    ''' </summary>
    Private Sub SmsTuaSimNonInviati_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SmsTuaSimNonInviati.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/VisualizzaSmsBloccati.php", "POST", "&UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________
        Costanti.arrDatiSmsBlocked.Clear()
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)

        If dati_restituiti.Length < 2 Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        Else
            Dim Esito As String = dati_restituiti(1)   'se è OK oppure ERRORE
            If Esito.ToLower = "ok" Then
                Try
                    If dati_restituiti.Count > 2 Then
                        For r As Integer = 2 To dati_restituiti.Count - 1
                            If dati_restituiti(r) <> "" Then
                                ' A blocked-SMS record needs five subfields, read as id, text,
                                ' address, number of send attempts and error type. Here the id
                                ' comes first, unlike the incoming and delayed records.
                                Dim arrDati As String() = Split(dati_restituiti(r), Costanti.Separatore2)
                                Dim BlockedSms As New DatiSmsBlocked
                                BlockedSms.IdSms = arrDati(0)
                                BlockedSms.TextSms = arrDati(1)
                                BlockedSms.Address = arrDati(2)
                                BlockedSms.TentativiDiInvio = arrDati(3)
                                BlockedSms.TipoDiErrore = arrDati(4)
                                Costanti.arrDatiSmsBlocked.Add(BlockedSms)
                            End If

                        Next
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' Non-ok outcomes show the fixed "Write error to server" text below, and the
                    ' server's detail is not shown.
                    If Costanti.arrDatiSmsBlocked.Count = 0 Then
                        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Non presenti sms da inviare"
                        FinestraMessaggio1Riga.ShowDialog()
                    Else
                        Dim VisuaSmsBloccati_Win As New VisuaSmsBloccati
                        VisuaSmsBloccati_Win.ShowDialog()
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try

                Exit Sub
            Else                                'identificatolo stato di errore
                Try
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Write error to server"
                    FinestraMessaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try
                Exit Sub
            End If
        End If
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________

    End Sub

    ''' <summary>
    ''' Asks how many phones are currently connected to the account and shows a wait window while
    ''' the request runs.
    ''' </summary>
    Private Sub ConnectedMobiles_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ConnectedMobiles.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim winAttesa As New MsgDiAttesa
        winAttesa.myMessage = "Data control in progress..."
        ' Show, not ShowDialog, so execution continues to the request while the wait window stays
        ' up.
        winAttesa.Show()
        ' The request runs synchronously on the calling thread between opening and closing the
        ' wait window.
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/VisuaConnectedMobiles.php", "POST", "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        EventClass.ChiudiWinDiAttesa()   'chiude la divesa MsgDiAttesa
        VisualizzaConnectedMobiles(rispostaServer)
    End Sub
    ''' <summary>
    ''' Handles four outcomes. "errore" shows the server's text at index 2. "app_mai_connessa" shows
    ''' a fixed two-line notice. Any other non-ok value shows a generic read error. "ok" shows the
    ''' count found at index 2.
    ''' </summary>
    Private Sub VisualizzaConnectedMobiles(ByVal rispostaServer As String)
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)
        If dati_restituiti.Length < 2 Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If

        Dim Esito As String = dati_restituiti(1)   'se è Ok, Errore o App_mai_connessa
        ' Starts at "0", so if the count cannot be read the user sees the "no phone connected"
        ' message.
        Dim Number As String = "0"
        If Esito.ToLower = "errore" Then            'identificatolo stato di errore
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = dati_restituiti(2)
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
        If Esito.ToLower = "app_mai_connessa" Then
            Dim FinestraMessaggioMultiRiga As New Msg1OpzioneMultiRiga
            ' Setting Owner ties the multi-line window to this window, so it opens over it rather
            ' than as a free-floating window.
            FinestraMessaggioMultiRiga.Owner = Me
            Try
                ' vbCr ends each line of the multi-line message.
                My.Settings.Messaggio1Riga = "Ci sono stati problemi con la registrazione del tuo account." & vbCr
                My.Settings.Messaggio1Riga = My.Settings.Messaggio1Riga & "L'unica soluzione è creare un nuovo account" & vbCr
                FinestraMessaggioMultiRiga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
        If Esito.ToLower <> "ok" Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Read error to server"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        Else
            Try
                ' The guard tests for more than one field but reads index 2. With exactly two
                ' fields the read throws, the empty Catch swallows it, and Number stays "0".
                If dati_restituiti.Count > 1 Then
                    Number = dati_restituiti(2)
                End If
            Catch ex As Exception
            End Try
            Try
                ' The comparison is on text, so only the exact string "0" counts as none. A value
                ' such as "00" would be shown as a count.
                If Number = "0" Then
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Nessun cellulare risulta connesso"
                    FinestraMessaggio1Riga.ShowDialog()
                Else
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "I cellulari attualmente connessi sono " & Number
                    FinestraMessaggio1Riga.ShowDialog()
                End If

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Fetches the delivery reports and passes them to VisuaDeliveryReport through its
    ''' listDeliveryReport property. The method uses a local list rather than shared state, so
    ''' nothing carries over between calls. It has no Handles clause, so something else must attach
    ''' it to an event.
    ''' </summary>
    Private Sub RapportoDiConsegna_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/VisuaDeliveryReport.php", "POST", "&UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________
        Dim listDeliveryReport As New List(Of DatiDeliveryReport)
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)

        If dati_restituiti.Length < 2 Then
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        Else
            Dim Esito As String = dati_restituiti(1)   'se è OK oppure ERRORE
            If Esito.ToLower = "ok" Then
                Try
                    If dati_restituiti.Count > 2 Then
                        For r As Integer = 2 To dati_restituiti.Count - 1
                            If dati_restituiti(r) <> "" Then
                                ' A delivery record needs seven subfields, read as recipient
                                ' phone, text, send result, error type, send date, report date and
                                ' id. A shorter record ends parsing through the empty Catch.
                                Dim arrDati As String() = Split(dati_restituiti(r), Costanti.Separatore2)
                                Dim datiDeliveryReport As New DatiDeliveryReport
                                datiDeliveryReport.PhoneDestinatario = arrDati(0)
                                datiDeliveryReport.TestoSms = arrDati(1)
                                datiDeliveryReport.RisultatoInvio = arrDati(2)
                                datiDeliveryReport.TipoDiErrore = arrDati(3)
                                datiDeliveryReport.DataInvio = arrDati(4)
                                datiDeliveryReport.DataConsegnaReport = arrDati(5)
                                datiDeliveryReport.IdSms = arrDati(6)
                                listDeliveryReport.Add(datiDeliveryReport)
                            End If

                        Next
                    End If
                Catch ex As Exception
                End Try
                Try
                    If listDeliveryReport.Count = 0 Then
                        Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "No text message to be displayed"
                        FinestraMessaggio1Riga.ShowDialog()
                    Else
                        Dim VisuaDeliveryReport_win As New VisuaDeliveryReport
                        ' The list is assigned before ShowDialog, so the viewer has the records
                        ' when it opens.
                        VisuaDeliveryReport_win.listDeliveryReport = listDeliveryReport
                        VisuaDeliveryReport_win.ShowDialog()
                    End If
                    ' Setting DialogResult closes this window when it was opened with ShowDialog.
                    ' If it was opened with Show, WPF throws InvalidOperationException, and the
                    ' Catch reports it in a MsgBox.
                    Me.DialogResult = True
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try

                Exit Sub
            Else                                'identificatolo stato di errore
                Try
                    Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Write error to server"
                    FinestraMessaggio1Riga.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try
                Exit Sub
            End If
        End If
        '___________________________________________PARTE CHE VISUALIZZA I DATI__________________________________________________________________
    End Sub

    ''' <summary>
    ''' Checks connectivity, then opens the incoming-SMS viewer itself. Unlike IncomingSms_Click, it
    ''' sends no request and parses no reply here.
    ''' </summary>
    Private Sub SmsRicevuti_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SmsRicevuti.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim VisuaIncomingSms_Win As New VisuaIncomingSms
        VisuaIncomingSms_Win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lets the user pick a group, then opens the received-SMS viewer for that group.
    ''' </summary>
    Private Sub SmsRicevuti_PerGruppo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SmsRicevuti_PerGruppo.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim FinestraSceltaGruppo As New ScegliGruppoPerIncomingSms
        FinestraSceltaGruppo.ShowDialog()
        ' DialogResult is a nullable Boolean. If the chooser closes without setting it, the And
        ' yields Nothing or False, and If treats both as false. And does not short-circuit, so
        ' GruppoScelto is read even when the dialog was cancelled. The viewer opens only when the
        ' dialog returned True and a group name is set.
        If FinestraSceltaGruppo.DialogResult And FinestraSceltaGruppo.GruppoScelto <> "" Then
            Dim VisuaSmsRicevutiDiGruppo_Win As New VisuaSmsRicevutiDiGruppo
            VisuaSmsRicevutiDiGruppo_Win.GruppoScelto = FinestraSceltaGruppo.GruppoScelto
            VisuaSmsRicevutiDiGruppo_Win.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Shows how many SMS the account sent in the month, as a single number rather than a list.
    ''' Parsing is left to VisualizzaSmsInviatiNelMese.
    ''' </summary>
    Private Sub SmsInviatiNelMese_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SmsInviatiNelMese.Click

        If ConnessioneInternet.IsInternetAvailable = False Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Internet connection not present"
            FinestraMessaggio1Riga.ShowDialog()
            Exit Sub
        End If
        Dim rispostaServer As String = PHP("https://panel-service.example/TuaSimIta/ControlPanelConBorsellino/SmsInviatiNelMese.php", "POST", "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        VisualizzaSmsInviatiNelMese(rispostaServer)
    End Sub
    ''' <summary>
    ''' Reads the outcome at index 1 and a single value at index 2, with no record splitting. Only
    ''' "errore" and "ok" are handled. Any other outcome returns without showing anything.
    ''' </summary>
    Private Sub VisualizzaSmsInviatiNelMese(ByVal rispostaServer As String)
        Dim dati_restituiti As String() = Split(rispostaServer, Costanti.Separatore1)

        If dati_restituiti.Length < 2 Then          'controllo se il numero di dati restituiti è maggiore di 1
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
        Dim Esito As String = dati_restituiti(1)   'se è OK oppure ERRORE
        If Esito.ToLower = "errore" Then            'identificatolo stato di errore
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                ' If the reply stops at the outcome field, reading index 2 throws, and the Catch
                ' shows the exception message instead of the server's text.
                My.Settings.Messaggio1Riga = dati_restituiti(2)
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If

        If Esito.ToLower = "ok" Then       'visualizzo i dati
            Try
                Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
                ' The count is shown exactly as the server sent it, with no number parsing. A
                ' missing index 2 ends in the Catch below.
                My.Settings.Messaggio1Riga = "Sms inviati nel mese = " & dati_restituiti(2)
                FinestraMessaggio1Riga.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
            Exit Sub
        End If
    End Sub


End Class
