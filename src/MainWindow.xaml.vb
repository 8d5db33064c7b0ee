Public Class MyRoutines

    Public Shared Function CtrFormatoPhoneNumber(ByVal PhoneAddress As String) As String

        PhoneAddress = PhoneAddress.Replace("-", "")
        PhoneAddress = PhoneAddress.Replace(".", "")
        PhoneAddress = PhoneAddress.Replace(" ", "")
        PhoneAddress = PhoneAddress.Replace("/", "")

        ' "+39 333 1234567" and "0039 333 1234567" both become "00393331234567".
        PhoneAddress = PhoneAddress.Replace("+", "00")

        'ctr lunghezza massima pari a 16 caratteri . vedi: +1(XXX) XXX-XXX-XXX
        If PhoneAddress.Length > 16 Or PhoneAddress.Length < 9 Then Return ""

        ' Accepted lengths are 9, 10 and 12 to 16, and 9 or 10 digits need no prefix.
        If PhoneAddress.Length = 11 Then
            Return ""
        End If

        ' Longer numbers need "00". With 12 characters the next digit must be "1", and above 12 it
        ' must not be "0".
        If PhoneAddress.Length > 10 Then
            If Left(PhoneAddress, 2) <> "00" Then Return ""

            'ctr se internazionale USA
            If PhoneAddress.Length = 12 Then
                If Mid(PhoneAddress, 3, 1) <> "1" Then Return ""
            End If
            If PhoneAddress.Length > 12 Then
                If Mid(PhoneAddress, 3, 1) = "0" Then Return ""
            End If
        End If

        Dim ctr As Boolean = CheckForNumericCharacters(PhoneAddress)
        If Not ctr Then
            Return ""
        Else
            Return PhoneAddress
        End If

    End Function

    ''' <summary>
    ''' An empty string makes StringToCheck(0) throw, which is caught as False. Char.IsNumber also
    ''' accepts non-ASCII numerals.
    ''' </summary>
    Private Shared Function CheckForNumericCharacters(ByVal StringToCheck As String)
        'verifico solo i caratteri numerici
        Try
            If StringToCheck(0) = "+" Then
                For i = 1 To StringToCheck.Length - 1
                    If Char.IsNumber(StringToCheck(i)) Then
                    Else
                        Return False
                    End If
                Next
            Else
                For i = 0 To StringToCheck.Length - 1
                    If Char.IsNumber(StringToCheck(i)) Then
                    Else
                        Return False
                    End If
                Next

            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Percent-encodes a form value, as win_visualizzazioni does; Nothing is sent as an empty value.
    ''' </summary>
    Public Shared Function CodificaParametro(ByVal valore As String) As String
        Return Uri.EscapeDataString(If(valore, ""))
    End Function

    ''' <summary>
    ''' Builds the address book from a CaricaRubrica.php reply already split on Chr(20). Records
    ''' start at piece 2 and are split on Chr(19): 0 group name, 1 contact name, 2 phone number. A
    ''' record with the group name alone is a group without contacts; empty pieces are skipped. One
    ''' DatiGruppi is made per group name, in the order met.
    ''' </summary>
    Public Shared Function LeggiRubrica(ByVal dati_restituiti As String()) As List(Of DatiGruppi)
        Dim Rubrica As New List(Of DatiGruppi)
        For r As Integer = 2 To dati_restituiti.Length - 1
            If dati_restituiti(r) <> "" Then
                Dim arrDati As String() = Split(dati_restituiti(r), Costanti.Separatore2)
                Dim Gruppo As DatiGruppi = Rubrica.Find(Function(g) g.NomeGruppo = arrDati(0))
                If Gruppo Is Nothing Then
                    Gruppo = New DatiGruppi With {.NomeGruppo = arrDati(0)}
                    Rubrica.Add(Gruppo)
                End If
                If arrDati.Length > 2 Then
                    Gruppo.ElencoContatti.Add(New ContattiDiGruppo With {.Nominativo = arrDati(1), .PhoneNumber = arrDati(2)})
                End If
            End If
        Next
        Return Rubrica
    End Function

    ''' <summary>
    ''' Bodies of the InvioSms.php posts, one for every Costanti.NumSmsPacchettoPOST recipients: the
    ''' account, the text, the contract and the send time, then NumDestinatari_DorveNix and
    ''' Destinatario_0 to Destinatario_(count-1) for that packet, every value escaped.
    ''' </summary>
    Public Shared Function PacchettiInvioSms(ByVal NickName As String, ByVal Password As String, ByVal TestoSms As String, ByVal TipoDiContratto As String, ByVal OrarioDiInvio As String, ByVal Destinatari As List(Of String)) As List(Of String)
        Dim Intestazione As String = "UserName_DorveNix=" & CodificaParametro(NickName) & "&Password_DorveNix=" & CodificaParametro(Password) & _
            "&TestoSms=" & CodificaParametro(TestoSms) & "&TipoDiContratto=" & CodificaParametro(TipoDiContratto) & "&OrarioDiInvio=" & CodificaParametro(OrarioDiInvio)
        Dim Pacchetti As New List(Of String)
        For Inizio As Integer = 0 To Destinatari.Count - 1 Step Costanti.NumSmsPacchettoPOST
            Dim ContaSms As Integer = Math.Min(Costanti.NumSmsPacchettoPOST, Destinatari.Count - Inizio)
            Dim data As String = Intestazione & "&NumDestinatari_DorveNix=" & ContaSms.ToString
            For k As Integer = 0 To ContaSms - 1
                data &= "&Destinatario_" & k.ToString & "=" & CodificaParametro(Destinatari(Inizio + k))
            Next
            Pacchetti.Add(data)
        Next
        Return Pacchetti
    End Function

End Class

''' <summary>
''' Start window: logs in, loads the address book and opens every other window. The recipients of
''' the next send are kept in myDatiAddress and shown in listViewPrincipale.
''' </summary>
Partial Public Class MainWindow
    Public Shared myDatiAddress As New System.Collections.ObjectModel.ObservableCollection(Of DatiAddress)
    Public Shared view As New System.Windows.Data.CollectionViewSource

    Private Sub FinestraPrincipale_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles FinestraPrincipale.Loaded
        ' The windows that read the address book need a list, never Nothing.
        Costanti.datiRubrica = New List(Of DatiGruppi)
        view.Source = myDatiAddress
        listViewPrincipale.DataContext = view
        ButtonLogin_Click(sender, e)
    End Sub

    Private Sub ButtonLogin_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonLogin.Click
        If ApriFinestra(New Login) Then CaricaRubrica()
    End Sub

    Private Sub ButtonRegistrazione_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonRegistrazione.Click
        Dim FinestraRegistrazione As New Registrazione
        If Not ApriFinestra(FinestraRegistrazione) Then Exit Sub
        ' CertificazioneCell reads these two values in its constructor.
        Costanti.SoloPerCertificazioneUserName = FinestraRegistrazione.TextBoxUserName.Text
        Costanti.SoloPerCertificazioneNumeroCellulare = FinestraRegistrazione.TextBoxNumCell.Text
        ApriFinestra(New CertificazioneCell)
    End Sub

    Private Sub ButtonRecuperoPin_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonRecuperoPin.Click
        ApriFinestra(New RecuperoPinRegistrazione)
    End Sub

    Private Sub ButtonRubrica_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonRubrica.Click
        ApriFinestra(New GestioneGruppi)
    End Sub

    Private Sub ButtonDestinatari_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonDestinatari.Click
        Dim FinestraContatti As New AddContattiPerInvio
        FinestraContatti.listViewPrincipale = listViewPrincipale
        If Not ApriFinestra(FinestraContatti) Then Exit Sub
        For Each Contatto As ContattiDiGruppo In FinestraContatti.myContatti
            myDatiAddress.Add(New DatiAddress With {.Prog = myDatiAddress.Count + 1, .Name = Contatto.Nominativo, .Address = Contatto.PhoneNumber})
        Next
    End Sub

    Private Sub ButtonMittente_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonMittente.Click
        ApriFinestra(New ImpostaMittenteSms)
    End Sub

    Private Sub ButtonVisualizzazioni_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonVisualizzazioni.Click
        ' Shown as a dialog: its delivery report handler closes it through DialogResult.
        ApriFinestra(New WinVisualizzazioni)
    End Sub

    Private Sub ButtonInviaSms_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonInviaSms.Click
        If myDatiAddress.Count = 0 Then
            MyMsMsg1opzioni1Riga("Nessun destinatario per l'invio")
            Exit Sub
        End If
        If TextBoxSms.Text = "" Then
            MyMsMsg1opzioni1Riga("Il testo dell'sms è vuoto")
            Exit Sub
        End If
        If ConnessioneInternet.IsInternetAvailable = False Then
            MyMsMsg1opzioni1Riga("Internet connection not present")
            Exit Sub
        End If
        Dim FinestraInvio As New InvioDelayedSms
        FinestraInvio.TestoInformativo = "Destinatari: " & myDatiAddress.Count.ToString & vbCrLf & "Caratteri del testo: " & TextBoxSms.Text.Length.ToString
        If Not ApriFinestra(FinestraInvio) Then Exit Sub

        Dim Destinatari As New List(Of String)
        For Each Riga As DatiAddress In myDatiAddress
            Destinatari.Add(Riga.Address)
        Next
        For Each Pacchetto As String In MyRoutines.PacchettiInvioSms(My.Settings.NickName, My.Settings.Password, TextBoxSms.Text, FinestraInvio.TipoDiContrattoUsato, FinestraInvio.OrarioDiInvio, Destinatari)
            If Not RispostaOk(Split(PHP(Costanti.MyServer & "InvioSms.php", "POST", Pacchetto), Costanti.Separatore1)) Then Exit Sub
        Next
        MyMsMsg1opzioni1Riga("Sms inviati a " & Destinatari.Count.ToString & " destinatari")
    End Sub

    Private Sub CaricaRubrica()
        Dim dati_restituiti As String() = Split(PHP(Costanti.MyServer & "CaricaRubrica.php", "POST", "UserName_DorveNix=" & MyRoutines.CodificaParametro(My.Settings.NickName) & "&Password_DorveNix=" & MyRoutines.CodificaParametro(My.Settings.Password)), Costanti.Separatore1)
        If RispostaOk(dati_restituiti) Then Costanti.datiRubrica = MyRoutines.LeggiRubrica(dati_restituiti)
    End Sub

    ''' <summary>
    ''' True when piece 1 of the reply is "ok", in any letter case. Otherwise it shows "Server
    ''' Connection Error" for a reply of fewer than two pieces, or else the server's text from piece 2.
    ''' </summary>
    Private Function RispostaOk(ByVal dati_restituiti As String()) As Boolean
        If dati_restituiti.Length < 2 Then
            MyMsMsg1opzioni1Riga("Server Connection Error")
            Return False
        End If
        If dati_restituiti(1).ToLower = "ok" Then Return True
        Try
            MyMsMsg1opzioni1Riga(dati_restituiti(2))
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows a window as a dialog owned by this one; True when it closes with DialogResult True.
    ''' </summary>
    Private Function ApriFinestra(ByVal Finestra As Window) As Boolean
        Finestra.Owner = Me
        Try
            Return Finestra.ShowDialog().GetValueOrDefault()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Return False
        End Try
    End Function

    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        ApriFinestra(New Msg1opzioni1Riga)
    End Sub

    ''' <summary>
    ''' Posts data to url and returns the reply, or "ERROR" on any failure.
    ''' </summary>
    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String) As String
        Try
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            request.Method = method
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteArray.Length
            Dim dataStream As System.IO.Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim reader As New System.IO.StreamReader(response.GetResponseStream())
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            response.Close()
            Return responseFromServer
        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function
End Class
