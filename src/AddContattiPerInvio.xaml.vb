' A WPF dialog that fills the public list myContatti from one of three sources (a CSV file,
' address book groups, or manual text entry), or clears the main window's address data. Each
' source handler opens its modal child windows with this window as Owner. If ShowDialog throws,
' the error is shown in a message box and this window stays open. Otherwise the handler closes
' this window by setting DialogResult, and the caller then reads myContatti. The caller must set
' listViewPrincipale before the Clear icon is used.
Imports System.Windows.Controls 
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows

Imports System.Net.Mail
Imports System.IO


''' <summary>
''' Logica di interazione per AddContattiPerInvio.xaml
''' </summary>
Partial Public Class AddContattiPerInvio
    Inherits System.Windows.Window
    ''' <summary>
    ''' Main window list that the Clear option rebinds; it is assigned from outside.
    ''' </summary>
    Public listViewPrincipale As ListView
    ''' <summary>
    ''' The CSV path appends to this list, while the address book and keyboard paths replace it with
    ''' the child window's list.
    ''' </summary>
    Public myContatti As New List(Of ContattiDiGruppo)

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The help text is built by concatenation, with vbCrLf separating the lines.
        textBox.Text = "Puoi importare i contatti a cui inviare messaggi da file CSV, da Gruppi della Tua Rubrica ovvero immetterli manualmente da Tastiera." & vbCrLf
        textBox.Text = textBox.Text & "Fai la Tua scelta Clickando l'icona relativa." & vbCrLf
        textBox.Text = textBox.Text & "Per cancellare tutti i contatti importati ed iniziare un nuovo invio di Sms, clicka su Clear"
    End Sub


  
    ''' <summary>
    ''' Two dialogs in sequence: the CSV reader opens only after the delimiter dialog is confirmed.
    ''' Cancelling the delimiter dialog leaves this window open.
    ''' </summary>
    Private Sub FileCSV_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FileCSV.MouseLeftButtonDown
        Dim myImpostaDelimiter As New ImpostaDelimiterPerCSV
        myImpostaDelimiter.Owner = Me
        Try
            myImpostaDelimiter.ShowDialog()
        Catch myException As Exception
            MsgBox(myException.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
        If myImpostaDelimiter.DialogResult = True Then
            Dim myLettoreFile As New LetturaFileCsv
            myLettoreFile.Owner = Me
            Try
                myLettoreFile.ShowDialog()
            Catch myException As Exception
                MsgBox(myException.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                Exit Sub
            End Try
            If myLettoreFile.DialogResult = True Then
                ' arrNome and arrPhoneAddress are read by the same index, so they are treated as
                ' parallel. Numbers for which CtrFormatoPhoneNumber returns an empty string are
                ' skipped. For example, three rows with an invalid second number add two contacts.
                For i As Integer = 0 To myLettoreFile.arrPhoneAddress.Count - 1
                    Dim str = myLettoreFile.arrPhoneAddress(i)
                    Dim ContattoSingolo As New ContattiDiGruppo
                    If MyRoutines.CtrFormatoPhoneNumber(str) <> "" Then
                        ContattoSingolo.Nominativo = myLettoreFile.arrNome(i)
                        ContattoSingolo.PhoneNumber = myLettoreFile.arrPhoneAddress(i)
                        myContatti.Add(ContattoSingolo)
                    End If
                Next
            End If

            ' Reached whenever the delimiter dialog was confirmed, so cancelling the reader still
            ' closes this window with True and leaves myContatti unchanged.
            Me.DialogResult = True
        End If

    End Sub

    Private Sub BorderRubrica_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BorderRubrica.MouseLeftButtonDown
        Dim myContattiRubrica As New ImportContattiDaRubrica
        myContattiRubrica.Owner = Me
        Try
            ' Assigned before ShowDialog so the child window has it when it opens.
            myContattiRubrica.NomeGruppoDiLavoro = ""
            myContattiRubrica.ShowDialog()
        Catch myException As Exception
            MsgBox(myException.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
        If myContattiRubrica.DialogResult = True Then
            myContatti = myContattiRubrica.myContatti
        End If

        ' Runs even when the import was cancelled, so the caller receives the previous myContatti.
        Me.DialogResult = True
    End Sub

    Private Sub Tastiera_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Tastiera.MouseLeftButtonDown
        Dim myLettoreTestoManuale As New LetturaTextFile
        myLettoreTestoManuale.Owner = Me
        Try
            myLettoreTestoManuale.ShowDialog()
        Catch myException As Exception
            MsgBox(myException.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
        If myLettoreTestoManuale.DialogResult = True Then
            ' The limit is exclusive: a count equal to Num_MAX_Contatti is accepted, and one above
            ' it closes the window with False.
            If myLettoreTestoManuale.arrPhoneAddress.Count > Costanti.Num_MAX_Contatti Then
                Dim myOneLine As String = "Numero eccessivo di Contatti caricati (>" & Costanti.Num_MAX_Contatti.ToString & ")"
                Me.MyMsMsg1opzioni1Riga(myOneLine)
                Me.DialogResult = False
                Exit Sub
            End If
            ' The reader's list object itself becomes myContatti.
            myContatti = myLettoreTestoManuale.arrPhoneAddress
        End If

        Me.DialogResult = True

    End Sub

    Private Sub NuovoInvio_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles NuovoInvio.MouseLeftButtonDown
        ' Empties the shared collection, then sets it again as the view source and as the
        ' DataContext so the main list shows the cleared data. myContatti is not touched.
        MainWindow.myDatiAddress.Clear()
        MainWindow.view.Source = MainWindow.myDatiAddress
        Me.listViewPrincipale.DataContext = MainWindow.view
        Me.DialogResult = True
    End Sub

    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        ' The text is stored in the Messaggio1Riga setting just before the dialog is created;
        ' nothing is passed to the dialog directly.
        My.Settings.Messaggio1Riga = messaggio
        Dim myMessaggio As New Msg1opzioni1Riga
        myMessaggio.Owner = Me
        Try
            myMessaggio.ShowDialog()
        Catch myException As Exception
            MsgBox(myException.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Paints a border with an image from the application's Images resource folder. An empty name
    ''' does nothing, and any exception leaves the background as it was.
    ''' </summary>
    Sub CaricaImmagineSuBorder(ByVal MyBorder As Border, ByVal NomeImmagine As String)
        If NomeImmagine = "" Then Exit Sub
        Try
            Dim myImageBrush As New ImageBrush
            ' Create source.
            Dim myBitmapImage As New BitmapImage()
            ' BitmapImage.UriSource must be in a BeginInit/EndInit block.
            myBitmapImage.BeginInit()
            ' The pack URI names the resource assembly, so the image must be compiled into that
            ' assembly under Images.
            myBitmapImage.UriSource = New Uri("pack://application:,,,/Sms Control Panel;component/Images/" & NomeImmagine)
            myBitmapImage.EndInit()


            myImageBrush.ImageSource = myBitmapImage

            MyBorder.Background = myImageBrush
        Catch myException As Exception
            Exit Sub
        End Try
    End Sub
End Class
