Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Data


Public Class VisuaAcquisti
    Dim view2 As New CollectionViewSource
    ''' <summary>
    ''' Shared across every instance of this window, so the same collection is reused each time the
    ''' window opens.
    ''' </summary>
    Public Shared WithEvents myVisuaDati As New ObservableCollection(Of DatiTabellaAcquisti)

    Private Sub Visualizza_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim i As Integer
        ' Cleared first so that reopening the window does not append a second copy of every
        ' purchase.
        myVisuaDati.Clear()
        For i = 0 To Costanti.arrDatiAcquisti.Count - 1
            Dim dati As DatiAcquisti = Costanti.arrDatiAcquisti(i)
            ' Each stored purchase becomes one row, whose NumeroSmsAcquistati column takes the
            ' record's EuroDiRicarica value.
            myVisuaDati.Add(New DatiTabellaAcquisti() With {.NumeroSmsAcquistati = dati.EuroDiRicarica, .TimeAcquisto = dati.TimeAcquisto})
        Next
        view2.Source = myVisuaDati
        ' The list binds to the view through its DataContext, not to the collection directly.
        ListView1.DataContext = view2
    End Sub

    Private Sub Uscita_Click(sender As Object, e As RoutedEventArgs) Handles Uscita.Click
        Me.DialogResult = True
    End Sub
End Class
