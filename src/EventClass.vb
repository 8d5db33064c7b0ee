''' <summary>
''' Declares shared, parameterless events that handlers subscribe to on the class itself, plus four
''' record classes whose properties are all strings; ChiudiWinDiAttesa is the shown way to raise
''' ChiudiWinDiAttesaUpLoad.
''' </summary>
Public Class EventClass

    Public Shared Event XEvent()
    Public Shared Event YEvent()

    Public Shared Event ChiudiWinDiAttesaUpLoad()

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached; otherwise handlers run synchronously on
    ''' the caller's thread, in subscription order.
    ''' </summary>
    Shared Sub ChiudiWinDiAttesa()
        RaiseEvent ChiudiWinDiAttesaUpLoad()
    End Sub

End Class

Public Class DatiTabellaDiInvio

    Public Property IdSms As String
    Public Property TextSms As String
    Public Property Address As String
    ''' <summary>
    ''' The attempt count is stored as text, so callers must parse it before counting or comparing.
    ''' </summary>
    Public Property TentativiDiInvio As String
    Public Property TipoDiErrore As String

End Class

Public Class DatiTabellaIncomingSms

    Public Property OwnerId As String
    Public Property IdSms As String
    Public Property TextSms As String
    Public Property Address As String
    Public Property TimeArrivoSms As String

End Class

Public Class DatiTabellaAcquisti

    Public Property NumeroSmsAcquistati As String
    Public Property TypeOfPurchase As String
    Public Property TimeAcquisto As String
End Class


Public Class DatiTabellaSms

    Public Property IdSms As String
    Public Property SenderId As String
    Public Property SmsText As String
    Public Property recipient As String
    Public Property DataInvio As String

End Class
