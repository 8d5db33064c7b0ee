' Dialog that edits one contact of a group. The caller fills ContattiDelGruppo and the two
' _Vecchio fields before showing it, and reads Nominativo_Nuovo and PhoneNumber_Nuovo once it
' closes with DialogResult True. The typed number is normalized by
' MyRoutines.CtrFormatoPhoneNumber. A changed number is refused when any contact of the group ends
' with the same nine characters. The TextChanged handlers strip disallowed characters as the user
' types, and Enter moves focus between the two boxes.
Imports System.Windows.Input
Partial Public Class ModificaContatto
    ''' <summary>
    ''' Contacts of the group being edited, only read to find a number already present; it must be
    ''' set before OK is pressed, since the duplicate loop walks it.
    ''' </summary>
    Public ContattiDelGruppo As List(Of ContattiDiGruppo)
    Public Nominativo_Vecchio As String
    Public PhoneNumber_Vecchio As String
    Public Nominativo_Nuovo As String
    Public PhoneNumber_Nuovo As String
    ''' <summary>
    ''' Fills both boxes with the old values and puts the caret at the end of each;
    ''' Nominativo_Vecchio and PhoneNumber_Vecchio must not be Nothing, as their Length is read.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        labelNominativo_Vecchio.Content = "Vecchio Nominativo = " & Nominativo_Vecchio
        label_PhoneNumbervecchio.Content = "Vecchio Numero Cellulare = " & PhoneNumber_Vecchio
        TextBoxNuovoNumeroCell.Text = PhoneNumber_Vecchio
        TextBoxNuovoNominativo.Text = Nominativo_Vecchio
        TextBoxNuovoNominativo.Focus()
        TextBoxNuovoNominativo.Select(Nominativo_Vecchio.Length, 0)
        TextBoxNuovoNumeroCell.Select(PhoneNumber_Vecchio.Length, 0)
    End Sub

    ''' <summary>
    ''' An empty name is stored as "***". The number is accepted without checking the group when it
    ''' equals the old one or shares its last nine characters; otherwise it must not match any group
    ''' number, fully or in its last nine characters.
    ''' </summary>
    Private Sub button_OK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles button_OK.Click

        Dim PhoneAddress As String = Trim(TextBoxNuovoNumeroCell.Text)
        ' Returns "" for anything it rejects: "+39 333 1234567" becomes "00393331234567" (14
        ' characters, starting 00, third character not 0) and is kept, while any 11-character
        ' result is rejected.
        PhoneAddress = MyRoutines.CtrFormatoPhoneNumber(PhoneAddress)

        If PhoneAddress = "" Then
            Dim Msg As New Msg1opzioni1Riga
            Msg.Owner = Me    'indico che la finestra di Msg è modale sulla center list
            Try
                My.Settings.Messaggio1Riga = "Controlla il numero di Cellulare"
                Msg.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, vbSystemModal + vbMsgBoxSetForeground)
            End Try

        Else

            '########################## se non è stato cambiato il numero di telefono ####################################################
            If PhoneNumber_Vecchio.Length = PhoneAddress.Length Then
                If PhoneNumber_Vecchio = PhoneAddress Then

                    Nominativo_Nuovo = Trim(TextBoxNuovoNominativo.Text)
                    If Nominativo_Nuovo = "" Then
                        Nominativo_Nuovo = "***"
                    End If
                    PhoneNumber_Nuovo = PhoneAddress
                    Me.DialogResult = True
                    Exit Sub
                End If
            End If

            '################################### Ho cambiato il numero cella! #############################################################
            'ctr se è presente il numero cella
            If Right(PhoneNumber_Vecchio, 9) = Right(PhoneAddress, 9) Then
                Nominativo_Nuovo = Trim(TextBoxNuovoNominativo.Text)
                If Nominativo_Nuovo = "" Then
                    Nominativo_Nuovo = "***"
                End If
                PhoneNumber_Nuovo = PhoneAddress
                Me.DialogResult = True
                Exit Sub
            End If


            '################################### controllo se il nuovo numero è già inserito nel gruppo #########################
            For i1 = 0 To ContattiDelGruppo.Count - 1
                Dim PhoneNumber As String = ContattiDelGruppo(i1).PhoneNumber.Trim
                If PhoneNumber.Length = PhoneAddress.Length Then
                    'ctr se è il Numero celluare corrente
                    If PhoneNumber = PhoneAddress Then
                        Dim Msg As New Msg1opzioni1Riga
                        Msg.Owner = Me    'indico che la finestra di Msg è modale sulla center list
                        Try
                            My.Settings.Messaggio1Riga = "Numero di Cellulare già presente nel Gruppo"
                            Msg.ShowDialog()
                        Catch ex As Exception
                            MsgBox(ex.Message, vbSystemModal + vbMsgBoxSetForeground)
                        End Try
                        Exit Sub
                    End If
                End If
                '########## verifico se lo conosco
                If Right(PhoneNumber, 9) = Right(PhoneAddress, 9) Then
                    Dim Msg As New Msg1opzioni1Riga
                    Msg.Owner = Me    'indico che la finestra di Msg è modale sulla center list
                    Try
                        My.Settings.Messaggio1Riga = "Numero di Cellulare già presente nel Gruppo"
                        Msg.ShowDialog()
                    Catch ex As Exception
                        MsgBox(ex.Message, vbSystemModal + vbMsgBoxSetForeground)
                    End Try
                    Exit Sub
                End If
            Next

            Nominativo_Nuovo = Trim(TextBoxNuovoNominativo.Text)
            If Nominativo_Nuovo = "" Then
                Nominativo_Nuovo = "***"
            End If
            PhoneNumber_Nuovo = PhoneAddress
            Me.DialogResult = True


        End If

    End Sub

    Private Sub button_Annulla_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles button_Annulla.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Each disallowed character is removed, and Replace drops all its occurrences at once. The
    ''' caret moves back by the number removed, clamped to its old position so the index never goes
    ''' negative. Setting Text raises this handler again, and that run finds nothing to remove.
    ''' </summary>
    Private Sub TextBoxNuovoNominativo_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxNuovoNominativo.TextChanged
        Dim temp As String = TextBoxNuovoNominativo.Text
        Dim test As String
        Dim cursPos As Integer = TextBoxNuovoNominativo.SelectionStart
        Dim numberRemoved As Integer = 0
        For i As Integer = 0 To TextBoxNuovoNominativo.Text.Length - 1
            test = TextBoxNuovoNominativo.Text.Substring(i, 1)
            If "ABCDEFGHIJKLMNOPQRSTUVWXYZ abcdefghijklmnopqrstuvwxyzòàùèìé1234567890-." _
            .Contains(test) = False Then
                temp = temp.Replace(test, String.Empty)
                numberRemoved += 1
            End If
        Next
        If numberRemoved > cursPos Then
            numberRemoved = cursPos
        End If
        TextBoxNuovoNominativo.Text = temp
        TextBoxNuovoNominativo.Select(cursPos - numberRemoved, 0)
    End Sub

    ''' <summary>
    ''' Same filtering as the name box, keeping only digits and '+', which CtrFormatoPhoneNumber
    ''' later turns into "00".
    ''' </summary>
    Private Sub TextBoxNuovoNumeroCell_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxNuovoNumeroCell.TextChanged
        Dim temp As String = TextBoxNuovoNumeroCell.Text
        Dim test As String
        Dim cursPos As Integer = TextBoxNuovoNumeroCell.SelectionStart
        Dim numberRemoved As Integer = 0
        For i As Integer = 0 To TextBoxNuovoNumeroCell.Text.Length - 1
            test = TextBoxNuovoNumeroCell.Text.Substring(i, 1)
            If "1234567890+".Contains(test) = False Then
                temp = temp.Replace(test, String.Empty)
                numberRemoved += 1
            End If
        Next
        If numberRemoved > cursPos Then
            numberRemoved = cursPos
        End If
        TextBoxNuovoNumeroCell.Text = temp
        TextBoxNuovoNumeroCell.Select(cursPos - numberRemoved, 0)
    End Sub

    ''' <summary>
    ''' Enter jumps to the number box; that box's handler sends focus back here.
    ''' </summary>
    Private Sub TextBoxNuovoNominativo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxNuovoNominativo.KeyDown
        If e.Key = Key.Enter Then
            TextBoxNuovoNumeroCell.Focus()
        End If
    End Sub

    Private Sub TextBoxNuovoNumeroCell_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxNuovoNumeroCell.KeyDown
        If e.Key = Key.Enter Then
            TextBoxNuovoNominativo.Focus()
        End If
    End Sub

End Class
