Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Data

Public Class VisuaCostoSms
    Dim view As New CollectionViewSource
    Private WithEvents myDatiPrezzi As New ObservableCollection(Of DatiPrezzi)

    Private Sub button_Click(sender As Object, e As RoutedEventArgs) Handles button.Click
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Posts data as a UTF-8 form-urlencoded body and returns the whole response text; any
    ''' exception in the exchange returns the literal string "ERROR" instead, so callers always get
    ''' a string.
    ''' </summary>
    Public Function PHP(ByVal url As String, ByVal method As String, ByVal data As String) As Object
        Try
            Dim objRequest As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            objRequest.Method = method
            Dim byteData() As Byte = System.Text.Encoding.UTF8.GetBytes(data)

            objRequest.ContentType = "application/x-www-form-urlencoded"
            ' This is the byte count of the encoded body, not the character count, because UTF-8
            ' can use several bytes per character.
            objRequest.ContentLength = byteData.Length
            Dim objStream As System.IO.Stream = objRequest.GetRequestStream()
            objStream.Write(byteData, 0, byteData.Length)
            objStream.Close()
            ' Get response   
            Dim objResponse As System.Net.WebResponse = objRequest.GetResponse()
            ' Get the response stream into a reader
            objStream = objResponse.GetResponseStream()
            Dim objReader As New System.IO.StreamReader(objStream)
            ' Read the entire stream content
            Dim strResult As String = objReader.ReadToEnd()

            ' Close the reader
            objReader.Close()
            objStream.Close()
            objResponse.Close()
            PHP = strResult
        Catch ex As Exception
            ' Error - return an error message instead
            PHP = "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Asks the server for the price list with the saved credentials, then shows two price rows and
    ''' a note on the personal-use threshold.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim data As String
        Dim listino() As String
        Dim costoSms As String = ""
        Dim sogliaSms As String = ""
        Dim prezzo As String = ""
        Dim soglia As String = ""

        ' Credentials are passed through CodificaParametro before going into the form body.
        data = PHP("https://pricelist.example/TuaSimIta/ControlPanelConBorsellino/ListinoPrezzi.php", "POST", "&UserName_DorveNix=" & CodificaParametro(My.Settings.NickName) _
                       & "&Password_DorveNix=" & CodificaParametro(My.Settings.Password))
        ' The reply is split on Costanti.Separatore1; a reply with no separator, such as a failed
        ' request, gives one field and counts as a connection error.
        listino = Split(data, Costanti.Separatore1)
        If listino.Length < 2 Then
            Try
                Dim msg As New Msg1opzioni1Riga
                ' The dialog text is set through My.Settings.Messaggio1Riga before the dialog is
                ' shown.
                My.Settings.Messaggio1Riga = "Server Connection Error"
                msg.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
            End Try
        Else
            costoSms = ""
            sogliaSms = ""
            prezzo = ""
            soglia = ""
            ' Field 1 is the status, compared without regard to case.
            If listino(1).ToLower = "ok" Then
                Try
                    ' With three to five fields, reading stops at the first missing index, the
                    ' exception is swallowed, and later values stay empty.
                    If listino.Count > 2 Then
                        prezzo = listino(2)
                        soglia = listino(3)
                        costoSms = listino(4)
                        sogliaSms = listino(5)
                    End If
                Catch ex As Exception
                End Try
                myDatiPrezzi.Clear()
                myDatiPrezzi.Add(New DatiPrezzi() With {.Tipo = "TUA_SIM per uso personale ", .Prezzo = "0,000 Euro/sms"})
                ' If costoSms was never filled, this row shows only " Euro/sms".
                myDatiPrezzi.Add(New DatiPrezzi() With {.Tipo = "TUA_SIM oltre la soglia dell'uso personale", .Prezzo = costoSms & " Euro/sms"})
                view.Source = myDatiPrezzi
                ListView1.DataContext = view
            Else
                Try
                    Dim msg As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Write error to server"
                    msg.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.SystemModal)
                    ' Leaving here happens only when the dialog itself fails; otherwise the note
                    ' below is still written, with an empty threshold.
                    Exit Sub
                End Try
            End If
            ' The note is built up by appending each line to the text already in the box.
            textBox.Text = ("NOTE:" & vbCrLf)
            textBox.Text = textBox.Text & ("*  Il consumo degli sms 'TuaSim' viene considerato come uso personale se non supera " & sogliaSms & " sms/mese." & vbCrLf)
            textBox.Text = textBox.Text & ("   Verrà addebitato un costo solamente per gli sms che superano tale soglia." & vbCrLf)
        End If
    End Sub

End Class
