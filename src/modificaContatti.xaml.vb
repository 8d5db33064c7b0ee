Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Collections.ObjectModel

Partial Public Class modificaContatti

    Public myContatti As List(Of ContattiDiGruppo)
    Public NomeGruppoDiLavoro As String
    Public Shared view As New CollectionViewSource
    Public Shared WithEvents myDatiAddress As New ObservableCollection(Of DatiAddress)
    Private ElencoContattiSenzaDoppioni As New List(Of ContattiDiGruppo)
    Private ElencoEstOrdinatoPerNominativo As Boolean


    Private Sub CancellaContatto_Click(sender As Object, e As RoutedEventArgs)
        'testo se è stato selezionato un contatto
        Dim currentItem = ListView1.Items.CurrentItem
        If currentItem Is Nothing Then
            MsgBox("Non è stato selezionato nessun Contatto. Riprova", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Exit Sub
        End If
        Dim indice As Integer = Integer.Parse(currentItem.prog)
        Dim MyContattodiGruppoDelete As ContattiDiGruppo = ElencoContattiSenzaDoppioni.Item((indice - 1))

        'mostro il messaggio affinché l'utente possa decidere se confermare la cancellazione del contatto
        My.Settings.Messaggio1Riga = "Confermi cancellazione Contatto " + currentItem.Address + " ?"

        Dim Msg2opzioni1Riga As New Msg2opzioni1Riga
        Msg2opzioni1Riga.Owner = Me

        Try
            Msg2opzioni1Riga.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Exit Sub
        End Try

        If Msg2opzioni1Riga.DialogResult <> True Then
            ' l'utente non ha confermato la cancellazione del contatto
            Exit Sub
        End If
        'se arrivo qui vuol dire che l'utente mi ha risposto di confermare la cancellazione

        Dim CellulareDaCancellare As String = currentItem.Address
        CellulareDaCancellare = Trim(CellulareDaCancellare)
        Dim CellulareDaCancellare2 As String = Replace(CellulareDaCancellare, "+", "00")

        Dim PostDataString As String = "&UserName_DorveNix=" + CodificaCampo(My.Settings.NickName) + "&Password_DorveNix=" + CodificaCampo(My.Settings.Password) + "&NomeGruppo=" + CodificaCampo(NomeGruppoDiLavoro) + "&PhoneNumberDaCancellare=" + CodificaCampo(CellulareDaCancellare2)
        Dim MyPhpAnswerString As String = PHP("https://sms-service.example/TuaSimIta/ControlPanelConBorsellino/CancellaContattoDaGruppo.php", "POST", PostDataString)

        Dim s As String() = Split(MyPhpAnswerString, Costanti.Separatore1)
        If s.Length < 2 Then
            Me.MyMsMsg1opzioni1Riga("Errore di connessione al server")
            Me.DialogResult = True     'chiudo la finestra
            Exit Sub
        End If
        If s(1).ToLower = "errore" Then
            Me.MyMsMsg1opzioni1Riga(s(2))
            Me.DialogResult = True     'chiudo la finestra
            Exit Sub
        End If

        'cancello il contatto nella mia variabile globale datirubrica
        For a = 0 To Costanti.datiRubrica.Count - 1
            If Costanti.datiRubrica.Item(a).NomeGruppo.ToLower = NomeGruppoDiLavoro.ToLower Then
                Dim DatiUnicoGruppo As DatiGruppi = Costanti.datiRubrica.Item(a)

                For index = 0 To DatiUnicoGruppo.ElencoContatti.Count - 1
                    If DatiUnicoGruppo.ElencoContatti.Item(index).PhoneNumber = CellulareDaCancellare Then
                        ' lo trovato, lo elimino
                        DatiUnicoGruppo.ElencoContatti.RemoveAt(index)
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next


        Me.DialogResult = True     'chiudo la finestra
    End Sub

    Private Sub ModificaContatto_Click(sender As Object, e As RoutedEventArgs)
        'testo se è stato selezionato un contatto
        Dim currentItem = ListView1.Items.CurrentItem
        If currentItem Is Nothing Then
            MsgBox("Non è stato selezionato nessun Contatto. Riprova", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Exit Sub
        End If
        Dim indice As Integer = Integer.Parse(currentItem.prog)
        Dim MyContattodiGruppoOld As ContattiDiGruppo = ElencoContattiSenzaDoppioni.Item((indice - 1))

        ' mostro la finestra per modificare il Contatto
        Dim ModificaContatto As New ModificaContatto
        ModificaContatto.Owner = Me

        ModificaContatto.Nominativo_Vecchio = MyContattodiGruppoOld.Nominativo
        ModificaContatto.PhoneNumber_Vecchio = MyContattodiGruppoOld.PhoneNumber
        ModificaContatto.ContattiDelGruppo = myContatti

        Try
            ModificaContatto.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Exit Sub
        End Try

        If ModificaContatto.DialogResult <> True Then
            ' l'utente non ha confermato 
            Exit Sub
        End If


        Dim Nominativo_Nuovo As String = ModificaContatto.Nominativo_Nuovo
        Dim PhoneNumber_Nuovo As String = ModificaContatto.PhoneNumber_Nuovo
        Dim PhoneNumber_Vecchio As String = MyContattodiGruppoOld.PhoneNumber
        Dim CellulareVecchio2 As String = Replace(PhoneNumber_Vecchio, "+", "00")
        Dim CellulareNuovo2 As String = Replace(PhoneNumber_Nuovo, "+", "00")

        Dim PostDataString As String = "&UserName_DorveNix=" + CodificaCampo(My.Settings.NickName) + "&Password_DorveNix=" + CodificaCampo(My.Settings.Password) + "&NomeGruppo=" + CodificaCampo(NomeGruppoDiLavoro) + "&PhoneVecchio=" + CodificaCampo(CellulareVecchio2) + "&PhoneNuovo=" + CodificaCampo(CellulareNuovo2) + "&NominativoNuovo=" + CodificaCampo(Nominativo_Nuovo)
        Dim MyPhpAnswerString As String = PHP("https://sms-service.example/TuaSimIta/ControlPanelConBorsellino/ModificaContatto.php", "POST", PostDataString)


        Dim s As String() = Split(MyPhpAnswerString, Costanti.Separatore1)
        If s.Length < 2 Then
            Me.MyMsMsg1opzioni1Riga("Errore di connessione al server")
            Me.DialogResult = True     'chiudo la finestra
            Exit Sub
        End If
        If s(1).ToLower = "errore" Then
            Me.MyMsMsg1opzioni1Riga(s(2))
            Me.DialogResult = True     'chiudo la finestra
            Exit Sub
        End If

        'modifico il contatto nella mia variabile globale datirubrica
        For a = 0 To Costanti.datiRubrica.Count - 1
            If Costanti.datiRubrica.Item(a).NomeGruppo.ToLower = NomeGruppoDiLavoro.ToLower Then
                Dim DatiUnicoGruppo As DatiGruppi = Costanti.datiRubrica.Item(a)

                For index = 0 To DatiUnicoGruppo.ElencoContatti.Count - 1
                    If DatiUnicoGruppo.ElencoContatti.Item(index).PhoneNumber = PhoneNumber_Vecchio Then
                        ' lo trovato, lo sostituisco
                        DatiUnicoGruppo.ElencoContatti.Item(index).PhoneNumber = PhoneNumber_Nuovo
                        DatiUnicoGruppo.ElencoContatti.Item(index).Nominativo = Nominativo_Nuovo
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next


        Me.DialogResult = True     'chiudo la finestra

    End Sub


    Private Sub Annulla_Click(sender As Object, e As RoutedEventArgs) Handles Annulla.Click
        Me.DialogResult = False     'chiudo la finestra
    End Sub


    Private Sub ModificaWin_Loaded(sender As Object, e As RoutedEventArgs) Handles ModificaWin.Loaded
        textBox.Text = vbCrLf + "Puoi modificare o cancellare i contatti del Gruppo '" & NomeGruppoDiLavoro & "'." & vbCrLf
        textBox.Text &= "Clicka con il pulsante destro del mouse sul Contatto desiderato"

        ElencoEstOrdinatoPerNominativo = True

        ' prepara la ListView
        'leggo il contenuto del gruppo
        Dim ElencoContattiDiGruppo As New List(Of ContattiDiGruppo)
        For a = 0 To Costanti.datiRubrica.Count - 1
            If Costanti.datiRubrica.Item(a).NomeGruppo = NomeGruppoDiLavoro Then
                ElencoContattiDiGruppo = Costanti.datiRubrica.Item(a).ElencoContatti
                Exit For
            End If
        Next

        ' ciclo sull'elenco contatti del Gruppo e elimino gli eventuali doppioni
        For index = 0 To ElencoContattiDiGruppo.Count - 1
            Dim phoneNumberDaControllare As String = ElencoContattiDiGruppo(index).PhoneNumber
            Dim ceDoppio As Boolean = False
            For j = index + 1 To ElencoContattiDiGruppo.Count - 1
                Dim phoneNumberDaApprovare As String = ElencoContattiDiGruppo(j).PhoneNumber

                If phoneNumberDaControllare = phoneNumberDaApprovare Then
                    'è un doppione
                    ceDoppio = True
                    Exit For
                End If
            Next

            ' se ceDoppio = False allora aggiungo il contatto all'elenco
            If ceDoppio = False Then
                ElencoContattiSenzaDoppioni.Add(ElencoContattiDiGruppo(index))
            End If

        Next

        Dim ElencoVerificato As New List(Of ContattiDiGruppo)

        'verifico che il telefono sia valido
        For index = 0 To ElencoContattiSenzaDoppioni.Count - 1
            If MyRoutines.CtrFormatoPhoneNumber(ElencoContattiSenzaDoppioni(index).PhoneNumber) <> "" Then
                ElencoVerificato.Add(ElencoContattiSenzaDoppioni(index))
            End If
        Next
        ElencoContattiSenzaDoppioni = ElencoVerificato

        'riempie la listview 
        myDatiAddress.Clear()
        Dim prog As Integer = 0
        'ciclo sulla lista dei contatti senza doppioni
        For a = 0 To ElencoVerificato.Count - 1
            prog += 1
            'aggiungo i valori alla ListView
            myDatiAddress.Add(New DatiAddress() With
                                      {
            .Prog = prog,
            .Name = ElencoVerificato(a).Nominativo,
            .Address = ElencoVerificato(a).PhoneNumber
                                      })
        Next
        view.Source = myDatiAddress
        ListView1.DataContext = view

    End Sub

    Private Sub OrdinaPerNominativo_Click(sender As Object, e As RoutedEventArgs) Handles OrdinaPerNominativo.Click
        ListView1.Items.SortDescriptions.Clear()

        ' Creates new sorting values and adds it to listview sorting    
        Dim newSort As SortDescription = New SortDescription("Name", ListSortDirection.Ascending)
        ListView1.Items.SortDescriptions.Add(newSort)
    End Sub


    Private Sub OrdinaPerCellulare_Click(sender As Object, e As RoutedEventArgs) Handles OrdinaPerCellulare.Click
        ListView1.Items.SortDescriptions.Clear()

        ' Creates new sorting values and adds it to listview sorting    
        Dim newSort As SortDescription = New SortDescription("Address", ListSortDirection.Ascending)
        ListView1.Items.SortDescriptions.Add(newSort)
    End Sub

    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            req.Method = method ' Post method
            Dim req_array() As Byte = System.Text.Encoding.UTF8.GetBytes(data) ' turn our request string into a byte stream
            req.ContentType = "application/x-www-form-urlencoded" ' this is important. If you are posting webform 
            ' using a normal Http Request then the 
            ' content type is x-www-form-urlencoded.
            req.ContentLength = req_array.Length ' Content length is important too
            Dim sendStream As System.IO.Stream = req.GetRequestStream() ' Get request stream
            sendStream.Write(req_array, 0, req_array.Length) ' Write the post data to it
            sendStream.Close()

            Dim res As System.Net.WebResponse = req.GetResponse() ' Response from the server
            sendStream = res.GetResponseStream() ' If u want return byte stream (ie: download image) do that instead
            Dim rdrStream As New System.IO.StreamReader(sendStream)
            Dim recvstr As String = rdrStream.ReadToEnd()
            rdrStream.Close()
            sendStream.Close()
            res.Close()

            Return recvstr

        Catch e As Exception
            Return "ERROR"
        End Try

    End Function

    Private Shared Function CodificaCampo(ByVal valore As String) As String
        If valore Is Nothing Then Return ""
        Return System.Uri.EscapeDataString(valore)
    End Function

    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        'visualizzo il messaggio finestra
        My.Settings.Messaggio1Riga = messaggio

        Dim Msg1opzioni1Riga As New Msg1opzioni1Riga
        Msg1opzioni1Riga.Owner = Me

        Try
            Msg1opzioni1Riga.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Exit Sub
        End Try

    End Sub

    Private Sub OrdinaPerProgressivo_Click(sender As Object, e As RoutedEventArgs) Handles OrdinaPerProgressivo.Click
        ListView1.Items.SortDescriptions.Clear()

        ' Creates new sorting values and adds it to listview sorting    
        Dim newSort As SortDescription = New SortDescription("Prog", ListSortDirection.Ascending)
        ListView1.Items.SortDescriptions.Add(newSort)
    End Sub

End Class
