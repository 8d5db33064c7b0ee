' Shows a form for a user's company details and sender aliases, fills it from a server reply when
' the window loads, and posts the checked values back when the save button is clicked.
' Window_Loaded reads the limits and the allowed characters into the fields. The TextChanged
' filter and the save checks then use them, so both depend on a successful load. Both server calls
' go through PHP, which posts URL-encoded form data and returns the raw reply. The reply is split
' on Costanti.Separatore1, with the status at index 1. Messages reach the popup windows through
' My.Settings.Messaggio1Riga, which is always set before ShowDialog.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections

'dichiariamo la Class della WIndow impostadatiagcom.xaml

''' <summary>
''' Logica di interazione per ImpostaDatiAGCOM.xaml
''' </summary>

Partial Public Class ImpostaDatiAGCOM
    Inherits System.Windows.Window

    ''' <summary>
    ''' These four fields are filled only by Window_Loaded, from reply fields 2 to 5. If loading
    ''' fails they keep their defaults: no allowed character, Nothing for the JSON and 0 for the
    ''' limits.
    ''' </summary>
    Dim ElencoCarUtilizzabiliPerMittente As String = ""
    Dim MaxCarMittenteAlfa As Integer
    Dim MaxCarMittenteNumerico As Integer
    Dim DataAgcomInJson As String

    ''' <summary>
    ''' Loads the limits and the saved company data for the logged-in user, whose credentials come
    ''' from My.Settings, and copies each JSON field into its TextBox.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The two hint labels stay hidden until the mouse enters their TextBox.
        Label1.Visibility = System.Windows.Visibility.Hidden
        Label1_Copy.Visibility = System.Windows.Visibility.Hidden

        Dim RispostaServer() As String
        'Leggiamo i dati 
        RispostaServer = Split(PHP("https://portale.example/TuaSimIta/ControlPanelConBorsellino/GetAliasPerAgicom.php", "POST", "UserName=" & WebUtility.UrlEncode(My.Settings.NickName) & "&Password=" & WebUtility.UrlEncode(My.Settings.Password)), Costanti.Separatore1)

        ' PHP returns "ERROR" on any failure, and splitting that gives a one-element array, so a
        ' failed request always ends here.
        If RispostaServer.Length < 2 Then
            Try
                Dim win2 = New Msg1opzioni1Riga()
                My.Settings.Messaggio1Riga = "Server Connection Error"
                win2.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, ,
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
            Exit Sub
        End If

        ' Index 0 of the reply is not read. The status is compared in lower case, so "OK" and "Ok"
        ' also match.
        Dim Risposta As String = RispostaServer(1)
        If Risposta.ToLower = "ok" Then
            ' Integer.Parse throws on a non-numeric field, and nothing in this method catches it.
            MaxCarMittenteAlfa = Integer.Parse(RispostaServer(2))         'Num. max di Caratteri Alfa
            MaxCarMittenteNumerico = Integer.Parse(RispostaServer(3)) 'N.Max di Cifre dentro un MittenteNumerico
            ElencoCarUtilizzabiliPerMittente = RispostaServer(4) 'L'elenco dei caratteri utilizzabili per il Mittente
            DataAgcomInJson = RispostaServer(5) 'I dati aziendali in formato Json

            'RESTITUIAMO L'ERRORE LEGGIBILE 
        ElseIf Risposta.ToLower = "errore" Then
            Dim win2 = New Msg1opzioni1Riga()
            win2.Owner = Me
            Try
                ' On an error status, field 2 carries the readable message shown to the user.
                My.Settings.Messaggio1Riga = RispostaServer(2)
                win2.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, ,
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                Exit Sub
            End Try
        End If
        ' Only the "ok" branch sets DataAgcomInJson, so an error or an unknown status stops here
        ' before any deserialization.
        If DataAgcomInJson Is Nothing Then Exit Sub

        'carichiamo i dati strutturati da Json a context
        Dim DataCtx As Object = (New System.Web.Script.Serialization.JavaScriptSerializer()).Deserialize(Of Object)(DataAgcomInJson)

        ' Deserializing a JSON object to Object gives a Dictionary(Of String, Object), indexed
        ' here late-bound. A missing key throws KeyNotFoundException, and a null value fails on
        ' ToString.
        TextBoxNominativo.Text = DataCtx("Denominazione").ToString    'Denominazione
        TextBoxIndirizzo.Text = DataCtx("Indirizzo").ToString      '                Indirizzo
        TextBoxCap.Text = DataCtx("CAP").ToString '                                    CAP
        TextBoxCitta.Text = DataCtx("Citta").ToString '                              Citta
        TextBoxProvincia.Text = DataCtx("Provincia").ToString '                        Provincia
        TextBoxNazione.Text = DataCtx("Nazione").ToString '                           Nazione
        TextBoxPartitaIVA.Text = DataCtx("PartitaIVA").ToString       '               PartitaIVA
        TextBoxCodiceFiscale.Text = DataCtx("CodiceFiscale").ToString '                 CodiceFiscale
        TextBoxTelefono.Text = DataCtx("Telefono").ToString         '                   Telefono
        TextBoxCellulare.Text = DataCtx("Cellulare").ToString         '                 Cellulare
        TextBoxEmail.Text = DataCtx("Email").ToString         '                         EMail
        TextBoxEmailPEC.Text = DataCtx("EmailPEC").ToString '                           Email_PEC
        TextBoxSitoWeb.Text = DataCtx("SitoWeb").ToString   '              Web_site
        TextBoxElencoAlias.Text = DataCtx("ElencoAlias").ToString '        myElencoAliasCorretto

    End Sub

    Private Sub TextBoxNominativo_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles TextBoxNominativo.MouseEnter
        ' Label1 is the hint for the name field and is shown only while the pointer is over it.
        Label1.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub TextBoxNominativo_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles TextBoxNominativo.MouseLeave
        Label1.Visibility = System.Windows.Visibility.Hidden
    End Sub

    Private Sub TextBoxElencoAlias_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles TextBoxElencoAlias.MouseEnter
        ' Label1_Copy is the hint for the alias list and follows the pointer the same way.
        Label1_Copy.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub TextBoxElencoAlias_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles TextBoxElencoAlias.MouseLeave
        Label1_Copy.Visibility = System.Windows.Visibility.Hidden
    End Sub


    ''' <summary>
    ''' Strips every character not in ElencoCarUtilizzabiliPerMittente and keeps the caret in place.
    ''' Example: "AB#C" with the caret at 4 and '#' not allowed gives "ABC" with the caret at 3.
    ''' </summary>
    Private Sub TextBoxElencoAlias_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxElencoAlias.TextChanged
        ' Empty text has nothing to filter, and returning here also avoids moving the caret.
        If TextBoxElencoAlias.Text.Length = 0 Then
            Exit Sub ' quando cambiamo il testo all'interno della TextBoxAlias (o impostiamo i dati in automatico after veryfy) il Cursore verrà modificato 
            'all'ultimo carattere e di conseguenza all'interno dell'INPUT non può utilizzare nessun carattere ALL'infuori di quelli ammessi
        End If
        Dim NuovoMittente As String = TextBoxElencoAlias.Text
        ' Only one pass is made, so three spaces become two, not one.
        NuovoMittente = NuovoMittente.Replace("  ", " ")
        Dim NLett As String

        ' The caret is read before Text is reassigned, because the assignment moves it.
        Dim Posizione As Integer = TextBoxElencoAlias.SelectionStart
        Dim CarCancellati As Integer = 0
        'che non è stato immesso nessun carattere non utilizzabile nella textbox
        For NCaratteri = 0 To TextBoxElencoAlias.Text.Length - 1

            NLett = TextBoxElencoAlias.Text.Substring(NCaratteri, 1)
            ' With the default empty list, nothing matches, so every typed character is removed.
            If ElencoCarUtilizzabiliPerMittente.Contains(NLett) Then

            Else
                'Se il carattere non risulta nella Lista dei caratteri ammessi
                NuovoMittente = NuovoMittente.Replace(NLett, String.Empty)
                ' The loop reads the original Text, so each occurrence is counted even though
                ' Replace already removed all copies of that character.
                CarCancellati += 1

            End If
        Next
        ' The clamp keeps the new caret index at zero or more.
        If CarCancellati > Posizione Then CarCancellati = Posizione
        ' This assignment raises TextChanged again. On that run every character is allowed, so
        ' nothing more is counted.
        TextBoxElencoAlias.Text = NuovoMittente
        TextBoxElencoAlias.Select(Posizione - CarCancellati, 0) 'uso 0 come lunghezza

    End Sub


    ' IL BUTTON PER SALVARE I DATA INSERITI SUL DATA BASE
    Private Sub BtnSalvaDati_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BtnSalvaDati.Click
        ' Asks for confirmation, then cleans the alias list, checks each field in a fixed order
        ' and stops at the first failure, and finally posts everything.
        Dim RisultatoCheck As Boolean?
        Try
            Dim win2 = New Msg2opzioni1Riga()
            My.Settings.Messaggio1Riga = "Confermi salvataggio Dati?"
            win2.ShowDialog()
            RisultatoCheck = win2.DialogResult
            ' A Nothing result makes this comparison Nothing, which If treats as not true, so only
            ' an explicit False cancels the save.
            If RisultatoCheck = False Then
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, ,
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            Exit Sub
        End Try

        'test sugli Input delle varie TextBox
        Dim RispostaServer() As String
        '=====================================
        ' Testiamo l'elenco Alias inseriti dall'utente
        '=====================================
        Dim AliasList As New ArrayList
        Dim RawElencoAlias As String = TextBoxElencoAlias.Text
        Dim ElencoElementi() As String
        Dim ConteggioNumeriDopoVerifica As Integer = 0
        ' Items are trimmed and empty ones are skipped. For example, " AB, ,CD,AB " gives AB, CD,
        ' AB.
        If RawElencoAlias.Contains(",") Then ' contine elementi separati dalla ,
            ElencoElementi = Split(RawElencoAlias, ",")
            For ob = 0 To ElencoElementi.Count - 1
                ElencoElementi(ob) = Trim(ElencoElementi(ob))
                If Not ElencoElementi(ob) = "" Then
                    If Not ConteggioNumeriDopoVerifica > 10 Then
                        AliasList.Add(ElencoElementi(ob))
                    Else
                        Exit For
                    End If
                End If
            Next
        Else
            ' Text without a comma is taken as one alias after trimming.
            Dim ElementoIntero As String = Trim(RawElencoAlias)
            If Not ElementoIntero = "" Then AliasList.Add(ElementoIntero)
        End If
        '=================================================================
        ' Controllo che non si immessi un elemento doppio ...
        '=================================================================
        Dim DoppioElemento As Boolean
        ' Each removal shifts the indexes, so the scan restarts until a full pass finds no pair.
        ' The earlier copy is removed, so AB, CD, AB becomes CD, AB.
        Do
            DoppioElemento = False
            For a = 0 To AliasList.Count - 1
                For i = a + 1 To AliasList.Count - 1 ' 
                    If CStr(AliasList.Item(a)) = AliasList.Item(i) Then 'ho trovato un duplicato
                        AliasList.RemoveAt(a)
                        DoppioElemento = True
                        Exit For
                    End If
                Next
                If DoppioElemento Then Exit For
            Next
        Loop Until DoppioElemento = False
        '== fine controllo doppi elementi
        '=============================================================
        ' Rimuoviamo SEMPRE GLI ELEMENTI NUMERICI
        Dim EsisteAliasNumerico As Boolean
        ' Any alias that IsNumeric accepts, such as "12345", is dropped. The scan restarts after
        ' each removal.
        Do
            EsisteAliasNumerico = False
            For n = 0 To AliasList.Count - 1
                If IsNumeric(CStr(AliasList(n))) Then
                    AliasList.RemoveAt(n)
                    EsisteAliasNumerico = True
                    Exit For
                End If
            Next

        Loop Until EsisteAliasNumerico = False
        ' Adesso eliminiamo sempre anche tutti gli elementi che sono piu grandi del MaxCarMittenteAlfa
        Dim EsisteAliasTroppoLungo As Boolean
        ' If loading failed, MaxCarMittenteAlfa is 0, so every alias is removed and the "no valid
        ' alias" message follows.
        Do
            EsisteAliasTroppoLungo = False
            For La = 0 To AliasList.Count - 1
                If CStr(AliasList(La)).Length > MaxCarMittenteAlfa Then
                    AliasList.RemoveAt(La)
                    EsisteAliasTroppoLungo = True
                    Exit For
                End If
            Next

        Loop Until EsisteAliasTroppoLungo = False
        '================================================
        ' Se non sono rimasti elementi 
        If AliasList.Count = 0 Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Non è stato immesso nessun Alias Valido "
            win2.ShowDialog()
            Exit Sub
        End If

        'Ricostruiamo la Stringa......
        Dim ElencoAliasCorretto As String = ""
        ' Rejoins the aliases with bare commas, so CD, AB becomes "CD,AB".
        For w = 0 To AliasList.Count - 1
            If w > 0 Then ElencoAliasCorretto += ","
            ElencoAliasCorretto += AliasList.Item(w)
        Next
        ' Writing back runs the TextChanged filter, so the comma must be in the allowed list to
        ' survive.
        TextBoxElencoAlias.Text = ElencoAliasCorretto

        ' These locals collect the values that pass each check. Any failure shows its message and
        ' leaves without contacting the server.
        Dim MyDenominazione As String = ""
        Dim MyIndirizzo As String = ""
        Dim MyCAP As String = ""
        Dim MyCitta As String = ""
        Dim MyProvincia As String = ""
        Dim MyNazione As String = ""
        Dim MyPartitaIVA As String = ""
        Dim MyCodiceFiscale As String = ""
        Dim MyTelefono As String = ""
        Dim MyCellulare As String = ""
        Dim MyEmail As String = ""
        Dim MyEmailPEC As String = ""
        Dim MySitoWeb As String = ""


        'Denominazione
        If TextBoxNominativo.Text = "" Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Denominazione non impostata"
            win2.ShowDialog()
            Exit Sub
        Else
            MyDenominazione = TextBoxNominativo.Text
        End If
        'Indirizzo
        If TextBoxIndirizzo.Text = "" Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Indirizzo non impostato"
            win2.ShowDialog()
            Exit Sub
        Else
            MyIndirizzo = TextBoxIndirizzo.Text
        End If
        'CAP
        If TextBoxCap.Text.Length = 5 = False Or IsNumeric(TextBoxCap.Text) = False Then
            ' Reached when the length is not 5, since the test reads (Length = 5) = False, or when
            ' the text is not numeric. For example, "0012" fails and "00120" passes.
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla il CAP "
            win2.ShowDialog()
            Exit Sub
        Else
            MyCAP = TextBoxCap.Text
        End If
        'Citta
        If TextBoxCitta.Text.Length < 2 Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla la Città immessa"
            win2.ShowDialog()
            Exit Sub
        Else
            MyCitta = TextBoxCitta.Text
        End If
        'Provincia
        If TextBoxProvincia.Text.Length < 2 Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla la Provincia immessa"
            win2.ShowDialog()
            Exit Sub
        Else
            MyProvincia = TextBoxProvincia.Text
        End If
        'Nazione
        If TextBoxNazione.Text.Length < 2 Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla la Nazione immessa"
            win2.ShowDialog()
            Exit Sub
        Else
            MyNazione = TextBoxNazione.Text
        End If

        'Partita IVA
        If TextBoxPartitaIVA.Text.Length > 0 And TextBoxPartitaIVA.Text.Length = 11 = False Then
            ' The field is optional. When filled it must have exactly 11 characters, and no check
            ' is made on what they are.
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla Partita IVA"
            win2.ShowDialog()
            Exit Sub
        Else
            MyPartitaIVA = TextBoxPartitaIVA.Text
        End If
        'Codice Fiscale
        If TextBoxCodiceFiscale.Text.Length > 0 And TextBoxCodiceFiscale.Text.Length = 16 = False Then
            ' The field is optional. When filled it must have exactly 16 characters.
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla il Codice Fiscale"
            win2.ShowDialog()
            Exit Sub
        Else
            MyCodiceFiscale = TextBoxCodiceFiscale.Text
        End If

        ' i campi Telefono e Cellulare non devono essere controllati
        MyTelefono = TextBoxTelefono.Text
        ' Telephone and mobile numbers are sent as typed.
        MyCellulare = TextBoxCellulare.Text

        'Controlliamo la Email
        MyEmail = TextBoxEmail.Text
        If MyEmail.Length > 0 AndAlso (Not MyEmail.Contains("@") Or Not MyEmail.Contains(".")) Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla Email"
            win2.ShowDialog()
            Exit Sub
        End If

        'Controlliamo la Email PEC
        MyEmailPEC = TextBoxEmailPEC.Text
        If MyEmailPEC.Length > 0 AndAlso (Not MyEmailPEC.Contains("@") Or Not MyEmailPEC.Contains(".")) Then
            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla Email PEC"
            win2.ShowDialog()
            Exit Sub
        End If
        'controllo sul link Web
        MySitoWeb = TextBoxSitoWeb.Text
        ' A filled site address only needs to contain a dot.
        If MySitoWeb.Length > 0 AndAlso Not MySitoWeb.Contains(".") Then

            Dim win2 = New Msg1opzioni1Riga()
            My.Settings.Messaggio1Riga = "Controlla Sito Web"
            win2.ShowDialog()
            Exit Sub
        End If


        ' Every value is URL-encoded so that "&" or "=" inside a field cannot break the form body.
        Dim dataToSend As String = "UserName=" & WebUtility.UrlEncode(My.Settings.NickName) & "&Password=" & WebUtility.UrlEncode(My.Settings.Password) & "&Denominazione=" & WebUtility.UrlEncode(MyDenominazione) & "&Indirizzo=" & WebUtility.UrlEncode(MyIndirizzo) & "&CAP=" & WebUtility.UrlEncode(MyCAP) & "&Citta=" & WebUtility.UrlEncode(MyCitta) & "&Provincia=" & WebUtility.UrlEncode(MyProvincia) & "&Nazione=" & WebUtility.UrlEncode(MyNazione) & "&PartitaIVA=" & WebUtility.UrlEncode(MyPartitaIVA) & "&CodiceFiscale=" & WebUtility.UrlEncode(MyCodiceFiscale) & "&Telefono=" & WebUtility.UrlEncode(MyTelefono) & "&Cellulare=" & WebUtility.UrlEncode(MyCellulare) & "&Email=" & WebUtility.UrlEncode(MyEmail) & "&Email_PEC=" & WebUtility.UrlEncode(MyEmailPEC) & "&SitoWeb=" & WebUtility.UrlEncode(MySitoWeb) & "&myElencoAliasCorretto=" & WebUtility.UrlEncode(ElencoAliasCorretto)

        ' The save reply is split and checked the same way as the load reply.
        RispostaServer = Split(PHP("https://portale.example/TuaSimIta/ControlPanelConBorsellino/SetAliasPerAgicom.php", "POST", dataToSend), Costanti.Separatore1)
        ''SETTTAGGIO DEI DATI#AGCOM  E FINE funzione per definizione dati da salvare sul DB
        If RispostaServer.Length < 2 Then
            Try
                Dim win2 = New Msg1opzioni1Riga()
                My.Settings.Messaggio1Riga = "Server Connection Error"
                win2.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, ,
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
            Exit Sub
        End If

        ' Index 1 holds the status, read case-insensitively below.
        Dim Risposta As String = RispostaServer(1)


        'gestire errori e login
        If Risposta.ToLower = "ok" Then
            Dim win2 = New Msg1opzioni1Riga()
            win2.Owner = Me
            Try
                My.Settings.Messaggio1Riga = "Savataggio Dati avvenuto correttamente"
                win2.ShowDialog()
                ' Setting DialogResult closes this window and returns True to the code that opened
                ' it with ShowDialog.
                DialogResult = True
            Catch ex As Exception
                MsgBox(ex.Message, ,
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                Exit Sub
            End Try

            'RESTITUIAMO L'ERRORE LEGGIBILE 
        ElseIf Risposta.ToLower = "errore" Then
            Dim win2 = New Msg1opzioni1Riga()
            win2.Owner = Me
            Try
                ' Field 2 holds the server's error text, and the window stays open so the user can
                ' correct the data.
                My.Settings.Messaggio1Riga = RispostaServer(2)
                win2.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, ,
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Sends data as a UTF-8 form-urlencoded body using the given method and returns the whole
    ''' response text. ContentLength is set before the request stream is opened.
    ''' </summary>
    Public Function PHP(ByVal url As String, ByVal method As String, ByVal data As String)
        Try
            Dim Richiesta As WebRequest = WebRequest.Create(url)
            Richiesta.Method = method
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(data)
            Richiesta.ContentType = "application/x-www-form-urlencoded"
            Richiesta.ContentLength = byteArray.Length
            Dim dataStream As Stream = Richiesta.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            Dim dataresp As WebResponse = Richiesta.GetResponse()
            dataStream = dataresp.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            Dim Risposta As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            dataresp.Close()
            Return Risposta
        Catch ex As Exception
            ' Any exception gives the fixed reply "ERROR", including the WebException that
            ' GetResponse throws on an HTTP error status. Callers recognize it because splitting
            ' it yields fewer than two parts.
            Return "ERROR"
        End Try
    End Function

End Class
