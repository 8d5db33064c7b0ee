''' <summary>
''' One row of an SMS delivery report, with every field, dates included, held as a string.
''' </summary>
Public Class DatiTabellaDeliveryReport

    Public Property IdSms As String
    Public Property PhoneDestinatario As String
    Public Property TestoSms As String
    Public Property RisultatoInvio As String
    Public Property TipoDiErrore As String
    Public Property DataInvio As String
    Public Property DataConsegnaReport As String

End Class
