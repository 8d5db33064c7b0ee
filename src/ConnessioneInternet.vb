Imports System.Runtime.InteropServices
Public Class ConnessioneInternet

    <DllImport("wininet.dll", EntryPoint:="InternetGetConnectedState", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
        Public Shared Function InternetGetConnectedState(ByRef Description As Int32, ByVal ReservedValue As Int32) As Boolean
    End Function

    Public Shared Function IsInternetAvailable() As Boolean
        Dim strDescription As Int32
        ' verifica se è disponibile il collegamento internet
        IsInternetAvailable = InternetGetConnectedState(strDescription, 0&)
        ' restituisce true (connessione presente) o false
    End Function
End Class
