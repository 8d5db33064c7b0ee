' Window that gathers contacts for the work group in NomeGruppoDiLavoro in one of three ways: from
' other groups through ImportContattiDaRubrica, typed in through LetturaTextFile, or from a CSV
' file through ImpostaDelimiterPerCSV and then LetturaFileCsv. Each path builds a list of
' ContattiDiGruppo and passes it, with the operation code AggiungiContatti and the group name, to
' a GestioneContattiImportati dialog that carries on the addition. Setting this window's
' DialogResult afterwards closes it. One-line notices are shown by first writing
' My.Settings.Messaggio1Riga and then opening Msg1opzioni1Riga.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Public Class AggiungiContatti

    ''' <summary>
    ''' Should be set by the caller before the window loads, because the welcome text includes it.
    ''' The address book path overwrites it with the name returned by the import dialog.
    ''' </summary>
    Public NomeGruppoDiLavoro As String = ""
    ''' <summary>
    ''' Filled by the address book and keyboard paths. The CSV path builds its own local list and
    ''' leaves this field untouched.
    ''' </summary>
    Public myContatti As List(Of ContattiDiGruppo)

    ''' <summary>
    ''' Operation codes for GestioneContattiImportati.OperazioneDaFare. Only AggiungiContatti is
    ''' used in this window.
    ''' </summary>
    Public Const AggiungiContatti As String = "AggiungiContatti"
    Public Const ModificaContatti As String = "ModificaContatti"
    Public Const CancellaContatti As String = "CancellaContatti"


    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim msg As String = "Puoi importare i contatti da aggiungere al Gruppo '" & NomeGruppoDiLavoro & "' da un File CSV, dalla Tua Rubrica o immetterli da tastiera." & vbNewLine
        msg += "Fai la Tua scelta clickando su una della immagini sottostanti"
        Me.textBox.Text = msg
    End Sub


    Private Sub BorderRubrica_MouseLeftButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles BorderRubrica.MouseLeftButtonDown
        ' At least two entries are required in Costanti.datiRubrica. With fewer, a notice is shown
        ' and nothing is imported.
        If Costanti.datiRubrica.Count < 2 Then
            Dim messaggio1Riga As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Non ci sono Gruppi da cui importare i contatti."
            messaggio1Riga.ShowDialog()
            Return
        End If

        Dim FormIC As New ImportContattiDaRubrica
        FormIC.NomeGruppoDiLavoro = Me.NomeGruppoDiLavoro
        FormIC.Owner = Me
        ' In every path, an exception raised while a child dialog is shown is reported in a
        ' message box and ends the path.
        Try
            FormIC.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try
        ' DialogResult is a nullable Boolean. Nothing, as when the dialog is simply closed, counts
        ' as False here.
        If FormIC.DialogResult Then
            Me.myContatti = FormIC.myContatti
            Me.NomeGruppoDiLavoro = FormIC.NomeGruppoDiLavoro

            'Continua l'aggiunta dei Contatti al database
            Try
                Dim GestioneContattiImportati As New GestioneContattiImportati
                GestioneContattiImportati.OperazioneDaFare = AggiungiContatti
                GestioneContattiImportati.ElencoContatti = Me.myContatti
                GestioneContattiImportati.NomeGruppoDiLavoro = Me.NomeGruppoDiLavoro
                GestioneContattiImportati.ShowDialog()
                ' Here, and only here, this window's result follows the management dialog's
                ' result. The other two paths set True whatever that dialog returned.
                If GestioneContattiImportati.DialogResult Then
                    Me.DialogResult = True
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
        End If
    End Sub

    Private Sub Tastiera_MouseDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles Tastiera.MouseDown
        Dim FormTF As New LetturaTextFile
        FormTF.Owner = Me
        Try
            FormTF.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try
        ' The list is reset before the result is checked. So a cancelled entry leaves myContatti
        ' empty instead of holding an earlier list.
        Me.myContatti = New List(Of ContattiDiGruppo)
        If FormTF.DialogResult Then
            Me.myContatti = FormTF.arrPhoneAddress
            ' If no valid contact was entered, a notice is shown and the window stays open.
            If Me.myContatti.Count = 0 Then
                Dim messaggio1Riga As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Non è stato immesso nessun Contatto corretto"
                messaggio1Riga.ShowDialog()
                Return
            End If
            If FormTF.arrPhoneAddress.Count > Costanti.Num_MAX_Contatti Then
                MyMsMsg1opzioni1Riga("Numero eccessivo di Contatti caricati (>" & Costanti.Num_MAX_Contatti.ToString & ")")
                ' Setting False closes this window as a failure after the notice.
                Me.DialogResult = False
                Return
            End If

            'Continua l'aggiunta dei Contatti al database
            Try
                Dim GestioneContattiImportati As New GestioneContattiImportati
                GestioneContattiImportati.OperazioneDaFare = AggiungiContatti
                GestioneContattiImportati.ElencoContatti = Me.myContatti
                GestioneContattiImportati.NomeGruppoDiLavoro = Me.NomeGruppoDiLavoro
                GestioneContattiImportati.ShowDialog()
                Me.DialogResult = True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
        End If
    End Sub

    Private Sub FileCSV_MouseLeftButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles FileCSV.MouseLeftButtonDown
        ' The delimiter dialog must confirm before any file is read.
        Dim DelimiterPerCSV As New ImpostaDelimiterPerCSV
        DelimiterPerCSV.Owner = Me
        Try
            DelimiterPerCSV.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try
        If DelimiterPerCSV.DialogResult Then

            ' Carica il file
            Dim FormF As New LetturaFileCsv
            FormF.Owner = Me
            Try
                FormF.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                Return
            End Try
            If FormF.DialogResult Then

                ' The limit is checked on the raw row count, before invalid numbers are filtered
                ' out. With a limit of N, N+1 rows are rejected even if one of them would later be
                ' skipped.
                If FormF.arrPhoneAddress.Count > Costanti.Num_MAX_Contatti Then
                    MyMsMsg1opzioni1Riga("Numero eccessivo di Contatti caricati (>" & Costanti.Num_MAX_Contatti.ToString & ")")
                    Me.DialogResult = False
                    Return
                End If

                Dim ElencoContatti As New List(Of ContattiDiGruppo)
                ' arrPhoneAddress and arrNome are read at the same index h, so they must be
                ' parallel lists of equal length.
                For h As Integer = 0 To FormF.arrPhoneAddress.Count - 1
                    Dim phone As String = FormF.arrPhoneAddress.Item(h)
                    Dim cdg As New ContattiDiGruppo
                    ' A row is skipped when CtrFormatoPhoneNumber returns an empty result for its
                    ' number.
                    If MyRoutines.CtrFormatoPhoneNumber(phone) = "" Then
                        Continue For
                    End If
                    cdg.Nominativo = FormF.arrNome.Item(h)
                    ' The stored number is the original cell text, not the checker's output. Only
                    ' "+" is rewritten, so "+391234" becomes "00391234".
                    Dim pp As String = FormF.arrPhoneAddress.Item(h)

                    pp = pp.Replace("+", "00")

                    cdg.PhoneNumber = pp
                    ElencoContatti.Add(cdg)
                Next

                'Continua l'aggiunta dei Contatti al database
                Try
                    Dim GestioneContattiImportati As New GestioneContattiImportati
                    GestioneContattiImportati.OperazioneDaFare = AggiungiContatti
                    GestioneContattiImportati.ElencoContatti = ElencoContatti
                    GestioneContattiImportati.NomeGruppoDiLavoro = Me.NomeGruppoDiLavoro
                    GestioneContattiImportati.ShowDialog()
                    Me.DialogResult = True

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a one-line notice owned by this window. The text travels through the setting because
    ''' Msg1opzioni1Riga takes no argument here.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim ms As New Msg1opzioni1Riga
        ms.Owner = Me
        Try
            ms.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try
    End Sub

End Class
