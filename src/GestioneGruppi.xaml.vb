Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class GestioneGruppi
    'variabili di gestione pagina
    Private MAX_Pagine As Integer = 1
    ''' <summary>
    ''' PaginaCorrente is the 1-based page shown, and MAX_Pagine is the page count; every handler
    ''' that maps a clicked slot to a group computes (PaginaCorrente - 1) * 10 + slot, so both
    ''' values must be kept in step with datiRubrica before MostraGruppiPagina is called.
    ''' </summary>
    Private PaginaCorrente As Integer = 1
    ''' <summary>
    ''' Runs when the window loads. It writes the help text, derives the page count from
    ''' datiRubrica, clamps the current page, draws that page, and tells the user when no group
    ''' exists yet.
    ''' </summary>
    Private Sub GestioneGruppi_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'aggiornamento messaggio
        textBox.Text = vbCrLf + "Seleziona il Gruppo di Contatti su cui lavorare ovvero crea un nuovo Gruppo" + vbCrLf
        textBox.Text += "Puoi vedere le operazioni che puoi fare sul Gruppo di Contatti clickandovi con il pulsante destro del mouse"
        'calcola il numero massimo di pagine
        MAX_Pagine = Int(((datiRubrica.Count - 1) / 10)) + 1
        ' The formula gives 0 for an empty list, because Int(-0.1) is -1 and -1 + 1 = 0, so the
        ' count is raised to 1. For 10 groups, Int(0.9) + 1 = 1; for 11 groups, Int(1.0) + 1 = 2.
        If MAX_Pagine < 1 Then MAX_Pagine = 1
        ' Keeps the current page inside the range if the list has shrunk since the page was last
        ' set, so the slot-to-index arithmetic never points past the end.
        If (MAX_Pagine < PaginaCorrente) Then PaginaCorrente = MAX_Pagine
        ' The label reads "Pagina current/total", for example "Pagina 2/3".
        LabelPagina.Content = "Pagina " + PaginaCorrente.ToString + "/" + MAX_Pagine.ToString
        'visualizza i gruppi della pagina corrente
        MostraGruppiPagina(PaginaCorrente)
        'visualizza richiesta creazione nuovo gruppo
        If datiRubrica.Count = 0 Then
            ' The dialog gets its text from My.Settings.Messaggio1Riga rather than from a
            ' property, so the setting must be assigned before ShowDialog.
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Non è stato ancora creato nessun Gruppo."
            Msg.ShowDialog()
        End If

    End Sub

#Region "Gestione paginazione"

    ''' <summary>
    ''' Moves one page forward only while not on the last page, then refreshes the label and the ten
    ''' slots.
    ''' </summary>
    Private Sub ButtonAvanti_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonAvanti.Click
        If (PaginaCorrente < MAX_Pagine) Then
            PaginaCorrente += 1
            LabelPagina.Content = "Pagina " + PaginaCorrente.ToString + "/" + MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
        End If

    End Sub
    ''' <summary>
    ''' Moves one page back only while above page 1. The label and slots are refreshed the same way
    ''' as going forward.
    ''' </summary>
    Private Sub ButtonIndietro_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonIndietro.Click
        If PaginaCorrente > 1 Then
            PaginaCorrente -= 1
            LabelPagina.Content = "Pagina " + PaginaCorrente.ToString + "/" + MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
        End If
    End Sub
    ''' <summary>
    ''' Fills the ten fixed slots of the page. Every Border and every element inside its Grid is
    ''' named "Category_slot", and the slot number alone decides whether the element shows a group
    ''' or is hidden.
    ''' </summary>
    Private Sub MostraGruppiPagina(Pagina As Integer)
        'mostra pagina corrente
        Dim MostraFino As Integer
        Dim ContattiRimanenti As Integer
        ' Although named for contacts, this counts the groups left from the first index of the
        ' page. For example, with 23 groups on page 3, 23 - 20 = 3, so slots 0 to 2 are shown and
        ' slots 3 to 9 are hidden.
        ContattiRimanenti = datiRubrica.Count - ((Pagina - 1) * 10)
        If ContattiRimanenti > 10 Then
            MostraFino = 10
        Else
            MostraFino = ContattiRimanenti
        End If

        'mostra i contatti nella pagina
        Dim Elementi As New List(Of FrameworkElement)
        ' Expects each child of GridDeiGruppi to be a Border whose Child is a Grid. The loop
        ' gathers the Border itself and every FrameworkElement directly inside that Grid.
        For Each myBorder As Border In GridDeiGruppi.Children
            Elementi.Add(myBorder)
            Elementi.AddRange(CType(myBorder.Child, Grid).Children.OfType(Of FrameworkElement))
        Next
        For Each myElement As FrameworkElement In Elementi
            ' A name such as "NomeGruppo_4" gives Categoria "NomeGruppo" and KeyGruppo 4. Every
            ' gathered element therefore needs a name with a numeric part after the underscore, or
            ' Integer.Parse throws.
            Dim SottoNome() As String = myElement.Name.Split("_")
            Dim Categoria As String = SottoNome(0)
            Dim KeyGruppo As Integer = Integer.Parse(SottoNome(1))
            ' Elements in a used slot are shown only if their category is one of the three below;
            ' any other category is left as it was. Every element in an unused slot is hidden
            ' whatever its category.
            If KeyGruppo < MostraFino Then
                If Categoria = "Border" Then
                    myElement.Visibility = Visibility.Visible
                    ' Resets the slot background to the white image, which also clears any grey
                    ' highlight left by a hover or an earlier operation.
                    CaricaImmagineSuBorder(myElement, "gruppoBianco.png")
                End If
                If Categoria = "ContattiIngruppo" Then
                    myElement.Visibility = Visibility.Visible
                    ' The global index is the slot plus ten per earlier page; slot 3 on page 2
                    ' reads datiRubrica(13).
                    CType(myElement, Label).Content = datiRubrica(KeyGruppo + ((Pagina - 1) * 10)).ElencoContatti.Count.ToString + " Contatti"
                End If
                If Categoria = "NomeGruppo" Then
                    myElement.Visibility = Visibility.Visible
                    CType(myElement, Label).Content = datiRubrica(KeyGruppo + ((Pagina - 1) * 10)).NomeGruppo
                End If
            Else
                ' Hidden rather than collapsed, so empty slots keep their place in the layout.
                myElement.Visibility = Visibility.Hidden
            End If

        Next
    End Sub
#End Region

    ''' <summary>
    ''' Removes from the group-name box every character not found in Costanti.charactersAllowed,
    ''' then puts the caret back where it would have been without those characters.
    ''' </summary>
    Private Sub TextBoxNuovoGruppo_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxNuovoGruppo.TextChanged
        '09 - 65/90 - 97/122

        Dim editString As String
        Dim Carattere_in_modifica As String
        Dim IndiceCarattere As Integer
        Dim x As Integer
        Dim numeroSvuotati As Integer
        ' An empty box needs no filtering. This also avoids calling Select on an empty text.
        If Not TextBoxNuovoGruppo.Text.Length = 0 Then
            editString = TextBoxNuovoGruppo.Text
            IndiceCarattere = TextBoxNuovoGruppo.SelectionStart
            ' The loop reads the unchanged TextBox text, so each position is checked once against
            ' the original string while editString shrinks.
            For x = 0 To TextBoxNuovoGruppo.Text.Length - 1
                Carattere_in_modifica = TextBoxNuovoGruppo.Text.Substring(x, 1)
                If Not Costanti.charactersAllowed.Contains(Carattere_in_modifica) Then
                    ' Replace removes every occurrence of the character at once, but the counter
                    ' still rises once per offending position. For "a##" with the caret at 3, the
                    ' first "#" empties both, later Replace calls change nothing, the count
                    ' reaches 2, and the caret ends at 1.
                    editString = editString.Replace(Carattere_in_modifica, String.Empty)
                    numeroSvuotati += 1
                End If
            Next
            ' Assigning Text can raise TextChanged again. On that pass every character already
            ' passes the check, so nothing further is removed.
            TextBoxNuovoGruppo.Text = editString
            ' Shifts the caret left by the number of removed characters. For "ab#c" with the caret
            ' at 4, the text becomes "abc" and the caret is placed at 3.
            TextBoxNuovoGruppo.Select((IndiceCarattere - numeroSvuotati), 0)
        End If

    End Sub
    ''' <summary>
    ''' Sorts the list in place by comparing lowercase group names and swapping pairs, then returns
    ''' the same list instance. For example, "beta", "Alfa" becomes "Alfa", "beta". The cost is
    ''' quadratic in the number of groups.
    ''' </summary>
    Public Function ordinaRubrica(ByVal rubrica As Generic.List(Of DatiGruppi)) As Generic.List(Of DatiGruppi)
        'ordina la rubrica contatti per Gruppo
        Dim nGruppi As Integer = rubrica.Count
        ' For 0 or 1 groups the outer range is empty, so the list comes back unchanged.
        For i As Integer = 0 To nGruppi - 2
            For j As Integer = i + 1 To nGruppi - 1
                If rubrica(i).NomeGruppo.ToLower > rubrica(j).NomeGruppo.ToLower Then
                    Dim tmp As DatiGruppi = rubrica(i)
                    rubrica(i) = rubrica(j)
                    rubrica(j) = tmp
                End If
            Next
        Next
        Return rubrica
    End Function

    ''' <summary>
    ''' Opens the contact editor for the group whose context menu was used. sender.Parent is
    ''' late-bound, and its Name must end in "_slot" so the slot can be turned into a datiRubrica
    ''' index on the current page.
    ''' </summary>
    Private Sub ModificaContatti_Clik(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Nome_grid As String = sender.Parent.Name
        Dim parti() As String = Nome_grid.Split("_")
        Dim KeyGruppo As Integer = Integer.Parse(parti(1))
        Dim indice As Integer = ((PaginaCorrente - 1) * 10) + KeyGruppo
        Dim MyNomeGruppoDaModificare As String
        MyNomeGruppoDaModificare = datiRubrica(indice).NomeGruppo
        ' An empty group gets a message and no editor, since there would be nothing to edit.
        If datiRubrica(indice).ElencoContatti.Count = 0 Then
            MyMsMsg1opzioni1Riga("Il Gruppo è vuoto")
            Exit Sub
        End If

        'trasferimento in variabili temporanee per modificare senza alterare
        Dim myContatti As New Generic.List(Of ContattiDiGruppo)
        ' Only Nominativo and PhoneNumber are copied into new ContattiDiGruppo objects. The editor
        ' receives these copies, not the objects held in datiRubrica.
        For i As Integer = 0 To datiRubrica(indice).ElencoContatti.Count - 1
            Dim cdg As New ContattiDiGruppo
            cdg.Nominativo = datiRubrica(indice).ElencoContatti(i).Nominativo
            cdg.PhoneNumber = datiRubrica(indice).ElencoContatti(i).PhoneNumber
            myContatti.Add(cdg)
        Next

        Try
            Dim frm As New modificaContatti
            frm.myContatti = myContatti
            frm.NomeGruppoDiLavoro = MyNomeGruppoDaModificare
            frm.ShowDialog()
            ' Only a True result redraws the page, because contact counts may have changed. The
            ' redraw turns every slot white, so the loop then greys the slot just used to keep it
            ' marked.
            If frm.DialogResult = True Then
                MostraGruppiPagina(PaginaCorrente)
                'ripristino immagine sfondo grigia del relativo Border
                Dim myElement As FrameworkElement
                ' Walks only the direct visual children of GridDeiGruppi and stops at the first
                ' Border whose slot matches KeyGruppo.
                For child As Integer = 0 To VisualTreeHelper.GetChildrenCount(GridDeiGruppi) - 1
                    myElement = VisualTreeHelper.GetChild(GridDeiGruppi, child)
                    Dim SottoNome() As String = myElement.Name.Split("_")
                    Dim Categoria As String = SottoNome(0)
                    Dim KeyGruppoPaginatore As Integer = Integer.Parse(SottoNome(1))
                    If KeyGruppoPaginatore = KeyGruppo AndAlso Categoria = "Border" Then
                        myElement.Visibility = Visibility.Visible
                        CaricaImmagineSuBorder(myElement, "gruppoGrigio.png")
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception while building or showing the editor is reported in a system-modal
            ' message box, and the page is not redrawn.
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the add-contacts dialog for the chosen group by name. The page is redrawn and the slot
    ''' greyed whatever the dialog result, unless showing the dialog threw.
    ''' </summary>
    Private Sub AggiungiContatti_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Nome_grid As String = sender.Parent.Name
        Dim parti() As String = Nome_grid.Split("_")
        Dim KeyGruppo As Integer = Integer.Parse(parti(1))
        Dim indice As Integer = ((PaginaCorrente - 1) * 10) + KeyGruppo
        Dim MyNomeGruppoDaModificare As String
        MyNomeGruppoDaModificare = datiRubrica(indice).NomeGruppo

        Try
            Dim frm As New AggiungiContatti

            frm.NomeGruppoDiLavoro = MyNomeGruppoDaModificare
            frm.ShowDialog()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            ' On failure the method leaves before the redraw, so the page keeps its current look.
            Exit Sub
        End Try
        MostraGruppiPagina(PaginaCorrente)
        'ripristino immagine sfondo grigia del relativo Border
        Dim myElement As FrameworkElement
        For child As Integer = 0 To VisualTreeHelper.GetChildrenCount(GridDeiGruppi) - 1
            myElement = VisualTreeHelper.GetChild(GridDeiGruppi, child)
            Dim SottoNome() As String = myElement.Name.Split("_")
            Dim Categoria As String = SottoNome(0)
            Dim KeyGruppoPaginatore As Integer = Integer.Parse(SottoNome(1))
            If KeyGruppoPaginatore = KeyGruppo AndAlso Categoria = "Border" Then
                myElement.Visibility = Visibility.Visible
                CaricaImmagineSuBorder(myElement, "gruppoGrigio.png")
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Renames a group in four steps: it asks for the new name, has the server confirm the change,
    ''' renames and re-sorts the local list, and then jumps to the page and slot where the renamed
    ''' group now sits.
    ''' </summary>
    Private Sub RinominaGruppo_Clik(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Nome_grid As String = sender.Parent.Name
        Dim parti() As String = Nome_grid.Split("_")
        Dim KeyGruppo As Integer = Integer.Parse(parti(1))
        Dim indice As Integer = ((PaginaCorrente - 1) * 10) + KeyGruppo
        Dim VecchioNomeGruppo As String
        VecchioNomeGruppo = datiRubrica(indice).NomeGruppo

        ' Declared outside the Try so the result can be read after the dialog closes. Every path
        ' where construction or display fails exits in the Catch.
        Dim frm As RinominaGruppo
        Try
            frm = New RinominaGruppo
            frm.VecchioNomeGruppo = VecchioNomeGruppo
            frm.ShowDialog()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
        Dim NuovoNomeGruppo As String = ""
        ' Only a True result continues. Any other result leaves both the server and the local list
        ' untouched.
        If frm.DialogResult = True Then
            NuovoNomeGruppo = frm.NuovoNomeGruppo
            ' The form body sends the stored nickname, the password and both names. Each value
            ' passes through CodificaParametro before being joined with "&" and "=".
            Dim parameters As String = "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & _
                    "&Password_DorveNix=" + CodificaParametro(My.Settings.Password) + _
                    "&NuovoNomeGruppo=" + CodificaParametro(NuovoNomeGruppo) + _
                     "&VecchioNomeGruppo=" + CodificaParametro(VecchioNomeGruppo)
            ''envio dei dati al server
            Dim risultato() As String = Split(PHP("https://pannello.example/TuaSimIta/ControlPanelConBorsellino/CambiaNomeGruppo.php", "POST", parameters), Costanti.Separatore1)
            ' Fewer than two parts after splitting on Costanti.Separatore1 is treated as a failed
            ' connection. This covers the "ERROR" string that PHP returns on any exception.
            If risultato.Length < 2 Then
                MyMsMsg1opzioni1Riga("Errore di connessione al server")
                Exit Sub
            End If
            ' Part 1 holds the status, compared without regard to case. When it says "errore",
            ' part 2 holds the message shown to the user.
            If risultato(1).ToLower = "errore" Then
                MyMsMsg1opzioni1Riga(risultato(2))
                Exit Sub
            End If

            ' The local name changes only after the server has accepted the rename, so the client
            ' list follows the server.
            datiRubrica(indice).NomeGruppo = NuovoNomeGruppo
            ' Re-sorting can move the group to another page, which is why its position is searched
            ' for again below.
            datiRubrica = ordinaRubrica(datiRubrica)

            'calcola il numero massimo di pagine
            MAX_Pagine = Int(((datiRubrica.Count - 1) / 10)) + 1
            'calcola il nuovo indice del gruppo
            Dim Indice_nuovo As Integer
            ' Finds the first exact, case-sensitive match. If none is found, Indice_nuovo stays 0
            ' and the first page is shown.
            For pos2 As Integer = 0 To datiRubrica.Count - 1
                If NuovoNomeGruppo = datiRubrica(pos2).NomeGruppo Then
                    Indice_nuovo = pos2
                    Exit For
                End If
            Next
            'calcola la nuova pagina
            Dim Pagina_nuova As Integer = Int(Indice_nuovo / 10) + 1
            ' For Indice_nuovo 23, Int(2.3) + 1 gives page 3, and 23 - 20 gives slot 3.
            Dim PosizioneProgrammata As Integer = Indice_nuovo - ((Pagina_nuova - 1) * 10)
            ' The view jumps to whichever page now holds the renamed group, even if that differs
            ' from the page the user was on.
            PaginaCorrente = Pagina_nuova
            LabelPagina.Content = "Pagina " + PaginaCorrente.ToString + "/" + MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
            'ripristino immagine sfondo grigia del relativo Border
            Dim myElement As FrameworkElement
            For child As Integer = 0 To VisualTreeHelper.GetChildrenCount(GridDeiGruppi) - 1
                myElement = VisualTreeHelper.GetChild(GridDeiGruppi, child)
                Dim SottoNome() As String = myElement.Name.Split("_")
                Dim Categoria As String = SottoNome(0)
                Dim KeyGruppoPaginatore As Integer = Integer.Parse(SottoNome(1))
                ' Greys the slot that now holds the renamed group, after MostraGruppiPagina has
                ' turned every slot white.
                If KeyGruppoPaginatore = PosizioneProgrammata AndAlso Categoria = "Border" Then
                    myElement.Visibility = Visibility.Visible
                    CaricaImmagineSuBorder(myElement, "gruppoGrigio.png")
                    Exit Sub
                End If
            Next
        Else
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Deletes a group in order: it asks for confirmation, asks the server to delete, removes the
    ''' group locally, and then recomputes the pages so the current page stays in range.
    ''' </summary>
    Private Sub CancellaGruppo_Clik(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Nome_grid As String = sender.Parent.Name
        Dim parti() As String = Nome_grid.Split("_")
        Dim KeyGruppo As Integer = Integer.Parse(parti(1))
        Dim indice As Integer = ((PaginaCorrente - 1) * 10) + KeyGruppo
        Dim NomeGruppoCancellato As String
        NomeGruppoCancellato = datiRubrica(indice).NomeGruppo
        ' The confirmation dialog reads its question from this setting, so it is set before
        ' ShowDialog.
        My.Settings.Messaggio1Riga = "Confermi cancellazione Gruppo '" + NomeGruppoCancellato + "' ?"
        Dim myMsg2btn As New Msg2opzioni1Riga
        myMsg2btn.Owner = Me
        Try
            myMsg2btn.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
        ' A declined confirmation returns before any request reaches the server.
        If myMsg2btn.DialogResult = False Then
            Exit Sub
        End If

        ' The request carries the nickname, the password and the name of the group to delete, each
        ' passed through CodificaParametro.
        Dim parameters As String = "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & _
            "&Password_DorveNix=" + CodificaParametro(My.Settings.Password) + _
             "&GruppoDaCancellare=" + CodificaParametro(NomeGruppoCancellato)
        ''envio dei dati al server
        Dim risultato() As String = Split(PHP("https://pannello.example/TuaSimIta/ControlPanelConBorsellino/CancellaGruppo.php", "POST", parameters), Costanti.Separatore1)
        ' The response is split and checked the same way as in the rename: fewer than two parts
        ' means a connection failure, and "errore" in part 1 shows part 2.
        If risultato.Length < 2 Then
            MyMsMsg1opzioni1Riga("Errore di connessione al server")
            Exit Sub
        End If
        If risultato(1).ToLower = "errore" Then
            MyMsMsg1opzioni1Riga(risultato(2))
            Exit Sub
        End If

        'cerca il primo nome uguale
        Dim Indice_delGruppo As Integer
        ' Searches by name rather than reusing indice, taking the first group whose name matches
        ' exactly.
        For pos As Integer = 0 To datiRubrica.Count - 1
            If NomeGruppoCancellato = datiRubrica(pos).NomeGruppo Then
                Indice_delGruppo = pos
                Exit For
            End If
        Next
        'rimozione
        datiRubrica.RemoveAt(Indice_delGruppo)

        'calcola il numero massimo di pagine
        MAX_Pagine = Int(((datiRubrica.Count - 1) / 10)) + 1
        ' Deleting the last group yields 0 pages, so this floor keeps the label at "1/1" and keeps
        ' page arithmetic valid. For example, deleting one of 11 groups while on page 2 leaves 10
        ' groups, 1 page, and the view moves to page 1.
        If MAX_Pagine < 1 Then MAX_Pagine = 1
        If (MAX_Pagine < PaginaCorrente) Then PaginaCorrente = MAX_Pagine
        LabelPagina.Content = "Pagina " + PaginaCorrente.ToString + "/" + MAX_Pagine.ToString
        MostraGruppiPagina(PaginaCorrente)

    End Sub
    ''' <summary>
    ''' Sets a Border background to an image from the Images folder of the application resources. An
    ''' empty name does nothing. Any load failure is swallowed and leaves the previous background in
    ''' place.
    ''' </summary>
    Public Sub CaricaImmagineSuBorder(ByVal MyBorder As System.Windows.Controls.Border, ByVal NomeImmagine As String)
        If Not NomeImmagine = "" Then
            Try
                Dim myimagebrush As New ImageBrush
                myimagebrush.ImageSource = New BitmapImage(New Uri("pack://application:,,,/Sms Control Panel;component/Images/" + NomeImmagine))
                MyBorder.Background = myimagebrush
            Catch ex As Exception
                Exit Sub
            End Try
        End If
    End Sub

#Region "GestioneBorder"

    ''' <summary>
    ''' The ten Border handler sets below are identical apart from their slot. When a context menu
    ''' opens, the Border grows 10 units each way and moves up 5, so it appears to pop out; closing
    ''' undoes exactly these amounts.
    ''' </summary>
    Private Sub Border_0_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_0.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        ' sender is late-bound here, so Width and Height are resolved at run time on the Border.
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_0_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_0.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        ' After the menu closes the slot goes back to white, because the MouseLeave that happened
        ' while the menu was open skipped the reset.
        CaricaImmagineSuBorder(Border_0, "gruppoBianco.png")
    End Sub
    ''' <summary>
    ''' Hovering greys the slot as a highlight.
    ''' </summary>
    Private Sub Border_0_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_0.MouseEnter
        CaricaImmagineSuBorder(Border_0, "gruppoGrigio.png")
    End Sub
    Private Sub Border_0_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_0.MouseLeave
        ' While the slot's context menu is loaded, leaving the Border keeps the grey highlight, so
        ' the chosen slot stays marked during the menu.
        If Border_0.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_0, "gruppoBianco.png")
    End Sub
    ''' <summary>
    ''' Slot 1 uses the same pop-out on opening and undoes it on closing with the same 5 and 10 unit
    ''' amounts, so each open must be matched by one close to keep the size stable.
    ''' </summary>
    Private Sub Border_1_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_1.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_1_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_1.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_1, "gruppoBianco.png")
    End Sub
    Private Sub Border_1_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_1.MouseEnter
        CaricaImmagineSuBorder(Border_1, "gruppoGrigio.png")
    End Sub
    Private Sub Border_1_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_1.MouseLeave
        ' Same rule as slot 0: the grey highlight stays while the menu is open.
        If Border_1.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_1, "gruppoBianco.png")
    End Sub
    Private Sub Border_2_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_2.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_2_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_2.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_2, "gruppoBianco.png")
    End Sub
    Private Sub Border_2_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_2.MouseEnter
        CaricaImmagineSuBorder(Border_2, "gruppoGrigio.png")
    End Sub
    Private Sub Border_2_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_2.MouseLeave
        If Border_2.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_2, "gruppoBianco.png")
    End Sub
    ''' <summary>
    ''' Slots 3 to 9 repeat the slot 0 handlers, each bound by name to its own Border, so a change
    ''' to one slot must be copied to all ten.
    ''' </summary>
    Private Sub Border_3_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_3.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_3_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_3.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_3, "gruppoBianco.png")
    End Sub
    Private Sub Border_3_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_3.MouseEnter
        CaricaImmagineSuBorder(Border_3, "gruppoGrigio.png")
    End Sub
    Private Sub Border_3_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_3.MouseLeave
        If Border_3.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_3, "gruppoBianco.png")
    End Sub
    Private Sub Border_4_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_4.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_4_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_4.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_4, "gruppoBianco.png")
    End Sub
    Private Sub Border_4_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_4.MouseEnter
        CaricaImmagineSuBorder(Border_4, "gruppoGrigio.png")
    End Sub
    Private Sub Border_4_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_4.MouseLeave
        If Border_4.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_4, "gruppoBianco.png")
    End Sub
    Private Sub Border_5_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_5.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_5_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_5.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_5, "gruppoBianco.png")
    End Sub
    Private Sub Border_5_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_5.MouseEnter
        CaricaImmagineSuBorder(Border_5, "gruppoGrigio.png")
    End Sub
    Private Sub Border_5_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_5.MouseLeave
        If Border_5.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_5, "gruppoBianco.png")
    End Sub
    Private Sub Border_6_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_6.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_6_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_6.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_6, "gruppoBianco.png")
    End Sub
    Private Sub Border_6_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_6.MouseEnter
        CaricaImmagineSuBorder(Border_6, "gruppoGrigio.png")
    End Sub
    Private Sub Border_6_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_6.MouseLeave
        If Border_6.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_6, "gruppoBianco.png")
    End Sub
    Private Sub Border_7_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_7.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_7_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_7.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_7, "gruppoBianco.png")
    End Sub
    Private Sub Border_7_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_7.MouseEnter
        CaricaImmagineSuBorder(Border_7, "gruppoGrigio.png")
    End Sub
    Private Sub Border_7_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_7.MouseLeave
        If Border_7.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_7, "gruppoBianco.png")
    End Sub
    Private Sub Border_8_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_8.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_8_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_8.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_8, "gruppoBianco.png")
    End Sub
    Private Sub Border_8_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_8.MouseEnter
        CaricaImmagineSuBorder(Border_8, "gruppoGrigio.png")
    End Sub
    Private Sub Border_8_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_8.MouseLeave
        If Border_8.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_8, "gruppoBianco.png")
    End Sub
    Private Sub Border_9_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_9.ContextMenuOpening
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top - 5
        MyBorder.Margin = myMargin
        sender.Width += 10
        sender.Height += 10
    End Sub
    Private Sub Border_9_ContextMenuClosing(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles Border_9.ContextMenuClosing
        Dim MyBorder As Border = CType(sender, Border)
        Dim myMargin As Thickness = MyBorder.Margin
        myMargin.Top = myMargin.Top + 5
        MyBorder.Margin = myMargin
        sender.Width -= 10
        sender.Height -= 10
        CaricaImmagineSuBorder(Border_9, "gruppoBianco.png")
    End Sub
    Private Sub Border_9_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_9.MouseEnter
        CaricaImmagineSuBorder(Border_9, "gruppoGrigio.png")
    End Sub
    Private Sub Border_9_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_9.MouseLeave
        If Border_9.ContextMenu.IsLoaded = True Then Exit Sub
        CaricaImmagineSuBorder(Border_9, "gruppoBianco.png")
    End Sub

#End Region


    ''' <summary>
    ''' Creates a group after three local checks in this order: the name is not empty, the name is
    ''' not a case-insensitive duplicate, and the group limit is not reached. The server is then
    ''' asked to add the group, and the client inserts it, re-sorts, and jumps to its page.
    ''' </summary>
    Private Sub CreaGruppo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CreaGruppo.Click
        Dim NuovoNome As String = TextBoxNuovoGruppo.Text
        If NuovoNome = "" Then
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Immetti il nome del Gruppo"
            Msg.ShowDialog()
            Exit Sub
        End If
        Dim gruppoEsiste As Boolean = False
        For pos As Integer = 0 To datiRubrica.Count - 1
            ' Comparing lowercase names means "Amici" and "amici" count as the same group.
            If (NuovoNome.ToLower = datiRubrica(pos).NomeGruppo.ToLower) Then
                gruppoEsiste = True
                Exit For
            End If
        Next

        If gruppoEsiste = True Then
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Nome Gruppo già esistente"
            Msg.ShowDialog()
            Exit Sub
        End If
        ' The check uses >=, so a list already at Costanti.Num_MAX_GruppiDiContatti refuses one
        ' more group.
        If datiRubrica.Count >= Costanti.Num_MAX_GruppiDiContatti Then
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Non puoi creare altri Gruppi di Contatti"
            Msg.ShowDialog()
            Exit Sub
        End If

        ' The request body carries the nickname, the password and the new name, each passed
        ' through CodificaParametro.
        Dim parameters As String = "UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) & _
           "&Password_DorveNix=" + CodificaParametro(My.Settings.Password) + _
           "&NomeGruppo=" + CodificaParametro(NuovoNome)
        ''envio dei dati al server
        Dim risultato() As String = Split(PHP("https://pannello.example/TuaSimIta/ControlPanelConBorsellino/AggiungiGruppoContatti.php", "POST", parameters), Costanti.Separatore1)
        ' A response with fewer than two parts, including the "ERROR" string from PHP, is reported
        ' as a connection failure before anything changes locally.
        If risultato.Length < 2 Then
            MyMsMsg1opzioni1Riga("Errore di connessione al server")
            Exit Sub
        End If
        If risultato(1).ToLower = "errore" Then
            MyMsMsg1opzioni1Riga(risultato(2))
            Exit Sub
        End If

        'aggiunge un gruppo alla rubrica
        Dim gruppo As New DatiGruppi
        ' The new group starts with only its name set. It is added locally only after the server
        ' has confirmed it.
        gruppo.NomeGruppo = TextBoxNuovoGruppo.Text
        datiRubrica.Add(gruppo)
        datiRubrica = ordinaRubrica(datiRubrica)

        'calcola il numero massimo di pagine
        MAX_Pagine = Int(((datiRubrica.Count - 1) / 10)) + 1
        'calcola il nuovo indice del gruppo
        Dim Indice_nuovo As Integer
        ' After sorting, the first exact match gives the group's new position. The name was
        ' already checked to be unique, ignoring case.
        For pos2 As Integer = 0 To datiRubrica.Count - 1
            If NuovoNome = datiRubrica(pos2).NomeGruppo Then
                Indice_nuovo = pos2
                Exit For
            End If
        Next
        'calcola la nuova pagina
        Dim Pagina_nuova As Integer = Int(Indice_nuovo / 10) + 1
        ' For example, with 12 groups where the new one sorts to index 10, the page is Int(1.0) +
        ' 1 = 2 and the slot is 0.
        Dim PosizioneProgrammata As Integer = Indice_nuovo - ((Pagina_nuova - 1) * 10)
        PaginaCorrente = Pagina_nuova
        LabelPagina.Content = "Pagina " + PaginaCorrente.ToString + "/" + MAX_Pagine.ToString
        MostraGruppiPagina(PaginaCorrente)
        'ripristino immagine sfondo grigia del relativo Border
        Dim myElement As FrameworkElement
        ' Greys the slot holding the new group on the page just shown, so the user can see where
        ' it landed.
        For child As Integer = 0 To VisualTreeHelper.GetChildrenCount(GridDeiGruppi) - 1
            myElement = VisualTreeHelper.GetChild(GridDeiGruppi, child)
            Dim SottoNome() As String = myElement.Name.Split("_")
            Dim Categoria As String = SottoNome(0)
            Dim KeyGruppoPaginatore As Integer = Integer.Parse(SottoNome(1))
            If KeyGruppoPaginatore = PosizioneProgrammata AndAlso Categoria = "Border" Then
                myElement.Visibility = Visibility.Visible
                CaricaImmagineSuBorder(myElement, "gruppoGrigio.png")
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shows a one-line message owned by this window, passing the text through
    ''' My.Settings.Messaggio1Riga. A failure while showing it falls back to a system-modal message
    ''' box.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim Msg As New Msg1opzioni1Riga
        Msg.Owner = Me
        Try
            Msg.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub

    ''' <summary>
    ''' Sends data as a form-encoded body to url with the given method and returns the whole
    ''' response text. Any exception becomes the string "ERROR", which callers then treat as a
    ''' connection failure.
    ''' </summary>
    Public Function PHP(ByVal url As String, ByVal method As String, ByVal data As String) As Object
        Try
            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = method
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(data)
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength counts UTF-8 bytes, not characters; an accented letter such as "è"
            ' takes 2 bytes.
            request.ContentLength = byteArray.Length
            ' The body is written and its stream closed before GetResponse is called, which is the
            ' order WebRequest requires.
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            ' GetResponse throws a WebException for HTTP error statuses as well as network faults,
            ' so both end up in the Catch and yield "ERROR".
            Dim response As WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()
            PHP = responseFromServer
        Catch ex As Exception
            ' The function is declared As Object, but on both paths it returns a String. Callers
            ' pass that string to Split.
            PHP = "ERROR"
        End Try
    End Function
End Class
