' Turns pasted text into a list of phone contacts. Window_Loaded writes the input instructions and
' creates an empty arrPhoneAddress. Import_Click then splits the text into lines and refuses the
' whole batch if there are too many. It parses each line into a number and an optional name, keeps
' those whose number CtrFormatoPhoneNumber returns non-empty, and closes the window with
' DialogResult True. Messages reach a Msg1opzioni1Riga dialog through the shared Messaggio1Riga
' setting.
Imports System.Windows


Public Class LetturaTextFile
    ''' <summary>
    ''' Parsed contacts; Nothing until Window_Loaded runs, and entries are added only in
    ''' Import_Click.
    ''' </summary>
    Public arrPhoneAddress As List(Of ContattiDiGruppo)
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim strIstr As String = "Il formato dei Contatti da immettere è il seguente:" & vbCr
        strIstr = strIstr & "Prima il Numero di Cellulare quindi il Nominativo, separati dal carattere ','. Chiude il Contatto il Tasto 'Invio'" & vbCr
        strIstr = strIstr & "Il campo Nominativo è naturalmente facoltativo." & vbCr
        strIstr = strIstr & "Potete per esempio fare il Copia e Incolla da una colonna di Excel contenente solo Numeri di Cellulari." & vbCr
        strIstr = strIstr & "Esempio: 3331234567, Mario Rossi +'INVIO'" & vbCr
        TextBoxIstruzioni.Text = strIstr
        arrPhoneAddress = New List(Of ContattiDiGruppo)
        TextBoxElencoPhoneNumber.Focus()
    End Sub
    Private Sub Import_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Import.Click
        Dim arrLines, arrPN As String()
        Dim arrLineaSemplice, tmpPn, tmpNomiativo, strPhoneNumberList As String
        Dim ctr As Integer
        strPhoneNumberList = TextBoxElencoPhoneNumber.Text
        ' Only CR separates lines, so the LF of a CRLF pair stays at the start of the next entry
        ' until Trim removes it; a blank line therefore still yields a non-empty entry.
        arrLines = strPhoneNumberList.Split(New Char() {CChar(vbCr)}, StringSplitOptions.RemoveEmptyEntries)
        ' The limit counts those raw entries, blank lines included; on overflow nothing is added
        ' and the window stays open.
        If arrLines.Count > Costanti.Num_MAX_Contatti Then MyMsMsg1opzioni1Riga("Contacts NOT uploaded. Greater than " & CStr(Costanti.Num_MAX_Contatti)) : Exit Sub
        tmpNomiativo = "" : tmpPn = ""
        For ctr = 0 To arrLines.Count - 1
            arrLineaSemplice = arrLines(ctr).Trim()
            If arrLineaSemplice = "" Then Continue For
            If arrLineaSemplice.Contains(",") Then
                arrPN = Split(arrLineaSemplice, ",")
                tmpPn = Trim(arrPN(0))
                ' Every part after the first comma is rejoined, then trimmed like the one-comma case,
                ' so "3331234567, Rossi, Mario" gives the name "Rossi, Mario".
                If arrPN.Count > 2 Then
                    tmpNomiativo = ""
                    For p As Integer = 1 To arrPN.Count - 1
                        tmpNomiativo = tmpNomiativo & arrPN(p)
                        If p < arrPN.Count - 1 Then tmpNomiativo = tmpNomiativo & ","
                    Next
                    tmpNomiativo = Trim(tmpNomiativo)
                Else
                    ' Exactly one comma: " 3331234567 , Mario Rossi" gives number "3331234567" and
                    ' name "Mario Rossi".
                    tmpNomiativo = Trim(arrPN(1))
                End If
            Else
                tmpPn = Trim(arrLineaSemplice)
                tmpNomiativo = ""
            End If
            ' When CtrFormatoPhoneNumber returns an empty string, the whole line is dropped, name
            ' included.
            tmpPn = CtrFormatoPhoneNumber(tmpPn)
            If tmpPn <> "" Then
                Dim ctsT As New ContattiDiGruppo With {.PhoneNumber = tmpPn, .Nominativo = tmpNomiativo}
                arrPhoneAddress.Add(ctsT)
            End If
        Next
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The text goes through the Messaggio1Riga setting rather than a parameter, so it is written
    ''' before the dialog opens; if the dialog cannot be shown, the exception text appears in a
    ''' system-modal MsgBox.
    ''' </summary>
    Private Sub MyMsMsg1opzioni1Riga(ByVal messaggio As String)
        My.Settings.Messaggio1Riga = messaggio
        Dim w As New Msg1opzioni1Riga
        w.Owner = Me
        Try
            w.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
        End Try
    End Sub
End Class
