Imports System.IO
Imports System.ComponentModel
Imports System.Net


Public Class GestioneContattiImportati
    ''' <summary>
    ''' Shared across every instance of this window; its source is replaced with the row collection
    ''' each time the list loads.
    ''' </summary>
    Public Shared view As New System.Windows.Data.CollectionViewSource
    ''' <summary>
    ''' Shared row collection bound to the list; it is cleared and refilled on each load, so rows
    ''' from an earlier instance do not carry over.
    ''' </summary>
    Public Shared WithEvents myDatiAddress As New System.Collections.ObjectModel.ObservableCollection(Of DatiAddress)
    ''' <summary>
    ''' Only the AggiungiContatti value changes the title and the instructions; any other value
    ''' leaves them as they are.
    ''' </summary>
    Public OperazioneDaFare As String
    ''' <summary>
    ''' Must be set before the list loads. On load it is replaced by the subset whose numbers pass
    ''' the format check, and those numbers are rewritten in their normalized form.
    ''' </summary>
    Public ElencoContatti As List(Of ContattiDiGruppo)
    Public NomeGruppoDiLavoro As String
    ''' <summary>
    ''' Filled on confirmation with new objects built from the selected rows, not with the objects
    ''' from ElencoContatti.
    ''' </summary>
    Public ContattiDaAggiungereAlGruppo As List(Of ContattiDiGruppo)
    ''' <summary>
    ''' The candidates actually appended to the stored group, which are the ones sent to the server.
    ''' It stays empty when every number was already in the group or no group matched.
    ''' </summary>
    Public ContattiAggiuntiAlGruppo As List(Of ContattiDiGruppo)
    ''' <summary>
    ''' One entry per distinct number, using the same suffix rule that is applied against the
    ''' group's stored contacts.
    ''' </summary>
    Public ElencoContattiSenzaDoppioni As List(Of ContattiDiGruppo)
    Public Const AggiungiContatti = "AggiungiContatti"

#Region "procedura caricamento pagina"
    
    Private Sub ListView1_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ListView1.Loaded
        If OperazioneDaFare = AggiungiContatti Then
            Me.Title = "Aggiungi Contatti al Gruppo '" & NomeGruppoDiLavoro & "'"
            Dim messaggio As String = "Clickando sui Contatti, seleziona i Contatti che vuoi aggiungere al Gruppo '" & NomeGruppoDiLavoro & "'" & vbNewLine
            messaggio = messaggio & "Quindi clicka sul Tasto 'Aggiungi al Gruppo'"
            textBox.Text = messaggio
        End If


        'Costruisco ElencoContattiSenzaDoppioni   è un array die Contatti dove non c'è 2 volte lo stesso PhoneNumber

        'levo tutti i contatti che hanno PhoneNumber non validi da ElencoContatti

        Dim listacontatti1 As New List(Of ContattiDiGruppo)
        For i As Integer = 0 To ElencoContatti.Count - 1
            ' A non-empty result means the number is valid. That result is written back into the
            ' contact itself, so the caller's objects are changed as well.
            Dim StringaValida As String = MyRoutines.CtrFormatoPhoneNumber(ElencoContatti(i).PhoneNumber)
            If StringaValida <> "" Then
                ElencoContatti(i).PhoneNumber = StringaValida
                listacontatti1.Add(ElencoContatti(i))
            End If
        Next
        ElencoContatti = listacontatti1


        'levo i numeri doppi da ElencoContatti e ottengo ElencoContattiSenzaDoppioni
        ElencoContattiSenzaDoppioni = New List(Of ContattiDiGruppo)
        ' Keeps an entry only if no later entry matches it. Within each matching set, the last
        ' occurrence survives and keeps its name.
        For i As Integer = 0 To ElencoContatti.Count - 1
            Dim StringaUno As String = ElencoContatti(i).PhoneNumber.Trim
            Dim ceDoppio As Boolean = False
            For x As Integer = i + 1 To ElencoContatti.Count - 1
                Dim StringaDue As String = ElencoContatti(x).PhoneNumber.Trim
                ' Two numbers match if they are equal or if the shorter one equals the tail of the
                ' longer. For example, "3331234567" against "+393331234567" compares the last 10
                ' characters of each, so one is dropped.
                If StringaUno.Length = StringaDue.Length Then
                    If StringaUno = StringaDue Then
                        ceDoppio = True
                        Exit For
                    End If
                Else
                    Dim lato As Integer = 0
                    If StringaUno.Length < StringaDue.Length Then
                        lato = StringaUno.Length
                    Else
                        lato = StringaDue.Length
                    End If
                    If Microsoft.VisualBasic.Right(StringaUno, lato) = Microsoft.VisualBasic.Right(StringaDue, lato) Then
                        ceDoppio = True
                        Exit For
                    End If
                End If
            Next x
            If ceDoppio = False Then
                ElencoContattiSenzaDoppioni.Add(ElencoContatti(i))
            End If
        Next i


        ' Rows are numbered from 1 in the order of the deduplicated list, and that order is what
        ' sorting by Prog restores.
        myDatiAddress.Clear()
        Dim progHelp As Integer = 0
        For i As Integer = 0 To ElencoContattiSenzaDoppioni.Count - 1
            progHelp = progHelp + 1
            myDatiAddress.Add(New DatiAddress With {.Prog = progHelp, .Name = ElencoContattiSenzaDoppioni(i).Nominativo, .Address = ElencoContattiSenzaDoppioni(i).PhoneNumber})
        Next

        view.Source = myDatiAddress
        ListView1.DataContext = view
    End Sub
#End Region

#Region "click tasti"
    Private Sub Annulla_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Annulla.Click
        Me.Close()
    End Sub
    Private Sub SelezionaTutto_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SelezionaTutto.Click
        ListView1.SelectAll()
    End Sub
    Private Sub DeSelezTutto_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeSelezTutto.Click
        ' An index of -1 clears the whole selection.
        ListView1.SelectedIndex = -1
    End Sub
    Private Sub Aggiungi_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Aggiungi.Click
        If ListView1.SelectedItems.Count = 0 Then
            MyMsMsg1opzioni1Riga("Non hai selezionato nessun Contatto")
            Exit Sub
        End If

        ' The confirmation dialog reads its text from this setting, so the setting must be written
        ' before the dialog is created.
        My.Settings.Messaggio1Riga = "Confermi di aggiungere al Gruppo i Contatti selezionati?"

        Dim mydialog As New Msg2opzioni1Riga
        mydialog.Owner = Me
        Try
            mydialog.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
            Exit Sub
        End Try
        If mydialog.DialogResult = True Then

            Me.ContattiDaAggiungereAlGruppo = New List(Of ContattiDiGruppo)
            Me.ContattiAggiuntiAlGruppo = New List(Of ContattiDiGruppo)

            'POPOLO LA LISTA DEI CONTATTI DA AGGIUNGERE
            For x As Integer = 0 To ListView1.SelectedItems.Count - 1
                Dim ContattoDaAggiungere As New ContattiDiGruppo
                ' Rows in the list are the DatiAddress objects built at load time.
                Dim RigaSelezionata As DatiAddress = ListView1.SelectedItems(x)

                ContattoDaAggiungere.PhoneNumber = RigaSelezionata.Address
                ContattoDaAggiungere.PhoneNumber = Trim(ContattoDaAggiungere.PhoneNumber)
                ContattoDaAggiungere.Nominativo = RigaSelezionata.Name
                If ContattoDaAggiungere.Nominativo = "" Then
                    ContattoDaAggiungere.Nominativo = "***"
                End If

                Me.ContattiDaAggiungereAlGruppo.Add(ContattoDaAggiungere)
            Next x


            'ELIMINO DALLA LISTA MEMORIZZATA DEI CONTATTI QUELLI CHE GIA ESISTONO IN TALE GRUPPO
            For i As Integer = 0 To Costanti.datiRubrica.Count - 1
                If Costanti.datiRubrica(i).NomeGruppo = Me.NomeGruppoDiLavoro Then
                    ' This is the group's own list, so Add changes the stored group directly.
                    ' Candidates added earlier in the loop also count when checking later ones.
                    Dim listaContatti As List(Of ContattiDiGruppo) = Costanti.datiRubrica(i).ElencoContatti
                    For x As Integer = 0 To Me.ContattiDaAggiungereAlGruppo.Count - 1
                        Dim Contatto As ContattiDiGruppo = Me.ContattiDaAggiungereAlGruppo(x)
                        Dim StringaUno As String = Contatto.PhoneNumber
                        StringaUno = Trim(StringaUno)
                        Dim GiaPresente As Boolean = False
                        For z As Integer = 0 To listaContatti.Count - 1
                            Dim Contatto1 As ContattiDiGruppo = listaContatti(z)
                            Dim StringaDue As String = Contatto1.PhoneNumber
                            StringaDue = Trim(StringaDue)
                            ' Uses the same equal-or-suffix rule as the load step, so a number
                            ' differing only by a prefix counts as already present.
                            If StringaUno.Length = StringaDue.Length Then
                                'stessa lunghezza
                                If StringaUno = StringaDue Then
                                    GiaPresente = True
                                    Exit For
                                End If
                            Else
                                Dim lato As Integer = 0
                                If StringaUno.Length < StringaDue.Length Then
                                    lato = StringaUno.Length
                                Else
                                    lato = StringaDue.Length
                                End If
                                If Microsoft.VisualBasic.Right(StringaUno, lato) = Microsoft.VisualBasic.Right(StringaDue, lato) Then
                                    GiaPresente = True
                                    Exit For
                                End If
                            End If
                        Next z
                        If GiaPresente = False Then
                            listaContatti.Add(Contatto)
                            Me.ContattiAggiuntiAlGruppo.Add(Contatto)
                        End If
                    Next x
                    Costanti.datiRubrica(i).ElencoContatti = listaContatti
                    Exit For
                End If
            Next i


            'se non è stato aggiunto nulla
            If Me.ContattiAggiuntiAlGruppo.Count = 0 Then
                ' Setting DialogResult closes the window. True here means there was nothing new to
                ' send.
                Me.DialogResult = True
                Exit Sub
            End If



            'CREO LA STRINGA DEL GRUPPO DA INVIARE AL SERVER
            Dim strElencoContattiGruppo As String = Costanti.Separatore1
            For i As Integer = 0 To Me.ContattiAggiuntiAlGruppo.Count - 1
                Dim nominativo As String = Me.ContattiAggiuntiAlGruppo(i).Nominativo
                If nominativo = "" Then
                    nominativo = "***"
                End If
                Dim phonenumber As String = Me.ContattiAggiuntiAlGruppo(i).PhoneNumber
                ' A leading "+" becomes "00", so "+393331234567" is sent as "00393331234567". The
                ' stored contact keeps the "+".
                phonenumber = phonenumber.Replace("+", "00")
                strElencoContattiGruppo = strElencoContattiGruppo & Costanti.Separatore2 & nominativo & Costanti.Separatore2 & phonenumber & Costanti.Separatore2 & Costanti.Separatore1
            Next
            'chiamo AggiungiContattiAGruppo.php sul server passando il nome del gruppo e l'elenco dei contatti

            Dim StrPostData As String = "&UserName_DorveNix=" & CodificaCampo(My.Settings.NickName) & "&Password_DorveNix=" & CodificaCampo(My.Settings.Password) & "&NomeGruppo=" & CodificaCampo(Me.NomeGruppoDiLavoro) & "&ElencoContattiDaAggiungere=" & CodificaCampo(strElencoContattiGruppo)
            ' The response is split on Separatore1. Element 1 holds the status and element 2 holds
            ' the message.
            Dim stringa() As String = Split(PHP("https://sms-service.example/TuaSimIta/ControlPanelConBorsellino/AggiungiContattiAGruppo.php", "POST", StrPostData), Costanti.Separatore1)
            ' On a failure the server stored nothing: the contacts just added to the group are taken
            ' out again and the dialog closes with False.
            If stringa.Length < 2 Then
                MyMsMsg1opzioni1Riga("Errore di connessione al server")
                ' The objects removed are the ones that were appended to the group above. They
                ' appear in both lists, so RemoveAll takes them out of the stored group again.
                Costanti.datiRubrica.Find(Function(g) g.NomeGruppo = Me.NomeGruppoDiLavoro).ElencoContatti.RemoveAll(Function(c) Me.ContattiAggiuntiAlGruppo.Contains(c))
                Me.DialogResult = False
                Exit Sub
            End If
            ' The status check ignores case.
            If stringa(1).ToLower = "errore" Then
                MyMsMsg1opzioni1Riga(stringa(2))
                Costanti.datiRubrica.Find(Function(g) g.NomeGruppo = Me.NomeGruppoDiLavoro).ElencoContatti.RemoveAll(Function(c) Me.ContattiAggiuntiAlGruppo.Contains(c))
                Me.DialogResult = False
                Exit Sub
            End If

            Me.DialogResult = True


        End If

    End Sub

#End Region


#Region "Function"


    ''' <summary>
    ''' Sends data as a UTF-8 form-encoded body to url using the given method and returns the whole
    ''' response text. Any exception along the way yields "ERROR" instead.
    ''' </summary>
    Function PHP(ByVal url As String, ByVal method As String, ByVal data As String) 'As String
        Try

            Dim RqStream As Stream
            Dim request As WebRequest = Net.WebRequest.Create(url)
            request.Method = method


            Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(data)

            request.ContentType = "application/x-www-form-urlencoded"

            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = byteArray.Length

            ' Get the request stream.
            RqStream = request.GetRequestStream()
            ' Write the data to the request stream.
            RqStream.Write(byteArray, 0, byteArray.Length)

            ' Close the Stream object.
            RqStream.Close()

            ' Get the response.
            Dim RpStream As Stream
            ' The request is actually sent and answered here, after the body stream has been
            ' closed.
            Dim response As WebResponse = request.GetResponse()

            ' Get the stream containing content returned by the server.
            RpStream = response.GetResponseStream()
            Dim sr As New StreamReader(RpStream)

            Dim responseFromServer As String = sr.ReadToEnd()
            sr.Close()

            RpStream.Close()
            response.Close()

            PHP = responseFromServer

        Catch ex As Exception
            PHP = "ERROR"
            Exit Function
        End Try

    End Function
    ''' <summary>
    ''' Percent-encodes valore in pieces of at most 32000 characters and returns Nothing as "". For
    ''' example, 70000 characters are escaped as 32000, 32000 and 6000.
    ''' </summary>
    Private Shared Function CodificaCampo(ByVal valore As String) As String
        If valore Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer = 0
        While i < valore.Length
            Dim lung As Integer = Math.Min(32000, valore.Length - i)
            ' If a piece would end on a high surrogate while more text follows, the piece is cut
            ' one character short so the surrogate pair is escaped together in the next piece.
            If lung < valore.Length - i AndAlso Char.IsHighSurrogate(valore(i + lung - 1)) Then
                lung = lung - 1
            End If
            sb.Append(Uri.EscapeDataString(valore.Substring(i, lung)))
            i = i + lung
        End While
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Shows a one-button message owned by this window, passing the text through the same setting
    ''' the confirmation dialog reads. A failure to show it falls back to a system-modal MsgBox.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim mydialog1 As New Msg1opzioni1Riga
        mydialog1.Owner = Me
        Try
            mydialog1.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
            Exit Sub
        End Try
    End Sub
#End Region


#Region "Tasti Ordinamento"
    Private Sub OrdinaPerCellulare_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OrdinaPerCellulare.Click
        ' Clearing first keeps only one sort key active. The sort applies to the list's view and
        ' leaves the row collection unchanged.
        ListView1.Items.SortDescriptions.Clear()
        ' Address holds the phone number as text, so the order is by string comparison rather than
        ' numeric value.
        ListView1.Items.SortDescriptions.Add(New SortDescription("Address", ListSortDirection.Ascending))
    End Sub
    Private Sub OrdinaPerNominativo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OrdinaPerNominativo.Click
        ListView1.Items.SortDescriptions.Clear()
        ListView1.Items.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
    End Sub
    Private Sub OrdinaPerProgressivo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OrdinaPerProgressivo.Click
        ListView1.Items.SortDescriptions.Clear()
        ' Sorting by Prog brings back the order in which rows were loaded.
        ListView1.Items.SortDescriptions.Add(New SortDescription("Prog", ListSortDirection.Ascending))
    End Sub
#End Region
End Class
