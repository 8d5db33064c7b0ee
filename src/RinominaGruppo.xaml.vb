' Dialog that asks for a new group name. The caller sets VecchioNomeGruppo, shows it, and reads
' NuovoNomeGruppo once it closes with DialogResult True. OK refuses an empty name and any name
' already used by a group in Costanti.datiRubrica; it shows a message and leaves the dialog open.
' The text box keeps only characters found in Costanti.charactersAllowed, moving the caret back by
' the number removed.
Partial Public Class RinominaGruppo
    Public NuovoNomeGruppo As String = ""
    Public VecchioNomeGruppo As String = ""
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Label2.Content = "Vecchio Nome Gruppo = " & VecchioNomeGruppo
    End Sub

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles okButton.Click
        NuovoNomeGruppo = Me.TextBoxNuovoNome.Text
        If NuovoNomeGruppo = "" Then
            Try
                Dim Msg As New Msg1opzioni1Riga
                My.Settings.Messaggio1Riga = "Non è stato immesso il Nome del gruppo"
                Msg.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, vbSystemModal + vbMsgBoxSetForeground)
            End Try
            Exit Sub
        End If

        ' The comparison is case-sensitive, so "Amici" is accepted when only "amici" exists, while
        ' the old name itself counts as taken.
        For i1 = 0 To Costanti.datiRubrica.Count - 1
            If Costanti.datiRubrica(i1).NomeGruppo = NuovoNomeGruppo Then
                Try
                    Dim Msg As New Msg1opzioni1Riga
                    My.Settings.Messaggio1Riga = "Il Nome immesso già esiste"
                    Msg.ShowDialog()
                Catch ex As Exception
                    MsgBox(ex.Message, vbSystemModal + vbMsgBoxSetForeground)
                End Try
                Exit Sub
            End If
        Next
        Me.DialogResult = True
    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cancelButton.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' numberRemoved starts at 0 as the Integer default; clamping it to cursPos keeps the caret
    ''' index from going negative.
    ''' </summary>
    Private Sub TextBoxNuovoNome_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxNuovoNome.TextChanged
        Dim temp As String = TextBoxNuovoNome.Text
        Dim test As String
        Dim cursPos As Integer = TextBoxNuovoNome.SelectionStart
        Dim numberRemoved As Integer
        For i As Integer = 0 To TextBoxNuovoNome.Text.Length - 1
            test = TextBoxNuovoNome.Text.Substring(i, 1)
            If Costanti.charactersAllowed _
            .Contains(test) = False Then
                temp = temp.Replace(test, String.Empty)
                numberRemoved += 1
            End If
        Next
        If numberRemoved > cursPos Then
            numberRemoved = cursPos
        End If
        TextBoxNuovoNome.Text = temp
        TextBoxNuovoNome.Select(cursPos - numberRemoved, 0)
    End Sub
End Class
