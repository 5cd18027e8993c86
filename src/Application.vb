Imports System.Reactive.Subjects
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Library

    ''' <summary>An error whose message alone is shown to the user.</summary>
    Public Class UserFriendlyException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace

Namespace Global.SolbeLia.Library.Application

    ''' <summary>
    ''' An application run by a host. Each step publishes a Verbose feed; calling a step twice does
    ''' no harm.
    ''' </summary>
    Public MustInherit Class Application
        Implements IObservable(Of IFeed)

        ''' <summary>
        ''' Feeds go only to observers already subscribed, so a host must subscribe before calling
        ''' the step methods or it misses their feeds; nothing in this class completes or faults the
        ''' subject.
        ''' </summary>
        Private ReadOnly _feeds As New Subject(Of IFeed)

        Public ReadOnly Property Host As IApplicationHost

        Public Sub New(host As IApplicationHost)
            Me.Host = host
        End Sub

        ''' <summary>
        ''' Each step only publishes a feed, so this class does not enforce the order in which the
        ''' host calls the steps; calling one twice publishes the same feed twice.
        ''' </summary>
        Public Sub InitializeServices()
            Publish("services initialized")
        End Sub

        Public Sub InitializeApplication()
            Publish("application initialized")
        End Sub

        Public Sub TerminateApplication()
            Publish("application terminated")
        End Sub

        Public Sub TerminateServices()
            Publish("services terminated")
        End Sub

        Private Sub Publish(what As String)
            ' GetType gives the runtime type, so for an AutomateWorksApplication
            ' InitializeServices publishes a Verbose feed "AutomateWorksApplication: services
            ' initialized.".
            _feeds.OnNext(New Feed(TraceLevel.Verbose, $"{Me.GetType.Name}: {what}."))
        End Sub

        Public Function Subscribe(observer As IObserver(Of IFeed)) As IDisposable Implements IObservable(Of IFeed).Subscribe
            Return _feeds.Subscribe(observer)
        End Function
    End Class

    ''' <summary>Gives the application to whoever asks for a type that it is.</summary>
    Public Class Services
        Implements IDisposable

        ''' <summary>
        ''' Not ReadOnly, because Dispose clears it.
        ''' </summary>
        Private _application As Application

        Public Sub New(application As Application)
            _application = application
        End Sub

        ''' <summary>
        ''' TryCast returns Nothing when the application is not a T, and after Dispose for every T;
        ''' for example GetService(Of Application) returns the application and GetService(Of String)
        ''' returns Nothing.
        ''' </summary>
        Public Function GetService(Of T As Class)() As T
            Return TryCast(_application, T)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _application = Nothing
        End Sub
    End Class

    Public MustInherit Class ModeFactory
        Protected ReadOnly Application As Application

        Public Sub New(application As Application)
            Me.Application = application
        End Sub

        Public MustOverride Sub Initialize(name As String)
    End Class

    ''' <summary>Finds the mode descriptors of the assembly that calls Initialize.</summary>
    Public Class CallingAssemblyModeFactory
        Inherits ModeFactory

        ''' <summary>
        ''' Nothing until Initialize has run.
        ''' </summary>
        Private _modes As Type()

        Public Sub New(application As Application)
            MyBase.New(application)
        End Sub

        ''' <summary>
        ''' GetCallingAssembly reports the assembly of the method that called this one; NoInlining
        ''' keeps this method from being inlined into its caller, which would make the caller's own
        ''' caller the one reported.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Overrides Sub Initialize(name As String)
            ' IsClass keeps out interfaces, including IApplicationModeDescriptor itself, but
            ' abstract classes that implement it are kept.
            _modes = Reflection.Assembly.GetCallingAssembly.GetTypes.Where(
                Function(t) t.IsClass AndAlso GetType(IApplicationModeDescriptor).IsAssignableFrom(t)).ToArray
        End Sub
    End Class

    ''' <summary>
    ''' Finds the sequencers of the application's assembly. A sequencer's key is its class name
    ''' without the suffix "Sequencer".
    ''' </summary>
    Public Class ApplicationSequencerFactory
        Private Const Suffix As String = "Sequencer"
        Private ReadOnly _application As Application
        Private _sequencers As SortedDictionary(Of String, Type)

        Public Sub New(application As Application)
            _application = application
        End Sub

        Public Sub Initialize()
            ' Built anew on each call, so calling Initialize again rescans the assembly, and the
            ' keys are sorted by ordinal comparison.
            _sequencers = New SortedDictionary(Of String, Type)(StringComparer.Ordinal)
            For Each type In _application.GetType.Assembly.GetTypes
                ' IsAbstract is also true for interfaces, so the interface itself and abstract
                ' bases are skipped and only concrete sequencer classes are kept.
                If type.IsAbstract OrElse Not GetType(IApplicationSequencer).IsAssignableFrom(type) Then Continue For
                Dim key = type.Name
                ' The suffix test is case-sensitive: CreateJobSequencer gets the key "CreateJob",
                ' and a class named just Sequencer gets an empty key.
                If key.EndsWith(Suffix) Then key = key.Substring(0, key.Length - Suffix.Length)
                ' Add throws ArgumentException on a duplicate key, such as two sequencer classes
                ' of the same name in different namespaces.
                _sequencers.Add(key, type)
            Next
        End Sub

        Public Function GetAvailableSequencers() As IApplicationSequencerDescriptor()
            ' Needs Initialize to have run first; the descriptors come in the sorted key order.
            Return _sequencers.Keys.Select(Function(key) New Descriptor With {.Key = key}).ToArray
        End Function

        Public Function CreateSequencer(key As String) As IApplicationSequencer
            ' The key must match exactly, since the dictionary compares ordinally, or the indexer
            ' throws KeyNotFoundException; the sequencer class needs a public constructor that
            ' takes the application.
            Return Activator.CreateInstance(_sequencers(key), _application)
        End Function

        Private Class Descriptor
            Implements IApplicationSequencerDescriptor
            Public Property Key As String Implements IApplicationSequencerDescriptor.Key
        End Class
    End Class

    Public Class Feed
        Implements IFeed

        Public Sub New(level As TraceLevel, message As String)
            Me.Level = level
            Me.Message = message
        End Sub

        Public ReadOnly Property Level As TraceLevel Implements IFeed.Level
        Public ReadOnly Property Message As String Implements IFeed.Message

        ''' <summary>An element named after the feed's type, holding Level and Message.</summary>
        Public Function ToXml() As XElement Implements IFeed.ToXml
            ' A CommandExecutedFeed at Info yields an element named CommandExecutedFeed whose
            ' children are Level holding "Info" and Message holding the text.
            Return New XElement(Me.GetType.Name, New XElement("Level", Level), New XElement("Message", Message))
        End Function
    End Class

    ''' <summary>
    ''' Observers tell created from executed commands by type, as the tests do with OfType.
    ''' </summary>
    Public Class CommandCreatedFeed
        Inherits Feed

        Public Sub New(message As String)
            MyBase.New(TraceLevel.Info, message)
        End Sub
    End Class

    Public Class CommandExecutedFeed
        Inherits Feed

        Public Sub New(message As String)
            MyBase.New(TraceLevel.Info, message)
        End Sub
    End Class

    Public Class MandatoryParameterMissingException
        Inherits Exception

        Public Sub New(name As String)
            ' For the name "Job" the message is "Mandatory parameter -Job is missing.".
            MyBase.New($"Mandatory parameter -{name} is missing.")
        End Sub
    End Class

    Public Class InvalidParameterTypeException
        Inherits Exception

        Public Sub New(name As String, type As Type)
            ' The type's short name is used, so an Integer parameter gives "Parameter -Steps must
            ' be a Int32.".
            MyBase.New($"Parameter -{name} must be a {type.Name}.")
        End Sub
    End Class

End Namespace
