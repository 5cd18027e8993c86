''' <summary>
''' Stand-in for the usage-reporting service, which is not to be had here: it keeps what it is
''' given until it is terminated and reports nowhere.
''' </summary>
Friend NotInheritable Class UsageProxy
    Private Shared _usage As Object()

    Public Shared Sub Initialize(ParamArray usage As Object())
        _usage = usage
    End Sub

    Public Shared Sub Terminate()
        _usage = Nothing
    End Sub
End Class
