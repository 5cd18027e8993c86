Imports SolbeLia.Library.Application

Namespace Global.SolbeLia.Interfaces.Application

    ''' <summary>A message published by an application, a sequencer or the message pump.</summary>
    Public Interface IFeed
        ''' <summary>
        ''' ApplicationSequencer uses Warning for a cancelled run and Info for command feeds, and
        ''' Application uses Verbose.
        ''' </summary>
        ReadOnly Property Level As TraceLevel
        ReadOnly Property Message As String
        ''' <summary>
        ''' The Feed implementation names the element after the feed's runtime type.
        ''' </summary>
        Function ToXml() As XElement
    End Interface

    Public Interface IServiceContainer
        Function GetService(Of T As Class)() As T
    End Interface

    Public Enum ApplicationHostType
        ''' <summary>
        ''' Console is the only host type defined.
        ''' </summary>
        Console
    End Enum

    Public Interface IApplicationHost
        Inherits IServiceContainer
        Sub InitializeServices()
        Sub TerminateServices()
        ReadOnly Property HostType As ApplicationHostType
        Sub Close()
        Event Closing As EventHandler
        ReadOnly Property HWnd As Integer
        Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean
        Function SetIdleCallback(callback As Action) As IDisposable
    End Interface

    ''' <summary>
    ''' A marker with no members; CallingAssemblyModeFactory looks for classes that implement it.
    ''' </summary>
    Public Interface IApplicationModeDescriptor
    End Interface

    Public Interface IUserInterfaceFactory
        Inherits IDisposable
    End Interface

    Public Interface IApplicationSequencerDescriptor
        ''' <summary>
        ''' For the descriptors built by ApplicationSequencerFactory, the key is the class name
        ''' without "Sequencer", such as "CreateJob".
        ''' </summary>
        ReadOnly Property Key As String
    End Interface

    ''' <summary>A mode: it checks its parameters, then runs its commands and publishes feeds.</summary>
    Public Interface IApplicationSequencer
        Inherits IObservable(Of IFeed), IDisposable
        ''' <summary>
        ''' Expected order of calls: GetRequiredParameters describes the parameters, Initialize
        ''' checks them, and Start runs the commands; Cancel stops the run before its next command.
        ''' </summary>
        Function GetRequiredParameters() As ApplicationSequencerParameterInfo()
        Sub Initialize(parameters As IDictionary(Of String, Object))
        Sub Start()
        Sub Cancel()
    End Interface

End Namespace

Namespace Global.SolbeLia.Interfaces.Security

    Public Class SecurityException
        Inherits Exception
    End Class

End Namespace
