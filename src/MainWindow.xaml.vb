Public Class MyRoutines

    Public Shared Function CtrFormatoPhoneNumber(ByVal PhoneAddress As String) As String

        PhoneAddress = PhoneAddress.Replace("-", "")
        PhoneAddress = PhoneAddress.Replace(".", "")
        PhoneAddress = PhoneAddress.Replace(" ", "")
        PhoneAddress = PhoneAddress.Replace("/", "")

        ' "+39 333 1234567" and "0039 333 1234567" both become "00393331234567".
        PhoneAddress = PhoneAddress.Replace("+", "00")

        'ctr lunghezza massima pari a 16 caratteri . vedi: +1(XXX) XXX-XXX-XXX
        If PhoneAddress.Length > 16 Or PhoneAddress.Length < 9 Then Return ""

        ' Accepted lengths are 9, 10 and 12 to 16, and 9 or 10 digits need no prefix.
        If PhoneAddress.Length = 11 Then
            Return ""
        End If

        ' Longer numbers need "00". With 12 characters the next digit must be "1", and above 12 it
        ' must not be "0".
        If PhoneAddress.Length > 10 Then
            If Left(PhoneAddress, 2) <> "00" Then Return ""

            'ctr se internazionale USA
            If PhoneAddress.Length = 12 Then
                If Mid(PhoneAddress, 3, 1) <> "1" Then Return ""
            End If
            If PhoneAddress.Length > 12 Then
                If Mid(PhoneAddress, 3, 1) = "0" Then Return ""
            End If
        End If

        Dim ctr As Boolean = CheckForNumericCharacters(PhoneAddress)
        If Not ctr Then
            Return ""
        Else
            Return PhoneAddress
        End If

    End Function

    ''' <summary>
    ''' An empty string makes StringToCheck(0) throw, which is caught as False. Char.IsNumber also
    ''' accepts non-ASCII numerals.
    ''' </summary>
    Private Shared Function CheckForNumericCharacters(ByVal StringToCheck As String)
        'verifico solo i caratteri numerici
        Try
            If StringToCheck(0) = "+" Then
                For i = 1 To StringToCheck.Length - 1
                    If Char.IsNumber(StringToCheck(i)) Then
                    Else
                        Return False
                    End If
                Next
            Else
                For i = 0 To StringToCheck.Length - 1
                    If Char.IsNumber(StringToCheck(i)) Then
                    Else
                        Return False
                    End If
                Next

            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class
