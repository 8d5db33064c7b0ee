Imports System.Net
Imports System.Text
Imports System.IO
''' <summary>
''' Window that completes a registration by sending only the PIN received by SMS to a server page.
''' It shares the OK, Cancel and digit-filter behaviour of CertificazioneCell.
''' </summary>
Public Class CompletaRegDopoRecuperoPin

    Public Sub New()
        
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()

    End Sub

    Private Sub buttonOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles buttonOK.Click

        Dim tuttoOk As Boolean = True
        Dim mypin As String = TextBoxPIN.Text
        Dim myArray() As String
        ' Only a 5-character PIN is sent. Any other length, including an empty box, goes straight
        ' to the "incorrect PIN" message without a network call.
        If mypin.Length <> 5 Then
            tuttoOk = False
        Else
            ' Unlike the certification window, the body carries no user name or phone number, only
            ' the PIN and two Costanti values.
            Dim risposta As String = CallToPhp("https://sms-gateway.example/ControlPanelConBorsellino/CompletaRegDopoRecuperoPin.php", "POST", "myPIN=" & mypin & "&Venditore=" & Costanti.Venditore & "&nomePiattaforma=" & Costanti.Piattaforma)

            myArray = Split(risposta, Costanti.Separatore1)

            ' "ERROR" from CallToPhp, or any reply without a Costanti.Separatore1 separator,
            ' yields a single element. This shows a connection error and keeps the window open.
            If myArray.Length < 2 Then
                Try
                    Dim newMsg1opzione1Riga As New Msg1opzioni1Riga()
                    My.Settings.Messaggio1Riga = "Server Connection Error"
                    newMsg1opzione1Riga.ShowDialog()

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                End Try
                Exit Sub
            End If
            ' The second field compared case-insensitively to "errore" marks a rejection. The
            ' third field is the server's message, passed through My.Settings.Messaggio1Riga.
            If myArray(1).ToLower = "errore" Then

                Dim newMsg1opzione1Riga As New Msg1opzioni1Riga()
                newMsg1opzione1Riga.Owner = Me
                Try
                    My.Settings.Messaggio1Riga = myArray(2)
                    newMsg1opzione1Riga.ShowDialog()

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                End Try
                Exit Sub
            End If
        End If

        If Not tuttoOk Then
            Try
                Dim newMsg1opzione1Riga As New Msg1opzioni1Riga()
                My.Settings.Messaggio1Riga = "Il PIN immesso non è corretto"
                newMsg1opzione1Riga.Owner = Me
                newMsg1opzione1Riga.ShowDialog()
                ' With a nullable Boolean, Nothing and True both leave this window open. Only an
                ' explicit False from the message dialog closes it.
                If Not newMsg1opzione1Riga.DialogResult Then
                    DialogResult = True
                End If

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                DialogResult = True
            End Try

        Else
            Try
                Dim newMsg1opzione1Riga As New Msg1opzioni1Riga()
                My.Settings.Messaggio1Riga = "Registrazione completata con successo"
                newMsg1opzione1Riga.Owner = Me
                newMsg1opzione1Riga.ShowDialog()
                ' Every server reply whose second field is not "errore" is treated as success and
                ' closes the window with True.
                DialogResult = True

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
                DialogResult = True
            End Try


        End If

    End Sub

    Private Sub buttonCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles buttonCancel.Click
        Try
            Dim newMsg2opzioni1Riga As New Msg2opzioni1Riga()
            My.Settings.Messaggio1Riga = "Confermi interruzione della registrazione?"
            newMsg2opzioni1Riga.Owner = Me
            newMsg2opzioni1Riga.ShowDialog()
            ' Closes only when the confirmation dialog returned True. False or a dismissed dialog
            ' (Nothing) leaves the PIN entry open.
            If Not newMsg2opzioni1Riga.DialogResult = False Then

                DialogResult = True
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.SystemModal)
            DialogResult = True
        End Try
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mytext As String = "Per completare la registrazione dovrai inserire nella casella di input "
        mytext = mytext & "sottostante, il codice PIN che ti è stato inviato " & vbCr & vbCr

        textBox.Text = mytext
        TextBoxPIN.Focus()
    End Sub

    ''' <summary>
    ''' Strips non-digit characters after each edit and moves the caret back by the number removed.
    ''' For example, "4x5" with the caret at 2 becomes "45" with the caret at 1. The reassignment of
    ''' Text re-enters this handler, which then finds nothing to strip.
    ''' </summary>
    Private Sub TextBoxPIN_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxPIN.TextChanged
        Dim strDiCifre As String = TextBoxPIN.Text
        Dim singolaCifra As String
        Dim startPosition As Integer = TextBoxPIN.SelectionStart
        Dim r As Integer = 0
        For i As Integer = 0 To TextBoxPIN.Text.Length - 1
            singolaCifra = TextBoxPIN.Text.Substring(i, 1)
            If Not IsNumeric(singolaCifra) Then
                strDiCifre = strDiCifre.Replace(singolaCifra, String.Empty)
                r += 1
            End If
        Next
        ' Limits the caret shift so the selection index stays at 0 or above.
        If r > startPosition Then r = startPosition
        TextBoxPIN.Text = strDiCifre
        TextBoxPIN.Select(startPosition - r, 0)

    End Sub
    ''' <summary>
    ''' Sends a UTF-8 form POST and reads the full reply. Every exception is mapped to the string
    ''' "ERROR", which callers detect because it contains no separator.
    ''' </summary>
    Public Function CallToPhp(ByVal url As String, ByVal method As String, ByVal data As String) As Object
        Try
            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = method

            Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(data)

            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteData.Length

            Dim postStream As Stream = request.GetRequestStream()
            postStream.Write(byteData, 0, byteData.Length)

            ' Closing the request stream finishes the body before GetResponse is called.
            postStream.Close()

            Dim response As WebResponse = request.GetResponse()
            postStream = response.GetResponseStream()

            Dim reader As StreamReader = New StreamReader(postStream)

            Dim retorno As String = reader.ReadToEnd()

            reader.Close()
            postStream.Close()
            response.Close()

            Return retorno

        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function
End Class
