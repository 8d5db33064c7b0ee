' Shows the text stored in the Messaggio1Riga setting as a single paragraph in a RichTextBox,
' replacing its document on load; OK closes the window with DialogResult True.
Imports System.Windows
Imports System.Windows.Documents


Public Class Msg1OpzioneMultiRiga
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim flowDocument As New FlowDocument()
        Dim r As New Run(My.Settings.Messaggio1Riga)
        Dim p As New Paragraph()
        p.Inlines.Add(r)
        flowDocument.Blocks.Add(p)
        Me.RichTextBox1.Document = flowDocument
    End Sub
    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles okButton.Click
        Me.DialogResult = True
    End Sub
End Class
