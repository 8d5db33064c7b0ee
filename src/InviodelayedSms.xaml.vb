' A modal dialog where the user picks one of three contract types for sending SMS and can
' optionally schedule a send time. The caller must set TestoInformativo before the window loads,
' and reads TipoDiContrattoUsato and OrarioDiInvio once ShowDialog returns True. Each contract
' button runs the same sequence. It refuses if its Costanti flag contains "no" and asks for
' confirmation. If scheduling is enabled it converts the picked time to UTC, then it records the
' contract name and closes.
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports DTPicker

Public Class InvioDelayedSms

    ''' <summary>
    ''' Holds UTC year,month,day,hour,minute joined by commas with no zero padding, or an empty
    ''' string for an immediate send.
    ''' </summary>
    Public OrarioDiInvio As String = ""
    Public TipoDiContrattoUsato As String = ""
    ''' <summary>
    ''' Read only in Window_Loaded, so values set after loading are not shown.
    ''' </summary>
    Public TestoInformativo As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        textBox.Text = TestoInformativo

        ' The minimum includes the current time of day, and the maximum is 365 days ahead.
        Dim Oggi As Date = Date.Now
        Me.DateTimePicker1.SelectedDate = Oggi
        Me.DateTimePicker1.MinimumDate = Oggi
        Dim Anno As Date = Oggi.AddDays(365)
        Me.DateTimePicker1.MaximumDate = Anno
        ' Disabling the picker explicitly is needed because setting IsChecked to False on an
        ' already unchecked box raises no Unchecked event.
        CheckBox1.IsChecked = False
        DateTimePicker1.IsEnabled = False
        DateTimePicker1.Opacity = 0.5
        OrarioDiInvio = ""
    End Sub

    ''' <summary>
    ''' The send handlers test the picker's IsEnabled, not the checkbox, so these two handlers
    ''' decide whether a schedule is used.
    ''' </summary>
    Private Sub CheckBox1_Checked(sender As Object, e As RoutedEventArgs) Handles CheckBox1.Checked
        DateTimePicker1.IsEnabled = True
        DateTimePicker1.Opacity = 1
    End Sub

    Private Sub CheckBox1_Unchecked(sender As Object, e As RoutedEventArgs) Handles CheckBox1.Unchecked
        DateTimePicker1.IsEnabled = False
        DateTimePicker1.Opacity = 0.5
    End Sub

    Private Sub btnGold_Click(sender As Object, e As RoutedEventArgs)
        ' The check is a case-insensitive substring match, so values such as "No", "NOT" or "none"
        ' all disable Gold.
        If Costanti.GoldIsEnabled.ToLower.Contains("no") Then
            Dim MsgDisabilitato As New Msg1OpzioneMultiRiga
            My.Settings.Messaggio1Riga = "Gli sms del tipo GOLD sono momentaneamente disabilitati per aggiornamento della piattaforma"
            MsgDisabilitato.Owner = Me
            MsgDisabilitato.ShowDialog()

            ' A disabled contract closes the whole dialog with False instead of letting the user
            ' pick another type.
            Me.DialogResult = False
            Return
        End If


        Try
            Dim Msg As New Msg2opzioni1Riga
            My.Settings.Messaggio1Riga = "Confermi invio sms con contratto Gold?"
            Msg.ShowDialog()
            ' Declining the confirmation also closes this dialog with False.
            If Msg.DialogResult = False Then
                Me.DialogResult = False
                Return
            End If

        Catch ex As Exception
            ' If the confirmation dialog throws, the error is shown and this dialog stays open
            ' with no result.
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try

        If DateTimePicker1.IsEnabled = True Then
            'in DatadiOraInvio è memorizzata la data e l'ora che mi è stata data dal form
            Dim DatadiOraInvio As Date = DateTimePicker1.SelectedDate

            ' ToUniversalTime treats a Local or Unspecified value as local time, so at UTC+2 a
            ' picked 10:30 becomes 8:30.
            Dim DatadaInviare As Date = DatadiOraInvio.ToUniversalTime

            ' Continuing that example, the string ends in ",8,30", and a minute of 5 is written as
            ' "5".
            OrarioDiInvio = DatadaInviare.Year.ToString & "," & DatadaInviare.Month.ToString & "," & DatadaInviare.Day.ToString & ","
            OrarioDiInvio &= DatadaInviare.Hour.ToString & "," & DatadaInviare.Minute.ToString

        Else
            ' An empty string tells the caller to send without scheduling.
            OrarioDiInvio = ""
        End If


        ' The caller receives this exact string as the chosen contract.
        TipoDiContrattoUsato = "ContrattoGold"
        Me.DialogResult = True
    End Sub
    ''' <summary>
    ''' Same flow as btnGold_Click, but gated by GoldPersonIsEnabled, and it records the contract as
    ''' ContrattoSilver.
    ''' </summary>
    Private Sub btnGoldPersonalizzato_Click(sender As Object, e As RoutedEventArgs)
        If Costanti.GoldPersonIsEnabled.ToLower.Contains("no") Then
            Dim MsgDisabilitato As New Msg1OpzioneMultiRiga
            My.Settings.Messaggio1Riga = "Gli sms del tipo 'SILVER' sono momentaneamente disabilitati per aggiornamento della piattaforma"
            MsgDisabilitato.Owner = Me
            MsgDisabilitato.ShowDialog()

            Me.DialogResult = False
            Return
        End If


        Try
            Dim Msg As New Msg2opzioni1Riga
            My.Settings.Messaggio1Riga = "Confermi invio sms con contratto SILVER?"
            Msg.ShowDialog()
            If Msg.DialogResult = False Then
                Me.DialogResult = False
                Return
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try

        If DateTimePicker1.IsEnabled = True Then

            'in DatadiOraInvio è memorizzata la data e l'ora che mi è stata data dal form
            Dim DatadiOraInvio As Date = DateTimePicker1.SelectedDate

            Dim DatadaInviare As Date = DatadiOraInvio.ToUniversalTime

            OrarioDiInvio = DatadaInviare.Year.ToString & "," & DatadaInviare.Month.ToString & "," & DatadaInviare.Day.ToString & ","
            OrarioDiInvio &= DatadaInviare.Hour.ToString & "," & DatadaInviare.Minute.ToString

        Else
            OrarioDiInvio = ""
        End If


        TipoDiContrattoUsato = "ContrattoSilver"
        Me.DialogResult = True
    End Sub


    ''' <summary>
    ''' Same flow again, gated by TuaSimIsEnabled and recording ContrattoTuaSim.
    ''' </summary>
    Private Sub btnTuaSim_Click(sender As Object, e As RoutedEventArgs) Handles btnTuaSim.Click
        If Costanti.TuaSimIsEnabled.ToLower.Contains("no") Then
            Dim MsgDisabilitato As New Msg1OpzioneMultiRiga
            My.Settings.Messaggio1Riga = "Gli sms del tipo TuaSim sono momentaneamente disabilitati per aggiornamento della piattaforma"
            MsgDisabilitato.Owner = Me
            MsgDisabilitato.ShowDialog()

            Me.DialogResult = False
            Return
        End If


        Try
            Dim Msg As New Msg2opzioni1Riga
            My.Settings.Messaggio1Riga = "Confermi invio sms con contratto Tua Sim?"
            Msg.ShowDialog()
            If Msg.DialogResult = False Then
                Me.DialogResult = False
                Return
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            Return
        End Try

        If DateTimePicker1.IsEnabled = True Then

            'in DatadiOraInvio è memorizzata la data e l'ora che mi è stata data dal form
            Dim DatadiOraInvio As Date = DateTimePicker1.SelectedDate

            Dim DatadaInviare As Date = DatadiOraInvio.ToUniversalTime

            OrarioDiInvio = DatadaInviare.Year.ToString & "," & DatadaInviare.Month.ToString & "," & DatadaInviare.Day.ToString & ","
            OrarioDiInvio &= DatadaInviare.Hour.ToString & "," & DatadaInviare.Minute.ToString

        Else
            OrarioDiInvio = ""
        End If


        ' Setting DialogResult to True closes the dialog, and the caller can then read the
        ' contract and schedule.
        TipoDiContrattoUsato = "ContrattoTuaSim"
        Me.DialogResult = True
    End Sub

End Class
