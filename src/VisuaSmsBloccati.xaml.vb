Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Media
Imports System.Security.Cryptography
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Window that lists the blocked text messages kept in Costanti.arrDatiSmsBlocked and lets the user
''' reset their retry attempts or delete them on the server. Both actions send the selected ids from
''' a BackgroundWorker. When the server answers "ok", the list is reloaded from the server and the
''' grid is rebuilt.
''' </summary>
Public Class VisuaSmsBloccati

    ''' <summary>
    ''' Wraps myVisuaDati and is set as the ListView's DataContext, so the grid binds through this
    ''' view rather than to the collection directly.
    ''' </summary>
    Private view2 As New CollectionViewSource()
    ''' <summary>
    ''' Shared, so every instance of this window uses the same rows; Loaded clears it before
    ''' filling, so rows from an earlier opening never remain.
    ''' </summary>
    Public Shared WithEvents myVisuaDati As New ObservableCollection(Of DatiTabellaDiInvio)
    ''' <summary>
    ''' Ids of the selected rows, filled on the UI thread just before a worker starts and read by
    ''' DoWork on the worker thread; both workers use this one list. The modal wait dialog shown
    ''' right after the start keeps this window from taking new clicks while a worker reads it.
    ''' </summary>
    Private ListaIdSmsDaInviare_PerBackGrownd As New List(Of String)
    ''' <summary>
    ''' Runs the retry reset requests off the UI thread.
    ''' </summary>
    Private WithEvents backgroundWorker1 As BackgroundWorker


    ''' <summary>
    ''' Runs the delete requests off the UI thread, in the same way as backgroundWorker1.
    ''' </summary>
    Private WithEvents cancellaSmsBackground As BackgroundWorker


    ''' <summary>
    ''' Creates both workers here rather than at declaration, so their WithEvents handlers attach
    ''' when the window loads. It then builds the grid rows from the records already in
    ''' Costanti.arrDatiSmsBlocked, with no server call.
    ''' </summary>
    Private Sub Visualizza_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        backgroundWorker1 = New BackgroundWorker()
        cancellaSmsBackground = New BackgroundWorker

        ' Empties the shared collection first, because it is Shared and may still hold rows from
        ' an earlier window.
        myVisuaDati.Clear()
        For k = 0 To Costanti.arrDatiSmsBlocked.Count - 1
            Dim DatiSmsBlockedTemp As DatiSmsBlocked = Costanti.arrDatiSmsBlocked.ElementAt(k)
            ' An empty recipient is replaced in the shared record itself, not just in the grid
            ' row.
            If DatiSmsBlockedTemp.Address = "" Then
                DatiSmsBlockedTemp.Address = "Non Valido"
            End If
            Dim abyte As Byte
            Dim utf8_byte() As Byte = Nothing
            ' Each character at or below 255 is taken as one raw UTF-8 byte, so the text is
            ' rebuilt byte by byte and decoded afterwards. For example, the two characters with
            ' codes 0xC3 and 0xA8 become the bytes C3 A8, which decode to "è". An empty text gives
            ' an empty array and an empty message.
            ReDim utf8_byte(DatiSmsBlockedTemp.TextSms.Length - 1)
            For i As Integer = 0 To (DatiSmsBlockedTemp.TextSms.Length - 1)
                ' A character above 255 means the text is already decoded: it is shown as it is.
                If AscW(DatiSmsBlockedTemp.TextSms.Chars(i)) > 255 Then utf8_byte = Encoding.UTF8.GetBytes(DatiSmsBlockedTemp.TextSms) : Exit For
                ' Convert.ToInt32 yields the character code; it fits in a Byte because codes above
                ' 255 have already left the loop.
                abyte = Convert.ToInt32(DatiSmsBlockedTemp.TextSms.Chars(i))
                utf8_byte(i) = abyte
            Next
            ' Decodes either the rebuilt bytes or, after the early exit, the text's own UTF-8
            ' bytes, which gives back the text unchanged.
            Dim Messaggio As String = Encoding.UTF8.GetString(utf8_byte)

            ' Copies the record into a display row; only the text is decoded, while the other
            ' fields are passed as they are.
            myVisuaDati.Add(New DatiTabellaDiInvio With {.IdSms = DatiSmsBlockedTemp.IdSms, .TextSms = Messaggio, .Address = DatiSmsBlockedTemp.Address, .TentativiDiInvio = DatiSmsBlockedTemp.TentativiDiInvio, .TipoDiErrore = DatiSmsBlockedTemp.TipoDiErrore})


        Next
        ' Source and DataContext are set after the collection is filled; rows added later still
        ' appear because the collection is observable.
        view2.Source = myVisuaDati
        ListView1.DataContext = view2


    End Sub


    ''' <summary>
    ''' Setting DialogResult closes a window opened with ShowDialog and returns True to its caller.
    ''' </summary>
    Private Sub Uscita_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Uscita.Click
        Me.DialogResult = True
    End Sub

    Private Sub SelezionaTutto_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SelezionaTutto.Click

        ListView1.SelectAll()
    End Sub

    Private Sub DeSelezTutto_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeSelezTutto.Click
        ' An index of -1 clears the whole selection.
        ListView1.SelectedIndex = -1
    End Sub

    Private Sub AzzeraNumTentativi_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Checked first, so nothing is queued and no confirmation is asked when offline.
        If ConnessioneInternet.IsInternetAvailable = False Then
            MyMsMsg1opzioni1Riga("Internet connection not present")

            Return
        End If

        ' Cleared before the selection check, so an earlier batch of ids can never be sent again.
        ListaIdSmsDaInviare_PerBackGrownd.Clear()

        If ListView1.SelectedItems.Count = 0 Then
            MyMsMsg1opzioni1Riga("No text message selected")
            Return
        End If


        Dim messaggio As New Msg2opzioni1Riga
        My.Settings.Messaggio1Riga = "Do you want to reset the retry attempts?"
        messaggio.ShowDialog()

        ' DialogResult is a nullable Boolean, so a False or an unset result both skip the reset.
        If (messaggio.DialogResult = True) Then

            ' Each selected item is cast to DatiTabellaDiInvio, the row type that Loaded adds to
            ' the bound collection.
            For h = 0 To ListView1.SelectedItems.Count - 1

                Dim mySms As DatiTabellaDiInvio = ListView1.SelectedItems(h)
                ListaIdSmsDaInviare_PerBackGrownd.Add(mySms.IdSms)
            Next
            ' The worker is started before the wait dialog because ShowDialog blocks here until
            ' the dialog closes; the completion handler, which runs on the UI thread while the
            ' dialog is open, calls EventClass.ChiudiWinDiAttesa.
            backgroundWorker1.RunWorkerAsync()

            Try
                My.Settings.Messaggio1Riga = "Updating ...."
                Dim msgdiattesa As New MsgDiAttesa
                msgdiattesa.myMessage = "Updating ...."
                msgdiattesa.ShowDialog()
            Catch ex As Exception
                EventClass.ChiudiWinDiAttesa()
                MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Sends the ids in batches of Costanti.NumSmsPacchettoPOST. For example, with a batch size of
    ''' 10 and 23 ids, it posts 10, then 10, then 3. The first answer that is not "ok" stops the
    ''' remaining batches, and that answer becomes the result.
    ''' </summary>
    Private Sub backgroundWorker1_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles backgroundWorker1.DoWork
        Dim data As String = ""
        Dim IdSmsStr As String
        Dim ContaSms As Integer = 0
        Dim ris As String = ""
        For k = 0 To ListaIdSmsDaInviare_PerBackGrownd.Count - 1
            IdSmsStr = ListaIdSmsDaInviare_PerBackGrownd.Item(k)


            ' Keys are numbered from 0 within each batch and restart after every post. Each pair
            ' starts with "&", so it can be appended directly after the count field.
            data = data & "&" & "IdSmsKey_" & ContaSms.ToString & "=" & Uri.EscapeDataString(If(IdSmsStr, ""))


            ContaSms = ContaSms + 1

            ' Uses >= rather than =, so a batch size of zero or less still posts after every id.
            If (ContaSms >= Costanti.NumSmsPacchettoPOST) Then

                ' Puts the credentials and this batch's count in front of the queued id pairs, so
                ' the server gets the number of IdSmsKey_ fields that follow.
                data = "UserName_DorveNix=" & Uri.EscapeDataString(If(My.Settings.NickName, "")) & "&Password_DorveNix=" & Uri.EscapeDataString(If(My.Settings.Password, "")) & "&" & "NumIdSmsInviati_DorveNix=" & ContaSms.ToString & data
                ris = PHP("https://service-host.example/TuaSimIta/ControlPanelConBorsellino/AzzeraNumTentativi.php", "POST", data)
                data = ""
                ContaSms = 0
                ' A pause of 300 ms after every full batch; no pause follows the final partial
                ' batch.
                System.Threading.Thread.Sleep(300)
                Dim Myarr As String()
                Myarr = Split(ris, Costanti.Separatore1)
                ' A reply that does not split into at least a leading part and a status is
                ' returned unchanged, and the completion handler reports it as a connection error.
                If Myarr.Length < 2 Then
                    e.Result = ris
                    Return

                End If
                ' The status is the second part of the reply, compared without regard to case.
                If Myarr(1).ToLower <> "ok" Then
                    e.Result = ris
                    Return
                End If
            End If

        Next

        ' Posts the ids left over after the last full batch. If the count is an exact multiple of
        ' the batch size, nothing is left and ris keeps the last batch's reply.
        If ContaSms > 0 Then

            data = "UserName_DorveNix=" & Uri.EscapeDataString(If(My.Settings.NickName, "")) & "&Password_DorveNix=" & Uri.EscapeDataString(If(My.Settings.Password, "")) & "&" & "NumIdSmsInviati_DorveNix=" & ContaSms.ToString & data
            ris = PHP("https://service-host.example/TuaSimIta/ControlPanelConBorsellino/AzzeraNumTentativi.php", "POST", data)

        End If

        ' e.Result carries the last raw server reply to RunWorkerCompleted, which parses it again.
        e.Result = ris

    End Sub

    Private Sub backgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles backgroundWorker1.RunWorkerCompleted

        ' Checked first because reading e.Result when DoWork has thrown raises an exception.
        If e.Error IsNot Nothing Then
            EventClass.ChiudiWinDiAttesa()
            MessageBox.Show(e.Error.Message)
        Else

            Dim myArr As String()
            ' PHP returns "ERROR" on a failed request, which normally splits into fewer than two
            ' parts and ends up in the connection error branch.
            myArr = Split(e.Result, Costanti.Separatore1)
            If myArr.Length < 2 Then
                Try
                    EventClass.ChiudiWinDiAttesa()
                    Dim a As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    a.ShowDialog()


                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                End Try

            Else

                ' On success the rows are not edited locally; the list is fetched again so the
                ' grid shows the server's current attempt counts.
                If myArr(1).ToLower = "ok" Then
                    Try

                        ' This runs on the UI thread, so the window waits for this request; it
                        ' refills Costanti.arrDatiSmsBlocked.
                        CaricaSmsBloccati()
                        ' Rebuilds the rows with the same decoding and substitution as Loaded.
                        myVisuaDati.Clear()
                        For k = 0 To Costanti.arrDatiSmsBlocked.Count - 1
                            Dim DatiSmsBlockedTemp As DatiSmsBlocked = Costanti.arrDatiSmsBlocked.ElementAt(k)
                            If DatiSmsBlockedTemp.Address = "" Then
                                DatiSmsBlockedTemp.Address = "Non Valido"
                            End If
                            Dim abyte As Byte
                            Dim utf8_byte() As Byte = Nothing
                            ReDim utf8_byte(DatiSmsBlockedTemp.TextSms.Length - 1)
                            For i As Integer = 0 To (DatiSmsBlockedTemp.TextSms.Length - 1)
                                ' A character above 255 means the text is already decoded: it is shown as it is.
                                If AscW(DatiSmsBlockedTemp.TextSms.Chars(i)) > 255 Then utf8_byte = Encoding.UTF8.GetBytes(DatiSmsBlockedTemp.TextSms) : Exit For
                                abyte = Convert.ToInt32(DatiSmsBlockedTemp.TextSms.Chars(i))
                                utf8_byte(i) = abyte
                            Next
                            Dim Messaggio As String = Encoding.UTF8.GetString(utf8_byte)

                            myVisuaDati.Add(New DatiTabellaDiInvio With {.IdSms = DatiSmsBlockedTemp.IdSms, .TextSms = Messaggio, .Address = DatiSmsBlockedTemp.Address, .TentativiDiInvio = DatiSmsBlockedTemp.TentativiDiInvio, .TipoDiErrore = DatiSmsBlockedTemp.TipoDiErrore})


                        Next
                        view2.Source = myVisuaDati
                        ListView1.DataContext = view2
                        ' The wait dialog is closed only after the grid is rebuilt; if rebuilding
                        ' throws, the Catch below shows the error without this call.
                        EventClass.ChiudiWinDiAttesa()


                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                    End Try

                Else

                    Try

                        EventClass.ChiudiWinDiAttesa()

                        Dim a As New Msg1opzioni1Riga
                        ' The server answered, but with a status other than "ok".
                        My.Settings.Messaggio1Riga = "Write Error to Server"
                        a.ShowDialog()


                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                    End Try

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Fetches the blocked messages for the stored account and replaces Costanti.arrDatiSmsBlocked
    ''' with them. The reply is split by Costanti.Separatore1: part 1 is the status, and each later
    ''' non-empty part is one record whose fields are split by Costanti.Separatore2.
    ''' </summary>
    Sub CaricaSmsBloccati()

        ' The body starts with "&", which gives an empty first pair before the credentials.
        Dim risu As String = PHP("https://service-host.example/TuaSimIta/ControlPanelConBorsellino/VisualizzaSmsBloccati.php", "POST", "&UserName_DorveNix=" & Uri.EscapeDataString(If(My.Settings.NickName, "")) & "&Password_DorveNix=" & Uri.EscapeDataString(If(My.Settings.Password, "")))

        ' Cleared before the reply is checked, so after a failed fetch the list is left empty and
        ' the rebuilt grid shows no rows.
        Costanti.arrDatiSmsBlocked.Clear()

        Dim myArr As String()
        myArr = Split(risu, Costanti.Separatore1)
        ' A reply with fewer than two parts, including the "ERROR" returned by PHP, is shown as a
        ' connection error.
        If myArr.Length < 2 Then
            Try
                Dim a As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                a.ShowDialog()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

            End Try
        Else
            If myArr(1).ToLower = "ok" Then
                Try
                    ' Records start at index 2, after the leading part and the status; with
                    ' exactly two parts there are no records.
                    If myArr.Count > 2 Then
                        For k = 2 To myArr.Count - 1
                            ' Empty parts are skipped, such as the one after a trailing separator.
                            If myArr(k) <> "" Then
                                Dim mySmsBlocked As String()
                                ' Fields are read by position: id, text, recipient, attempts, then
                                ' error type. A record with fewer than five fields throws, which
                                ' ends parsing and keeps the records already added.
                                mySmsBlocked = Split(myArr(k), Costanti.Separatore2)
                                Dim MyNew As New DatiSmsBlocked
                                MyNew.IdSms = mySmsBlocked(0)
                                MyNew.TextSms = mySmsBlocked(1)
                                MyNew.Address = mySmsBlocked(2)
                                MyNew.TentativiDiInvio = mySmsBlocked(3)
                                MyNew.TipoDiErrore = mySmsBlocked(4)
                                Costanti.arrDatiSmsBlocked.Add(MyNew)
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try

            Else
                ' The status was not "ok", so no records are loaded.
                Try
                    Dim a As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Write Error to Server"
                    a.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                End Try
            End If

        End If

    End Sub


    ''' <summary>
    ''' Sends data as a form-encoded body to url and returns the response text. Any exception,
    ''' including an HTTP error status raised by GetResponse, becomes the string "ERROR", which
    ''' callers detect because it does not split into a status part.
    ''' </summary>
    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = method ' Post method
            ' The body is UTF-8; all callers pass values that are already percent-escaped.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(data) ' Encode post data
            request.ContentType = "application/x-www-form-urlencoded" ' Set content type
            ' The length is taken from the encoded bytes, not from the character count, so it
            ' matches what is written.
            request.ContentLength = byteArray.Length ' Set length
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length) ' Write data
            dataStream.Close()

            ' The request stream must be closed before the response is requested.
            Dim response As WebResponse = request.GetResponse()

            dataStream = response.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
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
    ''' Shows a one-line notice; the text is handed over through My.Settings.Messaggio1Riga before
    ''' the dialog is created.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim finestraMsg As New Msg1opzioni1Riga
        ' Makes this window the dialog's owner, so the dialog stays above this window.
        finestraMsg.Owner = Me
        Try
            finestraMsg.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the retry reset, but deletes the selected messages through
    ''' cancellaSmsBackground and CancellaSmsBlocked.php.
    ''' </summary>
    Private Sub CancellaSms_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancellaSms.Click
        If ConnessioneInternet.IsInternetAvailable = False Then
            MyMsMsg1opzioni1Riga("Internet connection not present")

            Return
        End If

        ' Cleared before the selection check, so ids from a previous reset or delete are never
        ' sent again.
        ListaIdSmsDaInviare_PerBackGrownd.Clear()

        If ListView1.SelectedItems.Count = 0 Then
            MyMsMsg1opzioni1Riga("No text message selected")
            Return
        End If


        Dim messaggio As New Msg2opzioni1Riga
        My.Settings.Messaggio1Riga = "Do you really want to delete this sms?"
        messaggio.ShowDialog()

        If (messaggio.DialogResult = True) Then

            For h = 0 To ListView1.SelectedItems.Count - 1

                Dim mySms As DatiTabellaDiInvio = ListView1.SelectedItems(h)
                ListaIdSmsDaInviare_PerBackGrownd.Add(mySms.IdSms)
            Next
            ' The worker starts before the modal wait dialog, for the same reason as in the reset:
            ' ShowDialog does not return until the dialog is closed.
            cancellaSmsBackground.RunWorkerAsync()

            Try
                Dim msgdiattesa As New MsgDiAttesa
                msgdiattesa.myMessage = "Deleting ...."
                msgdiattesa.ShowDialog()
            Catch ex As Exception
                EventClass.ChiudiWinDiAttesa()
                MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same batching as backgroundWorker1_DoWork, posted to the delete script; the first reply that
    ''' is not "ok" stops the remaining batches.
    ''' </summary>
    Private Sub cancellaSmsBackground_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles cancellaSmsBackground.DoWork
        Dim data As String = ""
        Dim IdSmsStr As String
        Dim ContaSms As Integer = 0
        Dim risu As String = ""
        For k = 0 To ListaIdSmsDaInviare_PerBackGrownd.Count - 1
            IdSmsStr = ListaIdSmsDaInviare_PerBackGrownd.Item(k)


            data = data & "&" & "IdSmsKey_" & ContaSms.ToString & "=" & Uri.EscapeDataString(If(IdSmsStr, ""))


            ContaSms = ContaSms + 1

            ' When a full batch is reached, the credentials and count are put in front, the batch
            ' is posted and the counters are reset.
            If (ContaSms >= Costanti.NumSmsPacchettoPOST) Then

                data = "UserName_DorveNix=" & Uri.EscapeDataString(If(My.Settings.NickName, "")) & "&Password_DorveNix=" & Uri.EscapeDataString(If(My.Settings.Password, "")) & "&" & "NumIdSmsInviati_DorveNix=" & ContaSms.ToString & data
                risu = PHP("https://service-host.example/TuaSimIta/ControlPanelConBorsellino/CancellaSmsBlocked.php", "POST", data)
                data = ""
                ContaSms = 0
                System.Threading.Thread.Sleep(300)
                Dim Myarr As String()
                Myarr = Split(risu, Costanti.Separatore1)
                If Myarr.Length < 2 Then
                    e.Result = risu
                    Return

                End If
                If Myarr(1).ToLower <> "ok" Then
                    e.Result = risu
                    Return
                End If
            End If

        Next

        ' Posts any ids left after the last full batch; if the count is an exact multiple of the
        ' batch size, no post is made here.
        If ContaSms > 0 Then

            data = "UserName_DorveNix=" & Uri.EscapeDataString(If(My.Settings.NickName, "")) & "&Password_DorveNix=" & Uri.EscapeDataString(If(My.Settings.Password, "")) & "&" & "NumIdSmsInviati_DorveNix=" & ContaSms.ToString & data
            risu = PHP("https://service-host.example/TuaSimIta/ControlPanelConBorsellino/CancellaSmsBlocked.php", "POST", data)

        End If

        ' Returns the last server reply, either from the final partial batch or from the last full
        ' batch.
        e.Result = risu

    End Sub

    ''' <summary>
    ''' Same result handling as the reset: on "ok" the list is reloaded from the server, so deleted
    ''' messages drop out of the grid.
    ''' </summary>
    Private Sub cancellaSmsBackground_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles cancellaSmsBackground.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            EventClass.ChiudiWinDiAttesa()
            MessageBox.Show(e.Error.Message)
        Else

            Dim myArr As String()
            myArr = Split(e.Result, Costanti.Separatore1)
            If myArr.Length < 2 Then
                Try
                    EventClass.ChiudiWinDiAttesa()
                    Dim a As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    a.ShowDialog()


                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                End Try

            Else

                If myArr(1).ToLower = "ok" Then
                    Try
                        ' Fetches on the UI thread, then rebuilds the rows with the same decoding
                        ' as Loaded.
                        CaricaSmsBloccati()
                        myVisuaDati.Clear()
                        For k = 0 To Costanti.arrDatiSmsBlocked.Count - 1
                            Dim DatiSmsBlockedTemp As DatiSmsBlocked = Costanti.arrDatiSmsBlocked.ElementAt(k)
                            If DatiSmsBlockedTemp.Address = "" Then
                                DatiSmsBlockedTemp.Address = "Non Valido"
                            End If
                            Dim abyte As Byte
                            Dim utf8_byte() As Byte = Nothing
                            ReDim utf8_byte(DatiSmsBlockedTemp.TextSms.Length - 1)
                            For i As Integer = 0 To (DatiSmsBlockedTemp.TextSms.Length - 1)
                                ' A character above 255 means the text is already decoded: it is shown as it is.
                                If AscW(DatiSmsBlockedTemp.TextSms.Chars(i)) > 255 Then utf8_byte = Encoding.UTF8.GetBytes(DatiSmsBlockedTemp.TextSms) : Exit For
                                abyte = Convert.ToInt32(DatiSmsBlockedTemp.TextSms.Chars(i))
                                utf8_byte(i) = abyte
                            Next
                            Dim Messaggio As String = Encoding.UTF8.GetString(utf8_byte)

                            myVisuaDati.Add(New DatiTabellaDiInvio With {.IdSms = DatiSmsBlockedTemp.IdSms, .TextSms = Messaggio, .Address = DatiSmsBlockedTemp.Address, .TentativiDiInvio = DatiSmsBlockedTemp.TentativiDiInvio, .TipoDiErrore = DatiSmsBlockedTemp.TipoDiErrore})


                        Next
                        view2.Source = myVisuaDati
                        ListView1.DataContext = view2
                        ' Closed after the grid is rebuilt; an exception during the rebuild goes
                        ' to the Catch below instead.
                        EventClass.ChiudiWinDiAttesa()


                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                    End Try

                Else

                    Try

                        EventClass.ChiudiWinDiAttesa()
                        Dim a As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Write Error to Server"
                        a.ShowDialog()


                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)

                    End Try

                End If

            End If

        End If

    End Sub

    
End Class
