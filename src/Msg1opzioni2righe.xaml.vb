' Shows two message lines taken from the Messaggio1Riga and Messaggio2Riga settings, which must be
' set before the window loads; OK closes it with DialogResult True.
Imports System.Windows


Public Class Msg1opzioni2righe
    Private Sub Msg1opzioni2righe_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Messaggio1riga.Content = My.Settings.Messaggio1Riga
        Messaggio2riga.Content = My.Settings.Messaggio2Riga
    End Sub
    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles okButton.Click
        Me.DialogResult = True
    End Sub
End Class
