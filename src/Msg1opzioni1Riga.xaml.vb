Imports System.Windows

Public Partial Class Msg1opzioni1Riga
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The text is read from My.Settings.Messaggio1Riga when the window loads, so callers assign it
    ''' before ShowDialog. OK closes the window with True.
    ''' </summary>
    Private Sub Msg1opzioni1Riga_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Messaggio1riga.Content = My.Settings.Messaggio1Riga
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles okButton.Click
        Me.DialogResult = True
    End Sub

End Class
