''' <summary>
''' Holds shared state for an emoji picker: pages of 28 emoticons laid out in 4 rows of 7, the
''' category names, the current category index, and per-category lists in DatiCategoria.
''' </summary>
Public Class Emoticon

    Public Const EmoticonPerPagina As Integer = 28 '7 per riga e 4 righe
    Public Const EmoticonPerRiga As Integer = 7
    Public Const MaxCategorie As Integer = 8

    Public Shared lst As New List(Of String)
    Public Shared Categorie As New List(Of String)
    Public Shared CategoriaCorrente As Integer = 1
    ''' <summary>
    ''' Nine names at indices 0 to 8, the last index matching MaxCategorie. CategoriaCorrente starts
    ''' at 1, which is "Sorrisi".
    ''' </summary>
    Public Shared NomeCategoria() As String = {"Recenti", "Sorrisi", "Animali", _
                                               "CiboDrink", "Activity", "Lavoro", _
                                               "Oggetti", "Simboli", "Bandiere"}
    Public Shared myDatiCategorie As New List(Of DatiCategoria)


End Class

Public Class DatiCategoria
    Public NomeCategoria As String
    Public PrimoEmojiDaMostrare As Integer = 0
    Public ElementiDiCategoria As New List(Of String)
End Class
