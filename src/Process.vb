Module Process

    ''' <summary>
    ''' How many processes run under the given name.
    ''' </summary>
    Public Function ProcessStop(ByVal name As String) As Integer
        Return System.Diagnostics.Process.GetProcessesByName(name).Length
    End Function

End Module
