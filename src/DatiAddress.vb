''' <summary>
''' Holds one address-book entry: a number, a name and an address.
''' </summary>
Public Class DatiAddress
    Private _Prog As String
    Private _Name As String
    Private _Address As String

    ''' <summary>
    ''' The backing field _Prog is a String, so each set converts the Integer to text and each get
    ''' converts it back to Integer.
    ''' </summary>
    Property Prog() As Integer
        Get
            Return (_Prog)
        End Get
        Set(ByVal value As Integer)
            _Prog = value
        End Set
    End Property

    Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            _Address = value
        End Set
    End Property

End Class
