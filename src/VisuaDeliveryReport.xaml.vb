Imports System.Xaml
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data


''' <summary>
''' Shows SMS delivery-report rows in a ListView, lets the user sort them by clicking column
''' headers, and deletes selected messages on a remote server. The caller fills listDeliveryReport
''' before the window loads. ListView1_Loaded copies each entry into the shared myVisuaDati
''' collection, which view2 exposes as the list's DataContext. Deletion collects the IdSms of the
''' selected rows and starts a BackgroundWorker that posts them in batches while a modal wait window
''' is open. The completion handler calls EventClass.ChiudiWinDiAttesa and, on an "ok" reply,
''' reloads the whole report from the server through CaricaDeliveryReport. Every server reply is
''' split on Costanti.Separatore1, and its second field is the status.
''' </summary>
Public Class VisuaDeliveryReport ' NO debe ereditare da Window, lo prende dallo Xaml
   ' myVisuaDati è la collection degli elementi conetnuti nella ListView. Esposta anche verso l'esterna di classe.
   Public Shared WithEvents myVisuaDati As New ObservableCollection(Of DatiTabellaDeliveryReport)
   ''' <summary>
   ''' Read only in ListView1_Loaded, so it must be filled before the list loads. Later reloads
   ''' write myVisuaDati directly and never update this list.
   ''' </summary>
   Public listDeliveryReport As New List(Of DatiDeliveryReport)
   ''' <summary>
   ''' Filled on the UI thread by CancellaSms_Click and read by DoWork on the worker thread. It is
   ''' cleared at each click before refilling, so it must not change while the worker runs.
   ''' </summary>
   Dim ListaIdSmsDaInviare_PerBackGrownd As New List(Of String)
   ''' <summary>
   ''' Created in ListView1_Loaded. Because it is declared WithEvents, the DoWork and
   ''' RunWorkerCompleted handlers attach when it is assigned, so a deletion before Loaded would
   ''' find Nothing.
   ''' </summary>
   Dim WithEvents cancellaSmsBackground As BackgroundWorker
   ' View per eseguire gli ordinamenti alfabtetici quando si clicca sulla colonna scelta.
   Dim view2 As New CollectionViewSource

#Region "ORDINAMENTO LISTVIEW PER COLONNE"


   ''' <summary>
   ''' The clicked header's Tag names the property to sort on. Only the first SortDescription is
   ''' inspected. Example: if the list is sorted TestoSms Ascending, clicking TestoSms gives
   ''' TestoSms Descending, while clicking DataInvio gives DataInvio Descending. A Tag that matches
   ''' none of the six names leaves the sort unchanged.
   ''' </summary>
   Private Sub listview1ColumnHeader_Click(sender As Object, e As System.Windows.RoutedEventArgs)
      ' ordina la colonna in ordine decrescente se è in ordine ascendente, o viceversa.
      ' View1.Items.SortDescriptions contiene la lista delle proprietà da ordinare della ObservableColletion in ordine di priorità.
      Dim l As ComponentModel.SortDescriptionCollection = ListView1.Items.SortDescriptions
      ' With no sort applied, proprieta stays "", so the first click on any recognised column
      ' always takes the descending branch.
      Dim nn As Integer = l.Count
      Dim proprieta As String = ""
      ' This default is only kept when no sort exists, and in that case it is never compared,
      ' because proprieta cannot match.
      Dim ordineApplicato As ListSortDirection = ListSortDirection.Descending
      If nn > 0 Then
         proprieta = l.Item(0).PropertyName
         ordineApplicato = l.Item(0).Direction
      End If
      ' cerca il campo/proprietà sul quale è stato cliccato, contenuto nella propretà <Tag> dell'intestazione cliccata.
      Dim campo As String = e.Source.tag
      ' verifica se era stato già ordinato in base a quella proprietà/campo.
      If campo = "PhoneDestinatario" Then
         ' True only when this column is already the primary sort key, so a repeat click just
         ' flips its direction.
         If proprieta = "PhoneDestinatario" Then
            ' bisogna invertire l'ordinamento.
            If ordineApplicato = ListSortDirection.Ascending Then
               ' Clearing before adding keeps a single sort key; otherwise older keys would stay
               ' and keep priority over the new one.
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Descending))
            Else
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Ascending))
            End If
         Else
            ' di norma si ordina in ordine Decrescente
            ListView1.Items.SortDescriptions.Clear()
            ' A column that was not sorted before always starts descending.
            ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription("PhoneDestinatario", ComponentModel.ListSortDirection.Descending))
         End If
      End If

      '"PhoneDestinatario"   "TestoSms"   "RisultatoInvio"   "TipoDiErrore"   "DataInvio"   "DataConsegnaReport"
      If campo = "TestoSms" Then
         If proprieta = "TestoSms" Then
            ' bisogna invertire l'ordinamento.
            If ordineApplicato = ListSortDirection.Ascending Then
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Descending))
            Else
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Ascending))
            End If
         Else
            ' di norma si ordina in ordine Decrescente
            ListView1.Items.SortDescriptions.Clear()
            ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription("TestoSms", ComponentModel.ListSortDirection.Descending))
         End If
      End If

      ' The same toggle rule applies to each of the remaining columns; only the property name
      ' changes.
      If campo = "RisultatoInvio" Then
         If proprieta = "RisultatoInvio" Then
            ' bisogna invertire l'ordinamento.
            If ordineApplicato = ListSortDirection.Ascending Then
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Descending))
            Else
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Ascending))
            End If
         Else
            ' di norma si ordina in ordine Decrescente
            ListView1.Items.SortDescriptions.Clear()
            ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription("RisultatoInvio", ComponentModel.ListSortDirection.Descending))
         End If
      End If

      If campo = "TipoDiErrore" Then
         If proprieta = "TipoDiErrore" Then
            ' bisogna invertire l'ordinamento.
            If ordineApplicato = ListSortDirection.Ascending Then
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Descending))
            Else
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Ascending))
            End If
         Else
            ' di norma si ordina in ordine Decrescente
            ListView1.Items.SortDescriptions.Clear()
            ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription("TipoDiErrore", ComponentModel.ListSortDirection.Descending))
         End If
      End If

      ' Dates are ordered by the property's own type in DatiTabellaDeliveryReport, so the order
      ' depends on how that class stores them.
      If campo = "DataInvio" Then
         If proprieta = "DataInvio" Then
            ' bisogna invertire l'ordinamento.
            If ordineApplicato = ListSortDirection.Ascending Then
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Descending))
            Else
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Ascending))
            End If
         Else
            ' di norma si ordina in ordine Decrescente
            ListView1.Items.SortDescriptions.Clear()
            ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription("DataInvio", ComponentModel.ListSortDirection.Descending))
         End If
      End If

      If campo = "DataConsegnaReport" Then
         If proprieta = "DataConsegnaReport" Then
            ' bisogna invertire l'ordinamento.
            If ordineApplicato = ListSortDirection.Ascending Then
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Descending))
            Else
               ListView1.Items.SortDescriptions.Clear()
               ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(proprieta, ComponentModel.ListSortDirection.Ascending))
            End If
         Else
            ' di norma si ordina in ordine Decrescente
            ListView1.Items.SortDescriptions.Clear()
            ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription("DataConsegnaReport", ComponentModel.ListSortDirection.Descending))
         End If
      End If
   End Sub
#End Region

   ''' <summary>
   ''' Runs when the ListView is loaded. It shows the help text, creates the deletion worker and
   ''' builds the displayed rows from listDeliveryReport.
   ''' </summary>
   Private Sub ListView1_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ListView1.Loaded
      ' per avvisare!
      Dim mex As String = "Per poter meglio controllare il Rapporto di Consegna degli sms desiderati, puoi mettere  in ordine alfabetico i dati secondo la colonna scelta semplicemente clickando sulla sua intestazione. "
      mex &= "Clickando una seconda volta si passerà dall'ordinamento Discendente all'ordinamento Ascendente e viceversa." & vbCrLf
      mex &= "Per meglio interpretare il Rapporto di Consegna, tenere presente che gli operatori telefonici non inviano messaggi a numeri inesistenti o altro. Per cui in questi casi non ritornerà nessun Rapporto di Consegna. "
      mex &= "Se il cellulare del destinatario è invece solo spento, prima di ricevere UNDELIVERED ci sarà da aspettare un po'. Molti Operatori Telefonici considerano, infatti, un numero non raggiungibile se non è connesso da almeno 48 ore consecutive."
      ' The help text explains header sorting and why some messages have no delivery report.
      textBox.Text = mex
      ' carica background per cancellare sms scelti dalla ListView
      cancellaSmsBackground = New BackgroundWorker
      ' carica la collection che rappresente gli elementi visualizzati nella collection
      myVisuaDati.Clear()
      ' myVisuaDati is Shared and was cleared just above, so rows from an earlier window do not
      ' stay behind. Each field is copied, and IdSms is kept so deletion can identify the server
      ' record.
      For Ciclo As Integer = 0 To Me.listDeliveryReport.Count - 1
         Dim unElem As DatiDeliveryReport = Me.listDeliveryReport.ElementAt(Ciclo)
         myVisuaDati.Add(New DatiTabellaDeliveryReport With {.PhoneDestinatario = unElem.PhoneDestinatario, .TestoSms = unElem.TestoSms, .RisultatoInvio = unElem.RisultatoInvio, .TipoDiErrore = unElem.TipoDiErrore, .DataInvio = unElem.DataInvio, .IdSms = unElem.IdSms, .DataConsegnaReport = unElem.DataConsegnaReport})
      Next
      view2.Source = myVisuaDati
      ' Sorting uses ListView1.Items.SortDescriptions, which act on the view built over this
      ' source, not on myVisuaDati itself.
      ListView1.DataContext = view2
   End Sub

   Private Sub Uscita_Click(sender As Object, e As RoutedEventArgs) Handles Uscita.Click
      ' Setting DialogResult closes a window shown with ShowDialog and hands True back to the
      ' caller.
      Me.DialogResult = True
   End Sub

   Private Sub SelezionaTutto_Click(sender As Object, e As RoutedEventArgs) Handles SelezionaTutto.Click
      ListView1.SelectAll()
   End Sub

   Private Sub DeSelezTutto_Click(sender As Object, e As RoutedEventArgs) Handles DeSelezTutto.Click
      ' An index of -1 clears the whole selection.
      ListView1.SelectedIndex = -1
   End Sub

   ''' <summary>
   ''' Order matters: internet check, selection check, confirmation, ID collection, then worker
   ''' start. ShowDialog on the wait window blocks here while the worker runs. RunWorkerCompleted is
   ''' raised on the UI thread during that modal loop and closes the wait window.
   ''' </summary>
   Private Sub CancellaSms_Click(sender As Object, e As RoutedEventArgs) Handles CancellaSms.Click
      If ConnessioneInternet.IsInternetAvailable = False Then
         MyMsMsg1opzioni1Riga("Internet connection not present")
         Exit Sub
      End If
      ' Cleared before the selection check, so an early exit never leaves IDs from a previous
      ' deletion.
      ListaIdSmsDaInviare_PerBackGrownd.Clear()
      If ListView1.SelectedItems.Count = 0 Then
         MyMsMsg1opzioni1Riga("Non ci sono sms selezionati da cancellare")
         Exit Sub
      End If
      ' chiede se vuole cancellare gli sms cancellati
      Dim w As New Msg2opzioni1Riga
      ' The prompt is passed through My.Settings.Messaggio1Riga, so it must be set before
      ' ShowDialog.
      My.Settings.Messaggio1Riga = "Confermi cancellazione degli sms?"
      w.ShowDialog()
      Dim dato As DatiTabellaDeliveryReport
      ' A False result stops here before any ID is collected or sent.
      If w.DialogResult = False Then Exit Sub
      For Ciclo As Integer = 0 To ListView1.SelectedItems.Count - 1
         ' Selected items are DatiTabellaDeliveryReport instances because the view's source is
         ' myVisuaDati.
         dato = ListView1.SelectedItems(Ciclo)
         ListaIdSmsDaInviare_PerBackGrownd.Add(dato.IdSms)
      Next
      ' The worker starts before the wait window opens, so DoWork runs while that dialog blocks
      ' this method.
      cancellaSmsBackground.RunWorkerAsync()
      Try
         Dim window As New MsgDiAttesa
         window.myMessage = "Cancellazione in corso ...."
         window.ShowDialog()
      Catch ex As Exception
         ' If the wait window cannot be shown, it is closed explicitly and the error is displayed.
         EventClass.ChiudiWinDiAttesa()
         MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
      End Try
   End Sub

   ''' <summary>
   ''' Shows a one-button notice owned by this window. The text goes through
   ''' My.Settings.Messaggio1Riga, which is set before the window is created.
   ''' </summary>
   Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
      My.Settings.Messaggio1Riga = messaggio
      ' carica la finestra di avviso
      Dim window As New Msg1opzioni1Riga
      window.Owner = Me
      Try
         window.ShowDialog()
      Catch ex As Exception
         MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
      End Try
   End Sub
#Region "BACKGROUND DELIVERY REPORT CANCELLAZIONE SMS"
   ''' <summary>
   ''' Builds form bodies with one "&amp;IdSmsKey_n=value" pair per ID, where n restarts at 0 in
   ''' each batch. Example with 7 IDs and a batch size of 3: two full posts each carry IdSmsKey_0 to
   ''' _2 with NumIdSmsInviati_DorveNix=3, and the final post carries only IdSmsKey_0 with a count
   ''' of 1.
   ''' </summary>
   Private Sub cancellaSmsBackground_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles cancellaSmsBackground.DoWork
      Dim listaId As String = ""
      Dim Id As Integer = 0
      Dim idd As String = ""
      Dim rispostaServer As String = ""
      For Ciclo As Integer = 0 To Me.ListaIdSmsDaInviare_PerBackGrownd.Count - 1
         idd = Me.ListaIdSmsDaInviare_PerBackGrownd(Ciclo)
         ' The leading "&" lets the pairs be appended straight after the count field when the
         ' header is added.
         listaId &= "&IdSmsKey_" & Id.ToString & "=" & CodificaValore(idd)
         Id += 1
         ' Costanti.NumSmsPacchettoPOST sets the batch size; once it is reached, the batch is sent
         ' immediately.
         If Id >= Costanti.NumSmsPacchettoPOST Then
            ' legge dalla pagina Php le info
            listaId = "UserName_DorveNix=" & CodificaValore(My.Settings.NickName) & "&Password_DorveNix=" & CodificaValore(My.Settings.Password) & "&NumIdSmsInviati_DorveNix=" & Id.ToString & listaId
            rispostaServer = PHP("https://delivery-panel.example/TuaSimIta/ControlPanelConBorsellino/CancellaDeliveryReport.php", "POST", listaId)
            listaId = ""
            Id = 0
            ' A short pause before the next batch is built.
            System.Threading.Thread.Sleep(300)
            ' A reply with fewer than two fields, or a second field other than "ok", ends the loop
            ' at once. The raw reply goes to RunWorkerCompleted, and the remaining IDs are not
            ' sent.
            Dim Lista() As String = Split(rispostaServer, Costanti.Separatore1)
            If Lista.Length < 2 Then
               e.Result = rispostaServer
               Exit Sub
            ElseIf Lista(1).ToLower <> "ok" Then
               e.Result = rispostaServer
               Exit Sub
            End If
         End If
      Next
      ' Sends any remainder. When the ID count is an exact multiple of the batch size, Id is 0
      ' here and rispostaServer still holds the last batch's "ok" reply.
      If Id > 0 Then
         ' legge dalla pagina Php le info
         listaId = "UserName_DorveNix=" & CodificaValore(My.Settings.NickName) & "&Password_DorveNix=" & CodificaValore(My.Settings.Password) & "&NumIdSmsInviati_DorveNix=" & Id.ToString & listaId
         rispostaServer = PHP("https://delivery-panel.example/TuaSimIta/ControlPanelConBorsellino/CancellaDeliveryReport.php", "POST", listaId)
      End If
      ' The final batch's status is not checked here; RunWorkerCompleted checks it instead.
      e.Result = rispostaServer
   End Sub

   ''' <summary>
   ''' Runs on the UI thread. It distinguishes a worker exception, a malformed reply, an "ok" reply
   ''' and any other status, and each path closes the wait window.
   ''' </summary>
   Private Sub cancellaSmsBackground_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles cancellaSmsBackground.RunWorkerCompleted
      ' verifica se c'è stata qualche eccezione non gestita nel BW
      If Not (e.Error Is Nothing) Then
         ' gestire l'eccezione
         EventClass.ChiudiWinDiAttesa()
         MessageBox.Show(e.Error.Message)
      Else
         ' e.Result holds the last server reply stored by DoWork, and it is split the same way as
         ' there.
         Dim Lista() As String = Split(e.Result, Costanti.Separatore1)
         If Lista.Length < 2 Then
            Try
               EventClass.ChiudiWinDiAttesa()
               Dim mssg1 As New Msg1opzioni1Riga
               My.Settings.Messaggio1Riga = "Server Connection Error"
               mssg1.ShowDialog()
            Catch ex As Exception
               MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
         ElseIf Lista(1).ToLower = "ok" Then
            Try
               ' The report is reloaded before the wait window closes, so the window stays up
               ' during the synchronous reload request on the UI thread.
               CaricaDeliveryReport()
               EventClass.ChiudiWinDiAttesa()
            Catch ex As Exception
               MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
         Else
            Try
               EventClass.ChiudiWinDiAttesa()
               Dim wind1 As New Msg1opzioni1Riga
               My.Settings.Messaggio1Riga = "Write Error to Server"
               wind1.ShowDialog()
            Catch ex As Exception
               MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
         End If

      End If
   End Sub
#End Region

   ''' <summary>
   ''' Percent-encodes a value so characters such as "&amp;" or "=" cannot break the form fields.
   ''' Null and empty values both become "".
   ''' </summary>
   Private Shared Function CodificaValore(ByVal valore As String) As String
      If String.IsNullOrEmpty(valore) Then Return ""
      Return Uri.EscapeDataString(valore)
   End Function

   ''' <summary>
   ''' Sends a synchronous form-encoded request with a UTF-8 body and returns the response body as
   ''' text. Any exception, including an HTTP error status raised as WebException, returns the fixed
   ''' text "ERROR" instead.
   ''' </summary>
   Public Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
      Try
         Dim request As WebRequest = WebRequest.Create(url)
         request.Method = method
         Dim byteArray As Byte() = UTF8Encoding.UTF8.GetBytes(data)
         request.ContentType = "application/x-www-form-urlencoded"
         ' ContentLength must equal the encoded byte count written below, not the character count
         ' of data.
         request.ContentLength = byteArray.Length
         Dim dataStream As Stream = request.GetRequestStream()
         dataStream.Write(byteArray, 0, byteArray.Length)
         ' The request stream is closed before GetResponse so the body is complete when the
         ' response is requested.
         dataStream.Close()

         Dim response As WebResponse = request.GetResponse()
         dataStream = response.GetResponseStream()
         Dim reader As New StreamReader(dataStream)
         Dim responseFromServer As String = reader.ReadToEnd()
         reader.Close()
         dataStream.Close()
         response.Close()
         Return responseFromServer
      Catch ex As Exception
         ' Callers have no separate error flag; they detect failure through their status check on
         ' the split reply.
         Return "ERROR"
      End Try
   End Function

#Region "CARICA DELIVERY REPORT"
   ''' <summary>
   ''' Fetches the full report again and rebuilds myVisuaDati. Field 1 of the reply must be "ok",
   ''' and each later non-empty field is one record, split on Costanti.Separatore2 into phone, text,
   ''' result, error type, sent date, delivery date and IdSms, in that order.
   ''' </summary>
   Sub CaricaDeliveryReport()
      Dim rispostaServer As String = PHP("https://delivery-panel.example/TuaSimIta/ControlPanelConBorsellino/VisuaDeliveryReport.php", "POST", "&UserName_DorveNix=" & CodificaValore(My.Settings.NickName) & "&Password_DorveNix=" & CodificaValore(My.Settings.Password))
      ' carica la collection con tutti i dati
      Dim listaDati As New List(Of DatiDeliveryReport)
      Dim lista() As String = Split(rispostaServer, Costanti.Separatore1)

      ' verifica che le info siano complete e nella sequenza voluta:  "ok < dati >"
      If lista.Length < 2 Then
         Try
            Dim mssg1 As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Server Connection Error"
            mssg1.ShowDialog()
         Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
         End Try
      ElseIf lista(1).ToLower = "ok" Then
         ' carica la collection con tutti gli Sms inviati
         Try
            ' Empty fields are skipped. A record with fewer than seven values throws, and the
            ' outer Try ends parsing while keeping the records already added.
            If lista.Count > 2 Then
               For Ciclo As Integer = 2 To lista.Count - 1
                  If lista(Ciclo) <> "" Then
                     Dim vociDati() As String = Split(lista(Ciclo), Costanti.Separatore2)
                     Dim datoss As New DatiDeliveryReport
                     datoss.PhoneDestinatario = vociDati(0)
                     datoss.TestoSms = vociDati(1)
                     datoss.RisultatoInvio = vociDati(2)
                     datoss.TipoDiErrore = vociDati(3)
                     datoss.DataInvio = vociDati(4)
                     datoss.DataConsegnaReport = vociDati(5)
                     datoss.IdSms = vociDati(6)
                     listaDati.Add(datoss)
                  End If
               Next
            End If
         Catch ex As Exception
            ' do nothing
         End Try
         ' carica le info nela collection
         Try
            ' The display is cleared even when no record arrived, so an empty reply leaves an
            ' empty list plus a notice.
            myVisuaDati.Clear()
            If listaDati.Count = 0 Then
               Dim mssg As New Msg1opzioni1Riga
               My.Settings.Messaggio1Riga = "No text message to be displayed"
               mssg.ShowDialog()
            Else
               For Ciclo As Integer = 0 To listaDati.Count - 1
                  Dim unElem As DatiDeliveryReport = listaDati.ElementAt(Ciclo)
                  myVisuaDati.Add(New DatiTabellaDeliveryReport With {.PhoneDestinatario = unElem.PhoneDestinatario, .TestoSms = unElem.TestoSms, .RisultatoInvio = unElem.RisultatoInvio, .TipoDiErrore = unElem.TipoDiErrore, .DataInvio = unElem.DataInvio, .IdSms = unElem.IdSms, .DataConsegnaReport = unElem.DataConsegnaReport})
               Next
               ' The view is reassigned to the same shared collection after it has been refilled.
               view2.Source = myVisuaDati
               ListView1.DataContext = view2
            End If
         Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
         End Try
      Else
         Try
            Dim wind1 As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Write error to server"
            wind1.ShowDialog()
         Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
         End Try

      End If
   End Sub
#End Region



   ''' <summary>
   ''' Empty handler: left clicks on the list get no extra processing here.
   ''' </summary>
   Private Sub ListView1_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListView1.MouseLeftButtonDown
   End Sub
End Class
