Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Modal picker that lists every address-book group except NomeGruppoDiLavoro, ten to a page in the
''' fixed slots Border_0..9, and hands back the clicked group's contact list through myContatti with
''' DialogResult True.
''' </summary>
Public Class ImportContattiDaRubrica

    ''' <summary>
    ''' Read only in Loaded, so it must be set before the window is shown. Empty or Nothing both
    ''' count as "" in VB string comparison, which switches the header text to the plain import
    ''' wording.
    ''' </summary>
    Public NomeGruppoDiLavoro As String
    ''' <summary>
    ''' Set only when a non-empty group is clicked. It is the group's own ElencoContatti list, not a
    ''' copy, so changes made by the caller also show up in Costanti.datiRubrica.
    ''' </summary>
    Public myContatti As List(Of ContattiDiGruppo)

    Dim MAX_Pagine As Integer = 1
    ''' <summary>
    ''' Pages are 1-based here, while slot keys are 0-based.
    ''' </summary>
    Dim PaginaCorrente As Integer = 1
    Dim datiRubricaMenoGruppoScelto As List(Of DatiGruppi)

    Private Sub ImportDaRubrica_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles ImportDaRubrica.Loaded

        'carica i gruppi escluso il gruppo scelto
        datiRubricaMenoGruppoScelto = New List(Of DatiGruppi)

        ' Source order is kept, so the position in datiRubricaMenoGruppoScelto is what the paging
        ' formula (Pagina - 1) * 10 + slot indexes.
        For i = 0 To Costanti.datiRubrica.Count - 1
            ' Every group whose name equals the working group is skipped, not just the first one.
            If Costanti.datiRubrica(i).NomeGruppo <> NomeGruppoDiLavoro Then
                datiRubricaMenoGruppoScelto.Add(Costanti.datiRubrica(i))
            End If
        Next

        'imposta label descrittivo
        If NomeGruppoDiLavoro = "" Then
            textBox.Text = vbCrLf & "Clicka sul Gruppo da cui vuoi importare i Contatti per Invio Sms" & vbCrLf
        Else
            textBox.Text = vbCrLf & "Clicka sul Gruppo da cui vuoi prendere i contatti da copiare nel Gruppo '" & NomeGruppoDiLavoro & "'" & vbCrLf
        End If


        ' Int floors the Double quotient. For example, 10 groups give Int(0.9)+1 = 1 page, 11 give
        ' Int(1.0)+1 = 2, and 25 give Int(2.4)+1 = 3. CInt alone would round 0.9 up and report 2
        ' pages for 10 groups.
        MAX_Pagine = CInt(Int((datiRubricaMenoGruppoScelto.Count - 1) / 10) + 1)
        If MAX_Pagine < 1 Then MAX_Pagine = 1
        LabelPagina.Content = "Pagina " & PaginaCorrente.ToString & "/" & MAX_Pagine.ToString

        ' This also fills the page for the first time and hides the unused slots. Without it, all
        ' ten slots would stay visible and empty.
        MostraGruppiPagina(PaginaCorrente)


    End Sub

    Private Sub ButtonAvanti_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonAvanti.Click
        ' Bounds checks keep PaginaCorrente within 1..MAX_Pagine, so the slot indexing never
        ' starts past the list.
        If PaginaCorrente < MAX_Pagine Then
            PaginaCorrente += 1
            LabelPagina.Content = "Pagina " & PaginaCorrente.ToString & "/" & MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
        End If
    End Sub

    Private Sub ButtonIndietro_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonIndietro.Click
        If PaginaCorrente > 1 Then
            PaginaCorrente -= 1
            LabelPagina.Content = "Pagina " & PaginaCorrente.ToString & "/" & MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
        End If
    End Sub

    ''' <summary>
    ''' An empty image name leaves the border as it is. Any failure while building the brush is
    ''' swallowed, which also keeps the previous background. The pack URI needs the image compiled
    ''' as a resource in the assembly named "Sms Control Panel".
    ''' </summary>
    Sub CaricaImmagineSuBorder(ByVal MyBorder As Border, ByVal NomeImmagine As String)

        'gruppoBianco.png
        'gruppoGrigio.png


        If NomeImmagine <> "" Then


            Try

                Dim imageBrush As New ImageBrush
                imageBrush.ImageSource = New BitmapImage(New Uri("pack://application:,,,/Sms Control Panel;component/Images/" & NomeImmagine))

                MyBorder.Background = imageBrush

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Shows, fills or hides the ten slots of one page. Slots from the group count onward are
    ''' hidden.
    ''' </summary>
    Private Sub MostraGruppiPagina(ByVal Pagina As Integer)
        'nr di gruppi da visualizzare sul paginatore
        Dim NrGruppi As Integer
        ' Example: with 23 groups, page 3 gives 23 - 20 = 3, so slots 0..2 are shown and 3..9 are
        ' hidden.
        Dim ElementiRimanenti = datiRubricaMenoGruppoScelto.Count - ((Pagina - 1) * 10)
        If ElementiRimanenti > 10 Then
            NrGruppi = 10
        Else
            NrGruppi = ElementiRimanenti
        End If

        'carica il grid del paginatore
        Dim element As FrameworkElement = GridDeiGruppi

        'scansiona tutti gli elementi sul paginatore
        For i = 0 To VisualTreeHelper.GetChildrenCount(element) - 1

            ' Every child of GridDeiGruppi must be named "Prefix_N" with N from 0 to 9. A child
            ' without "_" or with a non-numeric suffix throws here. Adding unnamed decoration to
            ' the grid would break the loop.
            Dim ctrl As FrameworkElement = VisualTreeHelper.GetChild(element, i)
            Dim parametri = ctrl.Name.Split("_"c)

            Dim NomeComandoDelPaginatore = parametri(0) 'contiene Border, ContattiIngruppo, NomeGruppo
            Dim KeyGruppoPaginatore = Integer.Parse(parametri(1)) 'contiene il numero da 0 a 9 che rappresenta il gruppo dello specifico comando del paginatore

            'visualizza solo nr gruppi idonei
            If KeyGruppoPaginatore < NrGruppi Then

                If NomeComandoDelPaginatore = "Border" Then
                    'rende visibile il gruppo nel paginatore
                    ctrl.Visibility = Visibility.Visible
                    ' This resets the image to white on every page change, which also clears a
                    ' grey hover state left from the previous page.
                    CaricaImmagineSuBorder(ctrl, "gruppoBianco.png")
                End If

                If NomeComandoDelPaginatore = "ContattiIngruppo" Then
                    'rende visibile il contatore contatti da visualizzare nel gruppo
                    ctrl.Visibility = Visibility.Visible
                    ' Example: slot 3 on page 2 reads item 3 + 10 = 13.
                    CType(ctrl, Label).Content = datiRubricaMenoGruppoScelto(KeyGruppoPaginatore + ((Pagina - 1) * 10)).ElencoContatti.Count.ToString & " Contatti"
                End If

                If NomeComandoDelPaginatore = "NomeGruppo" Then
                    'mette il nome del gruppo nella label preposta
                    ctrl.Visibility = Visibility.Visible
                    CType(ctrl, Label).Content = datiRubricaMenoGruppoScelto(KeyGruppoPaginatore + ((Pagina - 1) * 10)).NomeGruppo
                End If


            Else
                'sopprime gli elementi:
                ctrl.Visibility = Visibility.Hidden
            End If

        Next


    End Sub

#Region "MOUSE EVENTS"

    ''' <summary>
    ''' Hover swaps to grey and leaving restores white. This works for every slot because all ten
    ''' borders carry the same pair of handlers.
    ''' </summary>
    Private Sub Border_0_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_0.MouseEnter
        CaricaImmagineSuBorder(Border_0, "gruppoGrigio.png")
    End Sub
    Private Sub Border_0_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_0.MouseLeave
        CaricaImmagineSuBorder(Border_0, "gruppoBianco.png")
    End Sub
    Private Sub Border_1_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_1.MouseEnter
        CaricaImmagineSuBorder(Border_1, "gruppoGrigio.png")
    End Sub
    Private Sub Border_1_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_1.MouseLeave
        CaricaImmagineSuBorder(Border_1, "gruppoBianco.png")
    End Sub

    Private Sub Border_2_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_2.MouseEnter
        CaricaImmagineSuBorder(Border_2, "gruppoGrigio.png")
    End Sub
    Private Sub Border_2_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_2.MouseLeave
        CaricaImmagineSuBorder(Border_2, "gruppoBianco.png")
    End Sub
    Private Sub Border_3_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_3.MouseEnter
        CaricaImmagineSuBorder(Border_3, "gruppoGrigio.png")
    End Sub
    Private Sub Border_3_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_3.MouseLeave
        CaricaImmagineSuBorder(Border_3, "gruppoBianco.png")
    End Sub
    Private Sub Border_4_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_4.MouseEnter
        CaricaImmagineSuBorder(Border_4, "gruppoGrigio.png")
    End Sub
    Private Sub Border_4_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_4.MouseLeave
        CaricaImmagineSuBorder(Border_4, "gruppoBianco.png")
    End Sub
    Private Sub Border_5_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_5.MouseEnter
        CaricaImmagineSuBorder(Border_5, "gruppoGrigio.png")
    End Sub
    Private Sub Border_5_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_5.MouseLeave
        CaricaImmagineSuBorder(Border_5, "gruppoBianco.png")
    End Sub
    Private Sub Border_6_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_6.MouseEnter
        CaricaImmagineSuBorder(Border_6, "gruppoGrigio.png")
    End Sub
    Private Sub Border_6_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_6.MouseLeave
        CaricaImmagineSuBorder(Border_6, "gruppoBianco.png")
    End Sub
    Private Sub Border_7_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_7.MouseEnter
        CaricaImmagineSuBorder(Border_7, "gruppoGrigio.png")
    End Sub
    Private Sub Border_7_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_7.MouseLeave
        CaricaImmagineSuBorder(Border_7, "gruppoBianco.png")
    End Sub
    Private Sub Border_8_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_8.MouseEnter
        CaricaImmagineSuBorder(Border_8, "gruppoGrigio.png")
    End Sub
    Private Sub Border_8_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_8.MouseLeave
        CaricaImmagineSuBorder(Border_8, "gruppoBianco.png")
    End Sub
    Private Sub Border_9_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_9.MouseEnter
        CaricaImmagineSuBorder(Border_9, "gruppoGrigio.png")
    End Sub
    Private Sub Border_9_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Border_9.MouseLeave
        CaricaImmagineSuBorder(Border_9, "gruppoBianco.png")
    End Sub


    ''' <summary>
    ''' Click handler for slot 0. The labels over the border have IsHitTestVisible False, so clicks
    ''' on the text land here. The slot number comes from the Border's name, so renaming the borders
    ''' in XAML breaks the lookup.
    ''' </summary>
    Private Sub Border_0_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_0.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo

        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then

            ' The notice is shown modally first. Then DialogResult False closes this picker, so
            ' the user cannot pick another group in the same session.
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")

            ' Setting DialogResult closes a window opened with ShowDialog. On a window opened with
            ' Show, WPF throws instead.
            Me.DialogResult = False

            Exit Sub
        End If

        ' This takes the group's list by reference, so the caller receives the same List instance
        ' held in the address book.
        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti


        ' The caller reads myContatti only after ShowDialog returns True.
        Me.DialogResult = True


    End Sub

    ''' <summary>
    ''' The handlers for slots 1..9 repeat Border_0's logic line for line. A change to one has to be
    ''' applied to all ten.
    ''' </summary>
    Private Sub Border_1_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_1.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti

        Me.DialogResult = True

    End Sub

    Private Sub Border_2_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_2.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti

        Me.DialogResult = True


    End Sub

    Private Sub Border_3_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_3.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti

        Me.DialogResult = True


    End Sub

    Private Sub Border_4_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_4.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti

        Me.DialogResult = True

    End Sub

    Private Sub Border_5_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_5.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti

        Me.DialogResult = True


    End Sub

    Private Sub Border_6_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_6.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti


        Me.DialogResult = True


    End Sub

    Private Sub Border_7_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_7.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti


        Me.DialogResult = True


    End Sub

    Private Sub Border_8_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_8.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti


        Me.DialogResult = True


    End Sub

    Private Sub Border_9_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Border_9.MouseLeftButtonDown

        'non si usa Border_KeyGruppo_MouseClick perchè la star() non funziona col key contenente il carattere "_"
        Dim Parametri = CStr(sender.Name).Split("_"c)
        Dim KeyGruppo = Integer.Parse(Parametri(1))

        'considerare la pagina in cui siamo
        Dim myChiave = (PaginaCorrente - 1) * 10 + KeyGruppo


        'se nel gruppo non ci sono contatti, visualizza msg
        If datiRubricaMenoGruppoScelto(myChiave).ElencoContatti.Count = 0 Then
            Call MyMsMsg1opzioni1Riga("Il Gruppo scelto è vuoto")
            Me.DialogResult = False
            Exit Sub
        End If

        myContatti = datiRubricaMenoGruppoScelto(myChiave).ElencoContatti


        Me.DialogResult = True


    End Sub

#End Region

    ''' <summary>
    ''' Shows a one-line notice owned by this window. It returns only after the notice is closed.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)

        ' The text reaches the notice dialog through the user setting rather than a parameter. It
        ' is written before the dialog is created, so it is already in place whenever the dialog
        ' reads it.
        My.Settings.Messaggio1Riga = messaggio

        Dim dialogoMsg1opzioni1Riga As New Msg1opzioni1Riga
        ' With this window as Owner, the notice stays above the picker and is modal to it.
        dialogoMsg1opzioni1Riga.Owner = Me


        Try
            ' A failure inside the notice is reported in a system-modal box instead of escaping
            ' into the click handler. The handler then goes on to set DialogResult False.
            dialogoMsg1opzioni1Riga.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
        End Try



    End Sub

End Class
