' Lets the user pick a CSV file, choose which column holds names and which holds phone addresses,
' and then collects those two columns into arrNome and arrPhoneAddress. On load the file dialog
' opens, the first row's fields fill both combo boxes, and every readable row is counted. On OK
' the file is parsed again from the start; each row's phone field goes through
' CtrFormatoPhoneNumber, and a row is dropped when that returns an empty string. The lists are
' created in Window_Loaded, and the caller reads them once DialogResult is True.
Imports System.Windows
Imports System.IO
''' <summary>
''' Interaction logic for LetturaFileCsv.xaml
''' </summary>
Partial Public Class LetturaFileCsv : Inherits Window

    Public MyResult As Boolean
    Public openFileDialog1 As New Windows.Forms.OpenFileDialog()

    ''' <summary>
    ''' Lower-cased path of the chosen file; it is set in Window_Loaded and opened again by
    ''' okButton_Click.
    ''' </summary>
    Dim NomeFileCSV As String = ""
    Public arrNome As List(Of String)
    Public arrPhoneAddress As List(Of String)
    Dim NumElementiInCsv As Integer


    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim SelectedFolder As Boolean

        arrPhoneAddress = New List(Of String)
        arrNome = New List(Of String)

        openFileDialog1.RestoreDirectory = True
        openFileDialog1.Filter = "txt files (*.csv)|*.csv"

        ' Only OK counts as a choice; Cancel or closing the dialog leads to the Else branch with
        ' the help message.
        SelectedFolder = openFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK
        If SelectedFolder = True Then

            Try
                NomeFileCSV = openFileDialog1.FileName
                ' Lower-casing lets the extension check accept ".CSV" as well; the lower-cased
                ' path is also the one opened, which works on case-insensitive Windows file
                ' systems.
                NomeFileCSV = NomeFileCSV.ToLower
                If NomeFileCSV.EndsWith(".csv") = False Then
                    MyMsMsg1opzioni1Riga("The file format to be uploaded must be .csv")
                    Me.Close()
                    Return
                End If
                If NomeFileCSV = "" Then Return
                ' The text is discarded; the call makes a missing or unreadable file throw here,
                ' so the outer Catch reports it before the parser runs.
                My.Computer.FileSystem.ReadAllText(NomeFileCSV)
                Dim NumRows As Integer = 0
                Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(NomeFileCSV)
                    MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    ' The delimiter comes from user settings; okButton_Click must read with the
                    ' same setting, or the column indices chosen here would no longer match.
                    Dim delimiter As String = My.MySettings.Default.CsvDemiliter

                    MyReader.SetDelimiters(delimiter)
                    While MyReader.EndOfData = False
                        Try
                            Dim CurrentRow = MyReader.ReadFields()
                            NumRows += 1
                            For Each currentField As String In CurrentRow
                                ' Only the first row fills the combo boxes, so an item's index
                                ' equals its column index; later rows are only counted.
                                If NumRows = 1 Then
                                    ComboBoxNome.Items.Add(currentField)
                                    ComboBoxPhoneAddress.Items.Add(currentField)
                                End If

                            Next
                        Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException

                        End Try
                    End While
                End Using
                If ComboBoxNome.Items.Count > 0 Then
                    ComboBoxNome.SelectedIndex = 0
                End If
                If ComboBoxPhoneAddress.Items.Count > 0 Then
                    ComboBoxPhoneAddress.SelectedIndex = 0
                End If
                LabelNumeroRighe1.Visibility = Windows.Visibility.Visible
                LabelNumeroRighe2.Visibility = Windows.Visibility.Visible
                LabelNumeroRighe1.Content = "Il numero di Righe del file CSV, incluse "
                ' A header row plus three data rows shows 4; a malformed line throws in ReadFields
                ' before NumRows is incremented, so it is not counted.
                LabelNumeroRighe2.Content = "le righe di intestazione, sono " & NumRows.ToString
                NumElementiInCsv = NumRows
            Catch Ex As Exception
                MessageBox.Show("Cannot read file from disk. Original error: " & Ex.Message)
            End Try
        Else 'Messaggio che indica come creare un file csv
            Dim msg1o1r As Msg1OpzioneMultiRiga

            msg1o1r = New Msg1OpzioneMultiRiga()
            ' Configure the dialog box
            msg1o1r.Owner = Me

            ' Open the dialog box modally 

            Try
                My.Settings.Messaggio1Riga = "Carica Contatti da un file CSV. Per maggiori informazioni sui file CSV, guarda la nostra documentazione. "
                My.Settings.Messaggio1Riga += "(Click Help button)"
                msg1o1r.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)
                Exit Sub

            End Try
            ' Closing with False after the help message tells the caller that nothing was loaded.
            Me.DialogResult = False
        End If
    End Sub

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles okButton.Click
        Dim indice As Integer = 0
        If ComboBoxPhoneAddress.SelectedIndex < 0 Then
            MyMsMsg1opzioni1Riga("You have not chosen the Phone address column")

            Exit Sub
        End If
        If ComboBoxNome.SelectedIndex < 0 Then
            MyMsMsg1opzioni1Riga("You have not chosen the Name column")
            Exit Sub
        End If
        Try
            ' Parsing restarts at the first row, so the header row passes through the same phone
            ' check and selection as the data rows.
            Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(NomeFileCSV)
                MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                Dim delimiter As String = My.Settings.CsvDemiliter
                MyReader.SetDelimiters(delimiter)
                While MyReader.EndOfData = False
                    Try
                        ' First pass: finds the phone column and decides whether to keep the row.
                        ' An empty phone field stops the check but keeps the row.
                        Dim indiceColonna As Integer = 0
                        Dim CurrentRow = MyReader.ReadFields()
                        Dim Riga As String
                        For Each Riga In CurrentRow
                            If ComboBoxPhoneAddress.SelectedIndex = indiceColonna Then
                                If Riga = "" Then
                                    Exit For
                                End If

                                Riga = CtrFormatoPhoneNumber(Riga)
                                If Riga = "" Then


                                    ' Jumps to the label at the end of the loop, skipping the copy
                                    ' pass, so neither list gets an entry for this row; indice is
                                    ' still 0 because the copy pass never ran.
                                    GoTo nextCurrentRow


                                End If

                            End If
                            indiceColonna += 1
                        Next
                        ' Second pass: indice counts columns within the row and is reset after
                        ' each row. With the name in column 0 and the phone in column 1, the row
                        ' "A;B" adds "A" to arrNome and the checked "B" to arrPhoneAddress. The
                        ' lists stay paired by index only while every row has both columns.
                        For Each Riga In CurrentRow
                            ' Case values are evaluated at run time. When both combo boxes select
                            ' the same column, the first Case matches, adding the raw field to
                            ' arrNome and the checked field to arrPhoneAddress.
                            Select Case indice
                                Case ComboBoxNome.SelectedIndex
                                    arrNome.Add(Riga)
                                    If ComboBoxNome.SelectedIndex = ComboBoxPhoneAddress.SelectedIndex Then
                                        Riga = CtrFormatoPhoneNumber(Riga)
                                        arrPhoneAddress.Add(Riga)
                                    End If

                                Case ComboBoxPhoneAddress.SelectedIndex
                                    Riga = CtrFormatoPhoneNumber(Riga)
                                    arrPhoneAddress.Add(Riga)
                                    If ComboBoxNome.SelectedIndex = ComboBoxPhoneAddress.SelectedIndex Then
                                        arrNome.Add(Riga)
                                    End If
                            End Select
                            indice += 1
                        Next
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        ' The parser's message identifies the bad line; one box is shown per bad
                        ' line, and reading continues with the next line.
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                        Continue While
                    End Try
                    indice = 0
nextCurrentRow:
                End While
            End Using
        Catch Ex As Exception
            ' The window stays open, and the lists keep any rows added before the error.
            MessageBox.Show("Original error: " & Ex.Message)
            Exit Sub
        End Try
        ' Setting True closes the window and signals the caller to read arrNome and
        ' arrPhoneAddress.
        Me.DialogResult = True
    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cancelButton.Click
        Me.DialogResult = False
    End Sub

    Private Sub ComboBoxNome_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxNome.SelectionChanged

    End Sub

    ''' <summary>
    ''' Puts the text in the shared setting Messaggio1Riga and then opens Msg1opzioni1Riga modally
    ''' over this window; the Else branch of Window_Loaded fills the same setting before opening its
    ''' own dialog.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        Dim msg1rr As Msg1opzioni1Riga


        My.Settings.Messaggio1Riga = messaggio

        msg1rr = New Msg1opzioni1Riga()

        ' Configure the dialog box
        msg1rr.Owner = Me

        ' Open the dialog box modally 
        Try
            msg1rr.ShowDialog()
        Catch ex As Exception
            ' If the dialog cannot be shown, the error appears in a system-modal box instead of
            ' propagating to the caller.
            MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.MsgBoxSetForeground)

        End Try
    End Sub
End Class
