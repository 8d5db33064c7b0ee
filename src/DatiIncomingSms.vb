Imports System.Xml.XPath
''' <summary>
''' Plain data holders with public String fields and no logic. Numeric values such as counts, prices
''' or timestamps are kept as text, unparsed and unvalidated.
''' </summary>
Public Class DatiIncomingSms
        Public IdSms As String
        Public TextSms As String
        Public Address As String
        Public TimeArrivoSms As String
        Public OwnerId As String
    End Class
    ''' <summary>
    ''' Amount and time of a purchase, both stored as text.
    ''' </summary>
    Public Class DatiAcquisti
        Public EuroDiRicarica As String
        Public TimeAcquisto As String
    End Class
    ''' <summary>
    ''' Same five values as DatiTabellaClienti, but as fields instead of properties.
    ''' </summary>
    Public Class DatiClienti
        Public CustomerId As String
        Public UserName As String
        Public Email As String
        Public Phone As String
        Public SmsAvailable As String
    End Class
    ''' <summary>
    ''' TentativiDiInvio holds an attempt count as a string, so any arithmetic needs an explicit
    ''' conversion first.
    ''' </summary>
    Public Class DatiSmsBlocked
        Public IdSms As String
        Public TextSms As String
        Public Address As String
        Public TentativiDiInvio As String
        Public TipoDiErrore As String

    End Class
    Public Class DatiSms
        Public SenderId As String
        Public SmsText As String
        Public recipient As String
        Public DataInvio As String
        Public IdSms As String

    End Class
    ''' <summary>
    ''' Keeps both the send time and the delivery-report time, so the two events can be compared
    ''' after converting the strings to dates.
    ''' </summary>
    Public Class DatiDeliveryReport
        Public PhoneDestinatario As String
        Public IdSms As String
        Public TestoSms As String
        Public RisultatoInvio As String
        Public TipoDiErrore As String
        Public DataInvio As String
        Public DataConsegnaReport As String

    End Class
    ''' <summary>
    ''' Unlike the classes above, these values are exposed as properties. WPF data binding resolves
    ''' properties, not fields, so instances can be bound by path.
    ''' </summary>
    Public Class DatiPrezzi
        Public Property Tipo() As String
            Get
                Return _Tipo
            End Get
            Set(ByVal value As String)
                _Tipo = value
            End Set
        End Property
        ''' <summary>
        ''' Backing field for Tipo; the property adds no checks.
        ''' </summary>
        Private _Tipo As String
        Public Property Prezzo() As String
            Get
                Return _Prezzo
            End Get
            Set(ByVal value As String)
                _Prezzo = value
            End Set
        End Property
        Private _Prezzo As String
    End Class
    ''' <summary>
    ''' Property-based mirror of DatiClienti. The getters and setters only pass values through, with
    ''' no validation or change notification.
    ''' </summary>
    Public Class DatiTabellaClienti
        Public Property CustomerId() As String
            Get
                Return _CustomerId
            End Get
            Set(ByVal value As String)
                _CustomerId = value
            End Set
        End Property
        Private _CustomerId As String

        Public Property UserName() As String
            Get
                Return _UserName
            End Get
            Set(ByVal value As String)
                _UserName = value
            End Set
        End Property
        Private _UserName As String

        Public Property Email() As String
            Get
                Return _Email
            End Get
            Set(ByVal value As String)
                _Email = value
            End Set
        End Property
        Private _Email As String

        Public Property Phone() As String
            Get
                Return _Phone
            End Get
            Set(ByVal value As String)
                _Phone = value
            End Set
        End Property
        Private _Phone As String

        Public Property SmsAvailable() As String
            Get
                Return _SmsAvailable
            End Get
            Set(ByVal value As String)
                _SmsAvailable = value
            End Set
        End Property
        Private _SmsAvailable As String


    End Class
