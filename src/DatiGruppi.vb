''' <summary>
''' A group name with its contact list, which starts empty, each contact holding a name and phone
''' number.
''' </summary>
Public Class ContattiDiGruppo
    Public Nominativo As String
    Public PhoneNumber As String
End Class

Public Class DatiGruppi
    Public NomeGruppo As String
    Public ElencoContatti As New List(Of ContattiDiGruppo)

End Class
