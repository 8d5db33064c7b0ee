' Two IComparer classes order ContattiDiGruppo objects for non-generic sorts, one by Nominativo
' and one by PhoneNumber, both ignoring letter case. Each casts both arguments, so any other
' object type throws.
Imports System.Collections
Public Class mySortPerNominativo
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim ContattoX As ContattiDiGruppo = CType(x, ContattiDiGruppo)
        Dim ContattoY As ContattiDiGruppo = CType(y, ContattiDiGruppo)

        Return New CaseInsensitiveComparer().Compare(ContattoX.Nominativo, ContattoY.Nominativo)

    End Function
End Class

Public Class mySortPerCellulare
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim ContattoX As ContattiDiGruppo = CType(x, ContattiDiGruppo)
        Dim ContattoY As ContattiDiGruppo = CType(y, ContattiDiGruppo)

        Return New CaseInsensitiveComparer().Compare(ContattoX.PhoneNumber, ContattoY.PhoneNumber)

    End Function

End Class
