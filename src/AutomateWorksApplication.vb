Imports SolbeLia.Interfaces.Application

''' <summary>The application behind the configurator and print modes.</summary>
Public Class AutomateWorksApplication
    Inherits Library.Application.Application

    Public Sub New(host As IApplicationHost)
        MyBase.New(host)
    End Sub

    ''' <summary>Hands the tool's name and version to the usage proxy (stubs/UsageProxy).</summary>
    Public Shared Sub InitializeUsageProxy(toolName As String, version As Version, context As Object, options As Object)
        UsageProxy.Initialize(toolName, version, context, options)
    End Sub

    Public Shared Sub TerminateUsageProxy()
        UsageProxy.Terminate()
    End Sub
End Class

''' <summary>The application behind the CreateJob mode.</summary>
Public Class WorkerApplication
    Inherits Library.Application.Application

    Public Sub New(host As IApplicationHost)
        MyBase.New(host)
    End Sub
End Class
