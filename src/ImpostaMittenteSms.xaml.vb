' Shows an explanation of why a custom SMS sender alias must be registered, and offers two
' follow-up dialogs: ImpostaDatiAGCOM for entering registration data and SelezionaAlias for
' choosing an alias. Both buttons first require an internet connection and then a logged-in state.
' On failure they show a one-line message window whose text is placed in the shared
' My.Settings.Messaggio1Riga setting just before it opens. Exceptions thrown by the child dialogs
' appear in a modal message box, and this window stays open.
Imports System.Windows

Public Class ImpostaMittenteSms


    ''' <summary>
    ''' Setting DialogResult closes the window and reports cancellation to the caller, but WPF
    ''' allows this only when the window was opened with ShowDialog.
    ''' </summary>
    Private Sub Button_Cancell_Click(sender As Object, e As RoutedEventArgs)


        Me.DialogResult = False
    End Sub


    Private Sub ImpostaMittente_Loaded(sender As Object, e As RoutedEventArgs) Handles ImpostaMittente.Loaded

        ' The explanation is built in pieces, and vbCr breaks it into paragraphs in the text box.
        Dim StrTesto As String = "L'Agcom, l'Autorità per le garanzie nelle comunicazioni, al fine di limitare le truffe che, ad evidenza, si possono fare inviando sms con il nome "
        StrTesto &= "di un'altra Azienda o con il numero di cellulare di un'altra persona ha reso obbligatorio per il Mittente Personalizzato usato, più propriamente detto Alias, di registrarlo su un suo DataBase, "
        StrTesto &= "dal quale sia poi possibile risalire facilmente al reale mittente dell'sms per avere informazioni, per dire che non si desiderano più ricevere sms o altro." & vbCr

        StrTesto &= "E' invece vietato in ogni caso assegnare all'Alias un valore numerico analogo a quello di un numero di cellulare." & vbCr

        StrTesto &= "La conseguenza di tutto questo è che prima di poter scegliere il valore di Mittente Personalizzato che intendete utilizzare dovrete riempire una form con i dati identificativi di quello che sarà "
        StrTesto &= "il reale mittente degli sms e un elenco dei vari Alias che si intende usare."
        textBox.Text = StrTesto


    End Sub

    Private Sub Button_impostaDati_Click(sender As Object, e As RoutedEventArgs) Handles Button_impostaDati.Click

        ' The connection is checked before the login, so when both fail only the connection
        ' message is shown.
        If ConnessioneInternet.IsInternetAvailable() = False Then
            Dim Msg As New Msg1opzioni1Riga
            ' The message text goes through the shared setting, not a constructor argument.
            My.Settings.Messaggio1Riga = "Connessione Internet non presente"
            Msg.ShowDialog()
            Return
        End If

        If My.Settings.Logged = False Then
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Non hai effettuato il Login"
            Msg.ShowDialog()
            Return
        End If

        ' The Try covers both constructing and showing the dialog, so a failure in either one is
        ' reported rather than crashing.
        Try
            Dim Form As New ImpostaDatiAGCOM
            Form.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try

    End Sub

    ''' <summary>
    ''' Same guards as Button_impostaDati_Click, but the alias dialog is given this window as its
    ''' owner.
    ''' </summary>
    Private Sub Button_SceltaMittente_personalizzato_Click(sender As Object, e As RoutedEventArgs) Handles Button_SceltaMittente_personalizzato.Click

        If ConnessioneInternet.IsInternetAvailable() = False Then
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Connessione Internet non presente"
            Msg.ShowDialog()
            Return
        End If

        If My.Settings.Logged = False Then
            Dim Msg As New Msg1opzioni1Riga
            My.Settings.Messaggio1Riga = "Non hai effettuato il Login"
            Msg.ShowDialog()
            Return
        End If
        Dim Form1 As New SelezionaAlias

        ' An owned window stays above this one and minimizes along with it.
        Form1.Owner = Me
        Try
            Form1.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try

    End Sub

End Class
