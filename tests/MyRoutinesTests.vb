Imports Xunit

Public Class MyRoutinesTests

    <Fact>
    Public Sub CtrFormatoPhoneNumber_AccettaINumeriValidi()
        ' A leading plus becomes "00" and spaces are dropped, so "+39 333 1234567" comes back as
        ' the 14 digits "00393331234567".
        Assert.Equal("00393331234567", MyRoutines.CtrFormatoPhoneNumber("+39 333 1234567"))
        ' Dashes, dots and slashes are stripped the same way as spaces.
        Assert.Equal("00393331234567", MyRoutines.CtrFormatoPhoneNumber("0039-333.123/4567"))
        ' Ten or nine digits with no prefix are returned unchanged.
        Assert.Equal("3331234567", MyRoutines.CtrFormatoPhoneNumber("333 1234567"))
        Assert.Equal("333123456", MyRoutines.CtrFormatoPhoneNumber("333123456"))
        ' Twelve digits are accepted here because they start with "001".
        Assert.Equal("001555123456", MyRoutines.CtrFormatoPhoneNumber("+1 555 123456"))
    End Sub

    <Fact>
    Public Sub CtrFormatoPhoneNumber_RifiutaINumeriNonValidi()
        ' An empty string is the rejection result; the trailing notes give each case's reason.
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("33312345678"))       ' 11 cifre
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("003933312345"))      ' 12 cifre senza "001"
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("123456789012"))      ' 12 cifre senza "00"
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("0003331234567"))     ' "00" seguito da "0"
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("333abc4567"))        ' lettere
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("33312345"))          ' troppo corto
        Assert.Equal("", MyRoutines.CtrFormatoPhoneNumber("00393331234567890")) ' troppo lungo
    End Sub

End Class
