Imports Xunit

Public Class RubricaEInvioTests

    <Fact>
    Public Sub LeggiRubrica_DueGruppiDiCuiUnoVuoto()
        ' Fields are split on Chr(20), and a contact's group, name and phone on Chr(19); the first
        ' two fields do not become groups, "Lavoro" is a group with no contact, and the trailing
        ' separator leaves an empty last field.
        Dim risposta As String = "x" & Chr(20) & "ok" & Chr(20) &
            "Amici" & Chr(19) & "Mario" & Chr(19) & "3331234567" & Chr(20) &
            "Lavoro" & Chr(20) & "" & Chr(20) &
            "Amici" & Chr(19) & "Anna" & Chr(19) & "+39 333 7654321" & Chr(20)
        Dim rubrica As List(Of DatiGruppi) = MyRoutines.LeggiRubrica(Split(risposta, Chr(20)))

        ' Groups keep the order of first appearance, and the second "Amici" entry adds to the
        ' existing group instead of making a new one.
        Assert.Equal({"Amici", "Lavoro"}, rubrica.Select(Function(g) g.NomeGruppo))
        Assert.Equal({"Mario", "Anna"}, rubrica(0).ElencoContatti.Select(Function(c) c.Nominativo))
        ' Phone numbers are stored as written, without the normalisation CtrFormatoPhoneNumber
        ' applies.
        Assert.Equal({"3331234567", "+39 333 7654321"}, rubrica(0).ElencoContatti.Select(Function(c) c.PhoneNumber))
        Assert.Empty(rubrica(1).ElencoContatti)
    End Sub

    <Fact>
    Public Sub PacchettiInvioSms_DueDestinatariConInvioPosticipato()
        Dim pacchetti = MyRoutines.PacchettiInvioSms("mario.rossi", "p&w d", "Ciao a tutti!", "ContrattoGold", "2027,3,7,9,5",
                                                     New List(Of String) From {"3331234567", "+39 333 7654321"})
        ' Two recipients fit in one packet; every value is percent-encoded (& as %26, space %20,
        ' comma %2C, plus %2B) and recipients are numbered from 0.
        Assert.Equal({"UserName_DorveNix=mario.rossi&Password_DorveNix=p%26w%20d&TestoSms=Ciao%20a%20tutti%21" &
                      "&TipoDiContratto=ContrattoGold&OrarioDiInvio=2027%2C3%2C7%2C9%2C5&NumDestinatari_DorveNix=2" &
                      "&Destinatario_0=3331234567&Destinatario_1=%2B39%20333%207654321"}, pacchetti)
    End Sub

    <Fact>
    Public Sub PacchettiInvioSms_DivideIDestinatariInPacchetti()
        Dim destinatari = Enumerable.Range(1, Costanti.NumSmsPacchettoPOST + 1).Select(Function(n) n.ToString).ToList
        Dim pacchetti = MyRoutines.PacchettiInvioSms("u", "p", "t", "ContrattoTuaSim", "", destinatari)

        Assert.Equal(2, pacchetti.Count)
        Assert.Contains("&NumDestinatari_DorveNix=" & Costanti.NumSmsPacchettoPOST.ToString & "&", pacchetti(0))
        Assert.EndsWith("&Destinatario_" & (Costanti.NumSmsPacchettoPOST - 1).ToString & "=" & Costanti.NumSmsPacchettoPOST.ToString, pacchetti(0))
        ' The second packet repeats the header fields, an empty send time gives a bare
        ' "OrarioDiInvio=", and recipient numbering restarts at 0.
        Assert.EndsWith("&OrarioDiInvio=&NumDestinatari_DorveNix=1&Destinatario_0=" & (Costanti.NumSmsPacchettoPOST + 1).ToString, pacchetti(1))
    End Sub

End Class
