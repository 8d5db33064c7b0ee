''' <summary>
''' A dialog that lets the user choose whether a CSV file's values are separated by a semicolon or a
''' comma, and shows instructions about international phone prefixes. Each radio-button click writes
''' the choice to application settings and saves it at once. The load handler reads the same setting
''' to preselect a button. The two buttons close the dialog with a True or False result.
''' </summary>
Public Class ImpostaDelimiterPerCSV

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Any stored value other than ";", including an empty one, checks the comma button, so one
        ' of the two choices is always shown.
        If My.Settings.CsvDemiliter = ";" Then
            RButtonCsvDelimiterPuntoVigola.IsChecked = True
        Else
            RButtonCsvDelimiterVigola.IsChecked = True
        End If
        ' The first plain assignment replaces the box's text, and the lines after it append to it,
        ' so the text is rebuilt rather than doubled on each load.
        TextBox1.Text = "Scegli il carattere di separazione fra i valori del tuo file .csv. Poi continua." & vbCrLf & vbCrLf
        TextBox1.Text = TextBox1.Text & "Attenzione: Come è noto, nei cellulari, il numero del destinatario va immesso o con il prefisso internazionale o senza, nel caso di messaggi locali. "
        TextBox1.Text = TextBox1.Text & "IL prefisso Intenazionale è sempre preceduto dal segno + ovvero da 2 zeri. " & vbCrLf
        TextBox1.Text = TextBox1.Text & "Se immettete il prefisso internazionale senza il segno + o 00, il vostro operatore telefonico non effettuerà la consegna del messaggio." & vbCrLf
        TextBox1.Text = TextBox1.Text & "Purtroppo le varie compagnie che prestano il servizio di invio massivo di sms pubblicitari richiede sempre la presenza del prefisso internazionale ma senza segno + o 00." & vbCrLf
        TextBox1.Text = TextBox1.Text & "La coseguenza di questo è che sono in circolazione molti file .csv, con elenchi di numeri di cellulari, che hanno il prefisso internazionale ma incompleto. Senza il segno + o 00." & vbCrLf
        TextBox1.Text = TextBox1.Text & "Se vi trovate in questa situazione, andate sul nostro sito jalvetosms.example, là troverete la documentazione sui files .csv che vi permetterà "
        TextBox1.Text = TextBox1.Text & "di aggiungere il carattere + o 00 ai vostri prefissi internazionali. Vedrete come rendere utilizzabili in jalvetosms anche file .csv di migliaia di record, in pochi minuti." & vbCrLf & vbCrLf
    End Sub

    Private Sub ImportCSVfile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImportCSVfile.Click
        ' When the window was opened with ShowDialog, setting DialogResult closes it and makes
        ' that call return True. The delimiter is already saved in settings for the caller to
        ' read.
        Me.DialogResult = True
    End Sub


   Private Sub RButtonCsvDelimiterPuntoVigola_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RButtonCsvDelimiterPuntoVigola.Click
        ' The choice is saved on click, so it persists even if the user then leaves with Esci.
        My.Settings.CsvDemiliter = ";"
        My.Settings.Save()
    End Sub

   Private Sub RButtonCsvDelimiterVigola_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RButtonCsvDelimiterVigola.Click
        My.Settings.CsvDemiliter = ","
        My.Settings.Save()
    End Sub

   Private Sub Esci_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Esci.Click
        ' The caller gets False, but a delimiter chosen earlier in this dialog stays saved.
        Me.DialogResult = False
    End Sub
End Class
