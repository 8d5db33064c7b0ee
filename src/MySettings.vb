Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Without "Remember me" (Checked False) the password is kept for this session only: whichever
        ''' window calls Save, it is written blank and then given back to the session.
        ''' </summary>
        Public Overrides Sub Save()
            Dim PasswordDiSessione As String = Password
            If Not Checked Then Password = ""
            MyBase.Save()
            Password = PasswordDiSessione
        End Sub
    End Class
End Namespace
