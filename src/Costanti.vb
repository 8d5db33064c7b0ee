''' <summary>
''' Holds application-wide values in one class: constants fixed at compile time, and Shared fields
''' that any code can read or reassign at run time. Shared members belong to the class rather than
''' to an instance, so every reader sees a single copy, and a change made in one place is visible
''' everywhere. The Shared lists are shared the same way, so all callers add to and read from the
''' same collections.
''' </summary>
Public Class Costanti
    Public Shared Venditore As String = "Luigi"

    ''' <summary>
    ''' Three different single-character separators; because they are Const Char values, code can
    ''' compare them directly with characters of a string or pass them to Split.
    ''' </summary>
    Public Const Separatore1 As Char = ChrW(20)
    Public Const Separatore2 As Char = ChrW(19)
    Public Const Separatore3 As Char = ChrW(18)


    Public Const AlPostoDelPiu As String = "#16dfe44eew2#"
    Public Const AlPostoDiAnd As String = "#e453679yyy6#"

    Public Const VersioneAttuale As Integer = 52
    Public Shared Piattaforma As String = "mySmsRobot"
    Public Shared contoPayPal As String = "payments@shop.example" 'PayPal

    Public Shared Help As String = "http://help.example"
    Public Shared Intestazione As String = "Esempio Soluzioni di Mario Rossi"

    Public Shared Via As String = "via Roma,1"
    Public Shared Citta As String = "Cittadina (XX)"
    Public Shared Telefono As String = "0000000000"


    ''' <summary>
    ''' Unlike the lists declared with New below, this one starts as Nothing, so code must assign a
    ''' list to it before adding items; the same holds for listContattiCancellati.
    ''' </summary>
    Public Shared datiRubrica As List(Of DatiGruppi)
    ''' <summary>
    ''' These flags hold the text "SI" rather than a Boolean, so code that tests them compares
    ''' strings.
    ''' </summary>
    Public Shared TuaSimIsEnabled As String = "SI"
    Public Shared GoldIsEnabled As String = "SI"
    Public Shared GoldPersonIsEnabled As String = "SI"
    Public Shared MittentePersonIsEnabled As String = "SI"

    Public Shared SoloPerCertificazioneNumeroCellulare As String = ""
    Public Shared SoloPerCertificazioneUserName As String = ""

    Public Const Num_MAX_GruppiDiContatti As Integer = 100

    Public Const Num_MAX_Contatti As Integer = 100000

    Public Const LargImmGruppo As Integer = 120
    Public Const LargImmGruppoPiccola As Integer = 100
    Public Const AltImmGruppoPiccola As Integer = 100

    Public Const MaxElementiInListView As Integer = 100000

    Public Shared arrDatiSmsBlocked As New List(Of DatiSmsBlocked)
    Public Shared arrDatiAcquisti As New List(Of DatiAcquisti)

    Public Shared arrSmsInviatiDaTutti As New List(Of DatiSms)

    ''' <summary>
    ''' Upper- and lower-case English letters, digits, hyphen and dot; checking a value against this
    ''' string means testing each of its characters for membership.
    ''' </summary>
    Public Const charactersAllowed As String = _
        "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & _
        "abcdefghijklmnopqrstuvwxyz" & _
        "1234567890" & _
        "-."
    Public Const IntervalloAggiornamentoStatoInvii As Integer = 30000

    Public Shared LunghezzaTesto As Integer = 1
    Public Shared listContattiCancellati As List(Of String)

    Public Const MyServer As String = "https://server.example/TuaSimIta/ControlPanelConBorsellino/"
    Public Const NumSmsPacchettoPOST As Integer = 300
End Class
