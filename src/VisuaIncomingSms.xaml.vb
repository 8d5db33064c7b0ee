Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Windows.Data

''' <summary>
''' Window that lists the SMS received for the stored account and deletes the selected ones on the
''' server. Loading runs on the UI thread. Deletion runs on a BackgroundWorker, and the list is
''' reloaded from the server when deletion succeeds.
''' </summary>
Public Class VisuaIncomingSms
    Private view2 As New CollectionViewSource
    ''' <summary>
    ''' Shared, so every instance of the window fills the same collection. Visualizza_Loaded clears
    ''' it first so that rows from an earlier opening do not stay.
    ''' </summary>
    Public Shared WithEvents myVisuaDati As New ObservableCollection(Of DatiTabellaIncomingSms)
    Private arrDatiIncomingSms As New List(Of DatiIncomingSms)
    ''' <summary>
    ''' Filled on the UI thread in CancellaSms_Click before RunWorkerAsync and only read afterwards
    ''' by DoWork on the worker thread. It is cleared at the start of each delete click.
    ''' </summary>
    Private ListaIdSmsDaInviare_PerBackGrownd As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Created in Visualizza_Loaded. Because the field is WithEvents, the DoWork and
    ''' RunWorkerCompleted handlers attach when it is assigned.
    ''' </summary>
    Private WithEvents cancellaSmsBackground As BackgroundWorker

    Private Sub Uscita_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Uscita.Click
        Me.DialogResult = True
    End Sub

    Private Sub Visualizza_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        cancellaSmsBackground = New BackgroundWorker
        myVisuaDati.Clear()
        CaricaIncomingSms()

        ' Each record is cut to its first 1000 characters and line breaks become spaces. CRLF is
        ' replaced before LF so that "a" CRLF "b" becomes "a b" with one space, not a space plus a
        ' leftover CR.
        For I As Integer = 0 To arrDatiIncomingSms.Count - 1
            Dim myDatiDaAggiungere As DatiIncomingSms = arrDatiIncomingSms.ElementAt(I)
            myDatiDaAggiungere.TextSms = Strings.Left(myDatiDaAggiungere.TextSms, 1000)
            myDatiDaAggiungere.TextSms = myDatiDaAggiungere.TextSms.Replace(vbCrLf, " ")
            myDatiDaAggiungere.TextSms = myDatiDaAggiungere.TextSms.Replace(vbLf, " ")
            Dim asciiCode As Byte
            Dim myByteStr() As Byte = Nothing
            ' One byte per character. For empty text this gives an empty array, and GetString then
            ' returns an empty string.
            ReDim myByteStr(myDatiDaAggiungere.TextSms.Length - 1)
            ' Characters up to 255 are taken as raw bytes, so UTF-8 that arrived read one byte per
            ' character is decoded again. For example, "Ã¨" (0xC3, 0xA8) becomes the single
            ' character "è".
            For k As Integer = 0 To myDatiDaAggiungere.TextSms.Length - 1
                ' A character above 255 means the text is already decoded: it is shown as it is.
                If AscW(myDatiDaAggiungere.TextSms.Chars(k)) > 255 Then myByteStr = System.Text.Encoding.UTF8.GetBytes(myDatiDaAggiungere.TextSms) : Exit For
                asciiCode = Convert.ToInt32(myDatiDaAggiungere.TextSms.Chars(k))
                myByteStr(k) = asciiCode
            Next
            ' If the loop exited early, the bytes are the UTF-8 encoding of the text itself, so
            ' decoding returns the text unchanged.
            Dim myStringSms As String = System.Text.Encoding.UTF8.GetString(myByteStr)
            myVisuaDati.Add(New DatiTabellaIncomingSms With {.OwnerId = myDatiDaAggiungere.OwnerId, _
                                                .IdSms = myDatiDaAggiungere.IdSms, _
                                                .TextSms = myStringSms, _
                                                .Address = myDatiDaAggiungere.Address, _
                                                .TimeArrivoSms = myDatiDaAggiungere.TimeArrivoSms _
                                                })
        Next
        ' The bound collection is wrapped in the CollectionViewSource and given to the list as its
        ' data context.
        view2.Source = myVisuaDati
        ListView1.DataContext = view2
    End Sub

    ''' <summary>
    ''' Posts the stored credentials and rebuilds arrDatiIncomingSms from the reply. The reply is
    ''' split on Costanti.Separatore1: part 1 is the status and parts from 2 on are records. For
    ''' example, "A", Separatore1, "ok", Separatore1, "R1" gives ["A", "ok", "R1"] with one record.
    ''' </summary>
    Private Sub CaricaIncomingSms()
        Dim risposta As String
        risposta = PHP("https://sms-panel.example/api/VisuaSmsRicevuti.php", _
               "POST", _
               "&UserName_DorveNix=" + CodificaParametro(My.Settings.NickName) + "&Password_DorveNix=" + CodificaParametro(My.Settings.Password))

        ' Cleared before any check, so on every error path the caller finds an empty list.
        arrDatiIncomingSms.Clear()
        Dim arrRisp() As String = Split(risposta, Costanti.Separatore1)

        ' A reply with fewer than two parts cannot carry a status.
        If arrRisp.Length < 2 Then
            Try
                Dim myMsg As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"
                myMsg.ShowDialog()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
            Exit Sub
        End If

        ' The status compare ignores case, so "OK" is accepted too.
        If arrRisp(1).ToLower = "ok" Then
            Try
                If arrRisp.Count > 2 Then
                    For index = 2 To arrRisp.Count - 1
                        ' Empty parts, such as one after a trailing separator, are skipped.
                        If arrRisp(index) = "" Then Continue For
                        ' Fields are id, address, text and arrival time, split on Separatore2. A
                        ' record with fewer than four fields throws here. The empty Catch then
                        ' ends parsing, and records added before it stay in the list.
                        Dim arrInvio() As String = Split(arrRisp(index), Costanti.Separatore2)
                        Dim mydatiSms As New DatiIncomingSms
                        mydatiSms.IdSms = arrInvio(0)
                        mydatiSms.Address = arrInvio(1)
                        mydatiSms.TextSms = arrInvio(2)
                        mydatiSms.TimeArrivoSms = arrInvio(3)
                        arrDatiIncomingSms.Add(mydatiSms)
                    Next
                End If
            Catch ex As Exception
            End Try
            Try
                ' Reached on an "ok" status that produced no record, including when parsing
                ' stopped at the first record.
                If arrDatiIncomingSms.Count = 0 Then
                    Dim myMsg As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Non ci sono Sms ricevuti da visualizzare"
                    myMsg.ShowDialog()
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
            Exit Sub

        Else
            Try
                Dim myMsg As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Write error to server"
                myMsg.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Sends data as a UTF-8 form-urlencoded body and returns the whole reply text. Any exception,
    ''' including the WebException that GetResponse throws for an HTTP error status, turns into the
    ''' text "ERROR". The function declares no return type, so callers receive it as Object.
    ''' </summary>
    Public Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)

        Try
            Dim myrequest As System.Net.WebRequest = _
               System.Net.WebRequest.Create(url)
            myrequest.Method = method

            Dim byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(data)

            myrequest.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength must match the byte count, not the character count, because non-ASCII
            ' characters take more than one UTF-8 byte.
            myrequest.ContentLength = byteData.Length

            Dim postStream As System.IO.Stream = myrequest.GetRequestStream()

            postStream.Write(byteData, 0, byteData.Length)

            postStream.Close()

            Dim myresponse As System.Net.WebResponse = myrequest.GetResponse()

            postStream = myresponse.GetResponseStream()

            Dim reader As System.IO.StreamReader = _
               New System.IO.StreamReader(postStream)

            Dim retorno As String = reader.ReadToEnd()

            reader.Close()
            postStream.Close()
            myresponse.Close()

            Return retorno
        Catch ex As Exception
            Return "ERROR"

        End Try

    End Function

    Private Sub SelezionaTutto_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SelezionaTutto.Click
        ListView1.SelectAll()
    End Sub

    Private Sub DeSelezTutto_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeSelezTutto.Click
        ' An index of -1 clears the whole selection.
        ListView1.SelectedIndex = -1
    End Sub

    Private Sub CancellaSms_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancellaSms.Click

        If ConnessioneInternet.IsInternetAvailable = False Then
            MyMsMsg1opzioni1Riga("Internet connection not present")
            Exit Sub
        End If
        ' Emptied before the checks, so an aborted click leaves no ids from an earlier deletion.
        ListaIdSmsDaInviare_PerBackGrownd.Clear()
        If ListView1.SelectedItems.Count = 0 Then
            MyMsMsg1opzioni1Riga("Non ci sono sms selezionati da cancellare")
            Exit Sub
        Else
            Dim Msg2 As New Msg2opzioni1Riga
            My.MySettings.Default.Messaggio1Riga = "Confermi cancellazione degli sms?"
            Msg2.ShowDialog()

            ' DialogResult is a nullable Boolean; a False result returns before any id is
            ' collected.
            If Not Msg2.DialogResult Then Exit Sub
            For i = 0 To ListView1.SelectedItems.Count - 1
                Dim myDatiTabString As DatiTabellaIncomingSms
                myDatiTabString = ListView1.SelectedItems.Item(i)
                ListaIdSmsDaInviare_PerBackGrownd.Add(myDatiTabString.IdSms)
            Next
            ' The worker starts before the modal wait window opens. ShowDialog blocks this method
            ' until the window closes, and the completion handler runs on the UI thread meanwhile
            ' and calls EventClass.ChiudiWinDiAttesa.
            cancellaSmsBackground.RunWorkerAsync()
            Try
                Dim WinMsgDiAttesa As New MsgDiAttesa
                WinMsgDiAttesa.myMessage = "Cancellazione in corso ...."
                WinMsgDiAttesa.ShowDialog()
            Catch ex As Exception
                EventClass.ChiudiWinDiAttesa()
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The text reaches the dialog through My.Settings.Messaggio1Riga, set before the dialog is
    ''' created. Owner is this window.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim myMsg As New Msg1opzioni1Riga
        myMsg.Owner = Me
        Try
            myMsg.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and posts the selected ids in batches of
    ''' Costanti.NumSmsPacchettoPOST. Each body holds the credentials, the batch count and keys
    ''' numbered from 0. With a batch size of 2, ids a, b, c go as IdSmsKey_0=a&amp;IdSmsKey_1=b
    ''' with count 2, then IdSmsKey_0=c with count 1.
    ''' </summary>
    Private Sub cancellaSmsBackground_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles cancellaSmsBackground.DoWork
        Dim Messaggio As String = ""
        Dim myIdSms As String
        Dim myIndex As Integer = 0
        Dim rispostaString As String = ""

        For I As Integer = 0 To ListaIdSmsDaInviare_PerBackGrownd.Count - 1
            myIdSms = ListaIdSmsDaInviare_PerBackGrownd.Item(I)
            ' Ids are appended as they are, without CodificaParametro.
            Messaggio = Messaggio + "&IdSmsKey_" + myIndex.ToString + "=" + myIdSms
            myIndex = myIndex + 1

            ' The credentials and count are put in front of the keys only when a batch is full,
            ' because the count is known only then.
            If myIndex >= Costanti.NumSmsPacchettoPOST Then
                Messaggio = "UserName_DorveNix=" + CodificaParametro(My.Settings.NickName) + _
                             "&Password_DorveNix=" + CodificaParametro(My.Settings.Password) + _
                             "&NumIdSmsInviati_DorveNix=" + myIndex.ToString + Messaggio
                rispostaString = PHP("https://sms-panel.example/api/CancellaIncomingSms.php", "POST", Messaggio)
                Messaggio = ""
                myIndex = 0
                ' A 300 ms pause follows each full batch before the next one is built.
                Threading.Thread.Sleep(300)
                Dim arrRisp() As String = Split(rispostaString, Costanti.Separatore1)


                ' A failed full batch stops the loop. Its reply becomes the result, and later ids
                ' are not sent.
                If arrRisp.Length < 2 Then
                    e.Result = rispostaString
                    Exit Sub
                End If

                If arrRisp(1).ToLower <> "ok" Then
                    e.Result = rispostaString
                    Exit Sub
                End If
            End If
        Next
        ' Sends the remaining ids, if any. When the id count is an exact multiple of the batch
        ' size, nothing is left and the result is the reply to the last full batch.
        If myIndex > 0 Then
            Messaggio = "UserName_DorveNix=" + CodificaParametro(My.Settings.NickName) + _
                              "&Password_DorveNix=" + CodificaParametro(My.Settings.Password) + _
                              "&NumIdSmsInviati_DorveNix=" + myIndex.ToString + Messaggio
            rispostaString = PHP("https://sms-panel.example/api/CancellaIncomingSms.php", "POST", Messaggio)
        End If
        ' Only the last reply is passed on; RunWorkerCompleted reads the same status layout from
        ' it.
        e.Result = rispostaString
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Every branch except the success path closes the wait window before
    ''' showing its own message.
    ''' </summary>
    Private Sub cancellaSmsBackground_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles cancellaSmsBackground.RunWorkerCompleted
        If (e.Error IsNot Nothing) Then
            EventClass.ChiudiWinDiAttesa()
            System.Windows.MessageBox.Show(e.Error.Message)
        Else
            ' Parsed with the same layout as in CaricaIncomingSms: fewer than two parts means no
            ' status, and part 1 is the status.
            Dim arrRisp() As String = Split(e.Result, Costanti.Separatore1)


            If arrRisp.Length < 2 Then
                Try
                    EventClass.ChiudiWinDiAttesa()
                    Dim myMsg As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    myMsg.ShowDialog()

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                End Try
                Exit Sub
            End If

            If arrRisp(1).ToLower = "ok" Then

                Try

                    ' The server list is fetched again so that deleted messages disappear. The
                    ' rows are then rebuilt with the same cutting and decoding as
                    ' Visualizza_Loaded.
                    CaricaIncomingSms()
                    ' Cleared after the fetch and before refilling, so the bound list is empty
                    ' only while the rows are rebuilt.
                    myVisuaDati.Clear()
                    For I As Integer = 0 To arrDatiIncomingSms.Count - 1
                        Dim myDatiDaAggiungere As DatiIncomingSms = arrDatiIncomingSms.ElementAt(I)
                        myDatiDaAggiungere.TextSms = Strings.Left(myDatiDaAggiungere.TextSms, 1000)
                        myDatiDaAggiungere.TextSms = myDatiDaAggiungere.TextSms.Replace(vbCrLf, " ")
                        myDatiDaAggiungere.TextSms = myDatiDaAggiungere.TextSms.Replace(vbLf, " ")
                        Dim asciiCode As Byte
                        Dim myByteStr() As Byte = Nothing
                        ReDim myByteStr(myDatiDaAggiungere.TextSms.Length - 1)
                        For k As Integer = 0 To myDatiDaAggiungere.TextSms.Length - 1
                            ' A character above 255 means the text is already decoded: it is shown as it is.
                            If AscW(myDatiDaAggiungere.TextSms.Chars(k)) > 255 Then myByteStr = System.Text.Encoding.UTF8.GetBytes(myDatiDaAggiungere.TextSms) : Exit For
                            asciiCode = Convert.ToInt32(myDatiDaAggiungere.TextSms.Chars(k))
                            myByteStr(k) = asciiCode
                        Next
                        Dim myStringSms As String = System.Text.Encoding.UTF8.GetString(myByteStr)
                        myVisuaDati.Add(New DatiTabellaIncomingSms With {.OwnerId = myDatiDaAggiungere.OwnerId, _
                                                            .IdSms = myDatiDaAggiungere.IdSms, _
                                                            .TextSms = myStringSms, _
                                                            .Address = myDatiDaAggiungere.Address, _
                                                            .TimeArrivoSms = myDatiDaAggiungere.TimeArrivoSms _
                                                            })
                    Next
                    view2.Source = myVisuaDati
                    ListView1.DataContext = view2
                    ' The wait window is closed only after the list is rebuilt. An exception
                    ' before this point goes to the Catch, which does not call ChiudiWinDiAttesa.
                    EventClass.ChiudiWinDiAttesa()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                End Try
            Else
                Try
                    EventClass.ChiudiWinDiAttesa()
                    Dim myMsg As New Msg1opzioni1Riga
                    ' Reached when the deletion reply has a status other than "ok".
                    My.Settings.Messaggio1Riga = "Write Error to Server"
                    myMsg.ShowDialog()

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                End Try
            End If

        End If
    End Sub
End Class
