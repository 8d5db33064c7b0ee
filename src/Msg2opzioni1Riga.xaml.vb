Imports System.Windows

Partial Public Class Msg2opzioni1Riga
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles okButton.Click
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Reads the shared My.Settings.Messaggio1Riga when shown, so callers set it first.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Messaggio1riga.Content = My.Settings.Messaggio1Riga
    End Sub

    ''' <summary>
    ''' Returning False lets the caller's ShowDialog tell Cancel apart from OK.
    ''' </summary>
    Private Sub cancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cancelButton.Click
        Me.DialogResult = False
    End Sub

End Class
