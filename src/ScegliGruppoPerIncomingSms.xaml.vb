' Implements a modal picker that shows the address-book groups from datiRubrica in pages of ten
' slots and returns the user's choice in GruppoScelto. On load, the page count is computed and
' MostraGruppiPagina fills the slots for the current page. The forward and back buttons move
' PaginaCorrente within 1..MAX_Pagine and refill the grid. Clicking a slot copies the group name
' shown in that slot's label, sets DialogResult to True and closes the window; the SmsPrivati
' button returns a fixed marker string instead. Hover handlers swap each slot's background between
' a grey and a white image.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class ScegliGruppoPerIncomingSms
    ''' <summary>
    ''' Result read by the caller after the dialog closes; it stays empty unless a slot or the
    ''' SmsPrivati button was clicked.
    ''' </summary>
    Public GruppoScelto As String = ""
    ''' <summary>
    ''' Recomputed in Window_Loaded from the group count; it is never below 1.
    ''' </summary>
    Private MAX_Pagine As Integer = 1
    ''' <summary>
    ''' One-based page index; the paging buttons keep it between 1 and MAX_Pagine.
    ''' </summary>
    Private PaginaCorrente As Integer = 1

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        textBox.Text = vbCrLf & "Clicka sul Gruppo di cui vuoi vedere gli sms." & vbCrLf & _
                        "Ovvero sul Tasto 'Sms Privati' per visualizzare gli sms arrivati e non appartenenti a nessun Gruppo" & vbCrLf

        ' Pages of ten, rounded up: 23 groups give Int(22/10)+1 = 3, and 20 give Int(1.9)+1 = 2.
        ' With 0 groups, Int floors -0.1 to -1, giving 0, which the next line raises to 1.
        MAX_Pagine = Int((datiRubrica.Count - 1) / 10) + 1
        If MAX_Pagine < 1 Then MAX_Pagine = 1
        ' Keeps PaginaCorrente inside the range before the label and the grid are drawn.
        If MAX_Pagine < PaginaCorrente Then PaginaCorrente = MAX_Pagine

        LabelPagina.Content = "Pagina " & PaginaCorrente.ToString & "/" & MAX_Pagine.ToString
        MostraGruppiPagina(PaginaCorrente)

        ' The empty grid has already been drawn (every slot hidden) before this message dialog is
        ' shown. The text is written to My.Settings.Messaggio1Riga before ShowDialog is called.
        If datiRubrica.Count = 0 Then
            Dim FinestraMessaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Non è stato ancora creato nessun Gruppo."
            FinestraMessaggio1Riga.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Shows the first TotaleGruppiPaginaCorrente slots of the grid and fills them from
    ''' datiRubrica; all the others are hidden. Slot i on page p maps to group i + (p-1)*10.
    ''' </summary>
    Private Sub MostraGruppiPagina(ByVal Pagina As Integer)
        Dim TotaleGruppiPaginaCorrente As Integer
        ' Number of groups on this page: ten on a full page, otherwise the remainder. With 23
        ' groups, page 3 gives 23 - 20 = 3, so slots 0 to 2 are shown.
        If datiRubrica.Count - (Pagina - 1) * 10 > 10 Then
            TotaleGruppiPaginaCorrente = 10
        Else
            TotaleGruppiPaginaCorrente = (datiRubrica.Count - (Pagina - 1) * 10)
        End If

        Dim grigliaGruppi As FrameworkElement = GridDeiGruppi
        ' Every child of GridDeiGruppi must be named "Type_index" with an integer index. A name
        ' without an underscore leaves Divisione with one element, and Divisione(1) throws.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(grigliaGruppi) - 1
            Dim mioElemento As FrameworkElement = VisualTreeHelper.GetChild(grigliaGruppi, i)
            Dim Divisione = mioElemento.Name.Split("_")
            Dim TipoElemento = Divisione(0)
            Dim Indice As Integer = Integer.Parse(Divisione(1))
            ' Visible slots get their data. Children whose prefix is not Border, ContattiIngruppo
            ' or NomeGruppo keep their current visibility. Hidden still reserves layout space, so
            ' the grid does not reflow.
            If Indice < TotaleGruppiPaginaCorrente Then
                If TipoElemento = "Border" Then
                    mioElemento.Visibility = Visibility.Visible
                    ' Resets the slot to the white image, which clears any grey hover image left
                    ' from the previous page.
                    CaricaImmagineSuBorder(mioElemento, "gruppoBianco.png")
                End If
                If TipoElemento = "ContattiIngruppo" Then
                    mioElemento.Visibility = Visibility.Visible
                    ' Label text is the number of contacts in the group, e.g. "4 Contatti".
                    CType(mioElemento, Label).Content = datiRubrica.Item(Indice + ((Pagina - 1) * 10)).ElencoContatti.Count.ToString & " Contatti"
                End If
                If TipoElemento = "NomeGruppo" Then
                    mioElemento.Visibility = Visibility.Visible
                    ' The click handlers read this label text as the chosen group name.
                    CType(mioElemento, Label).Content = datiRubrica.Item(Indice + ((Pagina - 1) * 10)).NomeGruppo
                End If
            Else
                mioElemento.Visibility = Visibility.Hidden
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets a Border's background to an image brush loaded from the Images folder of the "Sms
    ''' Control Panel" assembly through a pack URI. An empty name does nothing. Any exception while
    ''' building the image is swallowed, so the border keeps its previous background.
    ''' </summary>
    Public Sub CaricaImmagineSuBorder(ByVal MyBorder As Border, ByVal NomeImmagine As String)
        If NomeImmagine = "" Then Exit Sub
        Try
            Dim myImmagine As New ImageBrush
            myImmagine.ImageSource = New BitmapImage(New Uri("pack://application:,,,/Sms Control Panel;component/Images/" & NomeImmagine))
            MyBorder.Background = myImmagine
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each of the ten slot click handlers returns the name currently shown in its NomeGruppo
    ''' label. The result therefore depends on the page displayed, not on a fixed index. Setting
    ''' DialogResult to True is what lets the caller's ShowDialog return True.
    ''' </summary>
    Private Sub Border_0_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_0.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_0.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_1_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_1.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_1.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_2_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_2.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_2.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_3_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_3.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_3.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_4_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_4.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_4.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_5_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_5.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_5.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_6_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_6.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_6.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_7_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_7.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_7.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_8_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_8.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_8.Content
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub Border_9_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Border_9.MouseLeftButtonDown
        GruppoScelto = NomeGruppo_9.Content
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Hover feedback: the grey image on enter and the white image on leave. The same pair is
    ''' repeated for all ten slots.
    ''' </summary>
    Private Sub Border_0_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_0.MouseEnter
        CaricaImmagineSuBorder(Border_0, "gruppoGrigio.png")
    End Sub
    Private Sub Border_0_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_0.MouseLeave
        CaricaImmagineSuBorder(Border_0, "gruppoBianco.png")
    End Sub
    Private Sub Border_1_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_1.MouseEnter
        CaricaImmagineSuBorder(Border_1, "gruppoGrigio.png")
    End Sub
    Private Sub Border_1_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_1.MouseLeave
        CaricaImmagineSuBorder(Border_1, "gruppoBianco.png")
    End Sub
    Private Sub Border_2_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_2.MouseEnter
        CaricaImmagineSuBorder(Border_2, "gruppoGrigio.png")
    End Sub
    Private Sub Border_2_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_2.MouseLeave
        CaricaImmagineSuBorder(Border_2, "gruppoBianco.png")
    End Sub
    Private Sub Border_3_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_3.MouseEnter
        CaricaImmagineSuBorder(Border_3, "gruppoGrigio.png")
    End Sub
    Private Sub Border_3_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_3.MouseLeave
        CaricaImmagineSuBorder(Border_3, "gruppoBianco.png")
    End Sub
    Private Sub Border_4_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_4.MouseEnter
        CaricaImmagineSuBorder(Border_4, "gruppoGrigio.png")
    End Sub
    Private Sub Border_4_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_4.MouseLeave
        CaricaImmagineSuBorder(Border_4, "gruppoBianco.png")
    End Sub
    Private Sub Border_5_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_5.MouseEnter
        CaricaImmagineSuBorder(Border_5, "gruppoGrigio.png")
    End Sub
    Private Sub Border_5_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_5.MouseLeave
        CaricaImmagineSuBorder(Border_5, "gruppoBianco.png")
    End Sub
    Private Sub Border_6_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_6.MouseEnter
        CaricaImmagineSuBorder(Border_6, "gruppoGrigio.png")
    End Sub
    Private Sub Border_6_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_6.MouseLeave
        CaricaImmagineSuBorder(Border_6, "gruppoBianco.png")
    End Sub
    Private Sub Border_7_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_7.MouseEnter
        CaricaImmagineSuBorder(Border_7, "gruppoGrigio.png")
    End Sub
    Private Sub Border_7_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_7.MouseLeave
        CaricaImmagineSuBorder(Border_7, "gruppoBianco.png")
    End Sub
    Private Sub Border_8_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_8.MouseEnter
        CaricaImmagineSuBorder(Border_8, "gruppoGrigio.png")
    End Sub
    Private Sub Border_8_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_8.MouseLeave
        CaricaImmagineSuBorder(Border_8, "gruppoBianco.png")
    End Sub
    Private Sub Border_9_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_9.MouseEnter
        CaricaImmagineSuBorder(Border_9, "gruppoGrigio.png")
    End Sub
    Private Sub Border_9_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Border_9.MouseLeave
        CaricaImmagineSuBorder(Border_9, "gruppoBianco.png")
    End Sub

    ''' <summary>
    ''' Advances only when a later page exists, so clicks on the last page are ignored. The label
    ''' and grid are refreshed together so that they stay in step.
    ''' </summary>
    Private Sub ButtonAvanti_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonAvanti.Click
        If PaginaCorrente < MAX_Pagine Then
            PaginaCorrente += 1
            LabelPagina.Content = "Pagina " & PaginaCorrente.ToString & "/" & MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of ButtonAvanti_Click: it goes back only while PaginaCorrente is above 1.
    ''' </summary>
    Private Sub ButtonIndietro_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonIndietro.Click
        If PaginaCorrente > 1 Then
            PaginaCorrente -= 1
            LabelPagina.Content = "Pagina " & PaginaCorrente.ToString & "/" & MAX_Pagine.ToString
            MostraGruppiPagina(PaginaCorrente)
        End If
    End Sub

    Private Sub ScegliGruppoPerIncomingSms_Closed(sender As Object, e As EventArgs) Handles Me.Closed, MyBase.Closed
    End Sub


    ''' <summary>
    ''' Returns a fixed marker string instead of a group name. The caller compares GruppoScelto
    ''' against this exact literal, so any change must be made on both sides.
    ''' </summary>
    Private Sub SmsPrivati_Click(sender As Object, e As RoutedEventArgs) Handles SmsPrivati.Click
        GruppoScelto = "SmsPrivati_1234567890"
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
