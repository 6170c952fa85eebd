''' <summary>
''' The names under which settings, licence answers and prescriptions are kept per computer and user.
''' </summary>
Module mod_NetWork

    Public Function ComputerName() As String
        Return Environment.MachineName
    End Function

    Public Function NetworkUserID() As String
        Return Environment.UserName
    End Function

End Module
