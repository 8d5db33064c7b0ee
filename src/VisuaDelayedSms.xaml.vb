Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows
Imports System.ComponentModel
Imports System.Text

Imports System.Net
Imports System.Net.Mail
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows.Data
Partial Public Class VisuaDelayedSms
    Inherits System.Windows.Window

    Public Shared WithEvents myVisuaDati As New ObservableCollection(Of DatiTabellaSms)

    Dim view2 As CollectionViewSource = New CollectionViewSource()

    Dim ListaIdSmsDaInviare_PerBackGrownd As New List(Of String)
    ''' <summary>
    ''' Per la Backgrownd
    ''' </summary>
    Private WithEvents cancellaSmsBackground As BackgroundWorker

    ''' <summary>
    ''' Runs when the window opens: it creates the delete worker and fills the grid from
    ''' arrSmsInviatiDaTutti, so that array must already be loaded before the window is shown.
    ''' </summary>
    Private Sub Visualizza_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        cancellaSmsBackground = New BackgroundWorker

        myVisuaDati.Clear()

        ' Each stored message becomes one row, and its text is repaired first, because it may hold
        ' UTF-8 bytes stored one per character.
        For i As Integer = 0 To arrSmsInviatiDaTutti.Count - 1
            Dim myDatiPresiDallArr As DatiSms = arrSmsInviatiDaTutti.ElementAt(i)

            Dim utf8_byte() As Byte = Nothing
            Dim aByte As Byte

            ReDim utf8_byte(myDatiPresiDallArr.SmsText.Length - 1)
            For j As Integer = 0 To myDatiPresiDallArr.SmsText.Length - 1
                ' A character above 255 means the text is already decoded: it is shown as it is.
                If AscW(myDatiPresiDallArr.SmsText(j)) > 255 Then utf8_byte = System.Text.Encoding.UTF8.GetBytes(myDatiPresiDallArr.SmsText) : Exit For
                ' Each character of 255 or less is taken as one byte. For example, the two
                ' characters Ã (0xC3) and © (0xA9) become the bytes C3 A9, which decode below to
                ' "é". Empty text gives a zero-length array and an empty string.
                aByte = Convert.ToInt32(myDatiPresiDallArr.SmsText(j))

                utf8_byte(j) = aByte
            Next

            Dim myStringa As String

            myStringa = System.Text.Encoding.UTF8.GetString(utf8_byte)

            myVisuaDati.Add(New DatiTabellaSms() With {.SenderId = myDatiPresiDallArr.SenderId, .SmsText = myStringa, .recipient = myDatiPresiDallArr.recipient, .IdSms = myDatiPresiDallArr.IdSms, .DataInvio = myDatiPresiDallArr.DataInvio})
        Next

        ' The grid binds to the view, not straight to the collection, so later Clear/Add calls on
        ' myVisuaDati show up in the list.
        view2.Source = myVisuaDati
        ListView1.DataContext = view2
    End Sub
    Private Sub SelezionaTutto_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SelezionaTutto.Click

        ListView1.SelectAll()
    End Sub

    Private Sub DeSelezTutto_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles DeSelezTutto.Click
        ' An index of -1 clears the whole selection.
        ListView1.SelectedIndex = -1

    End Sub
    Private Sub Uscita_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Uscita.Click
        ' Setting DialogResult closes the window when it was opened with ShowDialog.
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Shows a one-line message box. The text is passed through the setting Messaggio1Riga rather
    ''' than as an argument, so it must be written before the dialog is shown.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)

        My.Settings.Messaggio1Riga = messaggio
        Dim Mypage As New Msg1opzioni1Riga
        Mypage.Owner = Me

        Try
            Mypage.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try

    End Sub

    ''' <summary>
    ''' Sends data as a form-urlencoded body with the given method and returns the whole reply text.
    ''' Any exception, including an HTTP error status raised by GetResponse, becomes the string
    ''' "ERROR", which callers then treat as an unreadable reply.
    ''' </summary>
    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
        Try

            'Send the POST
            Dim webRequest As WebRequest = WebRequest.Create(url)
            webRequest.Method = method
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(data)
            webRequest.ContentType = "application/x-www-form-urlencoded"
            webRequest.ContentLength = byteArray.Length
            Dim dataStream As Stream = webRequest.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            'Get the post response, and read it.
            Dim webResponse As WebResponse = webRequest.GetResponse()
            dataStream = webResponse.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            Dim Risultato As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            webResponse.Close()
            Return Risultato

        Catch ex As Exception
            Return "ERROR" 'Failed to communicate 

        End Try
    End Function
    ''' <summary>
    ''' Deletes the selected rows on the server. It checks the connection, then the selection, then
    ''' asks for confirmation, and only then collects IDs and starts the worker.
    ''' </summary>
    Private Sub CancellaSms_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CancellaSms.Click
        If IsInternetAvailable() = False Then
            MyMsMsg1opzioni1Riga("Internet connection not present")
            Exit Sub

        End If
        Dim myDatiTmp As DatiTabellaSms
        Dim i As Integer
        ' The ID list is shared with the worker thread. It is refilled here on the UI thread
        ' before the worker starts, and the worker only reads it.
        ListaIdSmsDaInviare_PerBackGrownd.Clear()

        If ListView1.SelectedItems.Count = 0 Then

            MyMsMsg1opzioni1Riga("No text message selected")
            Exit Sub
        End If

        Dim Mypage2 As New Msg2opzioni1Riga
        My.Settings.Messaggio1Riga = "Do you really want to delete this sms?"
        Mypage2.ShowDialog()

        If Mypage2.DialogResult = False Then
            Exit Sub
        End If

        For i = 0 To ListView1.SelectedItems.Count - 1
            ' Selected items are the DatiTabellaSms rows built from arrSmsInviatiDaTutti. Their
            ' IdSms is the key sent to the server.
            myDatiTmp = ListView1.SelectedItems.Item(i)
            ListaIdSmsDaInviare_PerBackGrownd.Add(myDatiTmp.IdSms)
        Next

        ' The worker is started before the modal wait window opens, so this handler blocks in
        ' ShowDialog while the deletion runs. The completion handler calls ChiudiWinDiAttesa on
        ' its paths.
        cancellaSmsBackground.RunWorkerAsync()


        Try
            Dim Mypage As New MsgDiAttesa
            Mypage.myMessage = "Deleting ...."
            Mypage.ShowDialog()
        Catch ex As Exception
            ChiudiWinDiAttesa()

            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the IDs in batches of Costanti.NumSmsPacchettoPOST. Each body holds the encoded
    ''' credentials, the batch count and pairs IdSmsKey_0…IdSmsKey_n-1, and the numbering restarts
    ''' for every batch.
    ''' </summary>
    Private Sub cancellaSmsBackground_DoWork(sender As Object, e As DoWorkEventArgs) Handles cancellaSmsBackground.DoWork
        Dim myStrInvio As String = ""
        Dim S As String
        Dim num As Integer = 0
        Dim rispostaServer As String = ""
        For i As Integer = 0 To ListaIdSmsDaInviare_PerBackGrownd.Count - 1
            S = ListaIdSmsDaInviare_PerBackGrownd.Item(i)

            ' The pairs are built first and the header is prepended once the batch is full, so the
            ' body always starts with the credentials.
            myStrInvio = myStrInvio & "&IdSmsKey_" & num.ToString & "=" & S
            num += 1
            ' If the packet size were 50 and 120 IDs were selected, two full posts of 50 go out
            ' here and the remaining 20 go out after the loop.
            If num >= Costanti.NumSmsPacchettoPOST Then
                myStrInvio = "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password) & "&NumIdSmsInviati_DorveNix=" & num.ToString & myStrInvio

                rispostaServer = PHP("https://smsgateway.example/panel/CancellaSmsDelayed.php", "POST", myStrInvio)

                myStrInvio = ""

                num = 0

                ' Leaves a short pause between consecutive batch posts.
                Thread.Sleep(300)

                Dim partiRisposta() As String = Split(rispostaServer, Costanti.Separatore1)

                ' A reply must hold at least a status field after the first separator. Otherwise
                ' the raw reply is returned and the remaining IDs are not sent. Batches already
                ' accepted stay deleted.
                If partiRisposta.Length < 2 Then

                    e.Result = rispostaServer
                    Exit Sub
                End If

                If partiRisposta(1).ToLower <> "ok" Then


                    e.Result = rispostaServer

                    Exit Sub
                End If

            End If
        Next

        ' When the ID count is an exact multiple of the batch size, nothing is left here, and the
        ' result is the last full batch's reply.
        If num > 0 Then
            myStrInvio = "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password) & "&NumIdSmsInviati_DorveNix=" & num.ToString & myStrInvio

            rispostaServer = PHP("https://smsgateway.example/panel/CancellaSmsDelayed.php", "POST", myStrInvio)
        End If


        e.Result = rispostaServer

    End Sub
    ''' <summary>
    ''' Runs on the UI thread. It reads the worker's reply with the same layout: field 1 is the
    ''' status, compared case-insensitively with "ok".
    ''' </summary>
    Private Sub cancellaSmsBackground_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles cancellaSmsBackground.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            ChiudiWinDiAttesa()
            MessageBox.Show(e.Error.Message)
        Else

            Dim partiRisposta() As String = Split(e.Result, Costanti.Separatore1)

            If partiRisposta.Length < 2 Then
                Try

                    ChiudiWinDiAttesa()
                    Dim Mypage As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Server Connection Error"


                    Mypage.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                End Try
            Else
                If partiRisposta(1).ToLower = "ok" Then
                    Try
                        ' On success, the list is reloaded from the server into
                        ' arrSmsInviatiDaTutti. CaricaSmsDelayed also fills myVisuaDati without
                        ' repairing the text, so the collection is cleared and rebuilt here with
                        ' the byte decoding.
                        CaricaSmsDelayed()

                        myVisuaDati.Clear()


                        For i As Integer = 0 To arrSmsInviatiDaTutti.Count - 1
                            Dim myDatiPresiDallArr As DatiSms = arrSmsInviatiDaTutti.ElementAt(i)
                            ' An empty recipient is replaced in the stored DatiSms object itself,
                            ' not only in the displayed row.
                            If myDatiPresiDallArr.recipient = "" Then
                                myDatiPresiDallArr.recipient = "Non Valido"
                            End If
                            Dim utf8_byte() As Byte = Nothing
                            Dim aByte As Byte

                            ReDim utf8_byte(myDatiPresiDallArr.SmsText.Length - 1)
                            For j As Integer = 0 To myDatiPresiDallArr.SmsText.Length - 1
                                ' A character above 255 means the text is already decoded: it is shown as it is.
                                If AscW(myDatiPresiDallArr.SmsText(j)) > 255 Then utf8_byte = System.Text.Encoding.UTF8.GetBytes(myDatiPresiDallArr.SmsText) : Exit For
                                aByte = Convert.ToInt32(myDatiPresiDallArr.SmsText(j))

                                utf8_byte(j) = aByte
                            Next

                            Dim myStringa As String

                            myStringa = System.Text.Encoding.UTF8.GetString(utf8_byte)
                            myVisuaDati.Add(New DatiTabellaSms() With {.SenderId = myDatiPresiDallArr.SenderId, .SmsText = myStringa, .recipient = myDatiPresiDallArr.recipient, .IdSms = myDatiPresiDallArr.IdSms, .DataInvio = myDatiPresiDallArr.DataInvio})
                        Next

                        view2.Source = myVisuaDati
                        ListView1.DataContext = view2

                        ChiudiWinDiAttesa()


                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                    End Try
                Else

                    Try

                        ChiudiWinDiAttesa()
                        Dim Mypage As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = "Write Error to Server"


                        Mypage.ShowDialog()

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                    End Try


                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Downloads the pending messages for the current account into arrSmsInviatiDaTutti. Field 1 of
    ''' the reply is the status, and each later non-empty field is one message.
    ''' </summary>
    Sub CaricaSmsDelayed()
        Dim risultato As String = PHP("https://smsgateway.example/panel/VisuaDelayedSms.php", "POST", "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        ' The array is cleared before the reply is checked, so a failed download leaves it empty.
        arrSmsInviatiDaTutti.Clear()
        Dim partiRisultato() As String = Split(risultato, Costanti.Separatore1)

        If partiRisultato.Length < 2 Then

            Try

                Dim Mypage As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Server Connection Error"


                Mypage.ShowDialog()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
        Else
            If partiRisultato(1).ToLower = "ok" Then
                Try
                    If partiRisultato.Count > 2 Then
                        Dim recipient As String
                        For i As Integer = 2 To partiRisultato.Count - 1
                            If partiRisultato(i) <> "" Then
                                ' Record fields are by position: 0 sender, 1 text, 2 recipient, 3
                                ' date, 4 ID.
                                Dim split2() As String = Split(partiRisultato(i), Costanti.Separatore2)
                                Dim myDatiPresiDallArr As New DatiSms
                                myDatiPresiDallArr.SenderId = split2(0)
                                myDatiPresiDallArr.SmsText = split2(1)
                                recipient = split2(2)
                                If recipient = "" Then

                                    recipient = "Numero non corretto"

                                End If
                                myDatiPresiDallArr.recipient = recipient
                                myDatiPresiDallArr.IdSms = split2(4)

                                Dim MySday As String = split2(3)
                                ' The server date is parsed and converted to local time, then
                                ' stored as a string in the current culture's format.
                                Dim MydayTransit As DateTime = DateTime.Parse(MySday).ToLocalTime
                                MySday = MydayTransit.ToString


                                myDatiPresiDallArr.DataInvio = MySday
                                ' A malformed record, such as one with fewer than five fields or
                                ' an unparsable date, throws into the empty Catch below. Parsing
                                ' then stops, and only the records added before it are kept.
                                arrSmsInviatiDaTutti.Add(myDatiPresiDallArr)

                            End If

                        Next
                    End If

                Catch ex As Exception

                End Try
                Try
                    ' With no messages, a notice is shown and the grid keeps its earlier rows.
                    If arrSmsInviatiDaTutti.Count = 0 Then


                        Dim MypageSms As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = ("Non ci sono Sms da visualizzare")
                        MypageSms.ShowDialog()

                    Else
                        myVisuaDati.Clear()

                        For i As Integer = 0 To arrSmsInviatiDaTutti.Count - 1
                            Dim myDatiPresiDallArr As DatiSms = arrSmsInviatiDaTutti.ElementAt(i)
                            ' These rows are built from the text as received, without the byte
                            ' decoding done in the other two loaders.
                            myVisuaDati.Add(New DatiTabellaSms() With {.SenderId = myDatiPresiDallArr.SenderId, .SmsText = myDatiPresiDallArr.SmsText, .recipient = myDatiPresiDallArr.recipient, .DataInvio = myDatiPresiDallArr.DataInvio})

                        Next

                        view2.Source = myVisuaDati
                        ListView1.DataContext = view2

                    End If

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                End Try
            Else
                Try
                    ' On a non-ok status, field 2 carries the server's message, and it is shown
                    ' unless it contains "Non presenti". If field 2 is absent, the index error is
                    ' reported through MsgBox instead.
                    If partiRisultato(2).Contains("Non presenti") = False Then

                        Dim Mypage As New Msg1opzioni1Riga
                        My.Settings.Messaggio1Riga = partiRisultato(2)
                        Mypage.ShowDialog()

                    End If

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
                End Try


            End If
        End If
    End Sub
End Class
