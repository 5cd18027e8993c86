Imports System.Reactive.Subjects
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Library.Application

    ''' <summary>
    ''' Initialize looks the name up in the dictionary the caller passes, so whether case matters
    ''' depends on that dictionary's comparer.
    ''' </summary>
    Public Class ApplicationSequencerParameterInfo
        Public Sub New(name As String, parameterType As Type, description As String, example As String, mandatory As Boolean)
            Me.Name = name
            Me.ParameterType = parameterType
            Me.Description = description
            Me.Example = example
            Me.Mandatory = mandatory
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ParameterType As Type
        Public ReadOnly Property Description As String
        Public ReadOnly Property Example As String
        Public ReadOnly Property Mandatory As Boolean
    End Class

    ''' <summary>One step of a sequencer.</summary>
    Public Class SequencerCommand
        Public Sub New(description As String, action As Action)
            Me.Description = description
            Me.Action = action
        End Sub

        Public ReadOnly Property Description As String
        ''' <summary>
        ''' Invoked on the sequencer's own run thread, not on the thread that called Start.
        ''' </summary>
        Public ReadOnly Property Action As Action
    End Class

    ''' <summary>
    ''' What all sequencers share: the parameter checks, and running the commands in order on a
    ''' thread of their own until they are done, one fails or the sequencer is cancelled.
    ''' </summary>
    Public MustInherit Class ApplicationSequencer
        Implements IApplicationSequencer

        ''' <summary>
        ''' Observers must subscribe before Start or they miss the created feeds; once the subject
        ''' is completed or faulted, later feeds are dropped.
        ''' </summary>
        Private ReadOnly _feeds As New Subject(Of IFeed)
        ''' <summary>
        ''' Case is ignored here, so Parameter("job") finds a value checked as "Job".
        ''' </summary>
        Private ReadOnly _parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private _cancelled As Boolean

        Protected ReadOnly Property Application As Application

        Public Sub New(application As Application)
            Me.Application = application
        End Sub

        Public MustOverride Function GetRequiredParameters() As ApplicationSequencerParameterInfo() Implements IApplicationSequencer.GetRequiredParameters

        ''' <summary>The commands to run, created once the parameters are checked.</summary>
        Protected MustOverride Function CreateCommands() As IEnumerable(Of SequencerCommand)

        ''' <summary>A checked parameter's value, Nothing when an optional one was not given.</summary>
        Protected Function Parameter(name As String) As Object
            ' Returns Nothing for a name not checked by Initialize as well as for an optional one
            ' left out.
            Dim value As Object = Nothing
            _parameters.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>
        ''' Only the parameters that GetRequiredParameters lists are read; any other entries in the
        ''' given dictionary are ignored.
        ''' </summary>
        Public Sub Initialize(parameters As IDictionary(Of String, Object)) Implements IApplicationSequencer.Initialize
            For Each info In GetRequiredParameters()
                Dim value As Object = Nothing
                If Not parameters.TryGetValue(info.Name, value) Then
                    If info.Mandatory Then Throw New MandatoryParameterMissingException(info.Name)
                    Continue For
                End If
                Dim checked As Object = Nothing
                ' A Nothing value is neither an instance nor a String, so it stays unchecked and
                ' is refused even for an optional parameter.
                If info.ParameterType.IsInstanceOfType(value) Then
                    checked = value
                ElseIf TypeOf value Is String Then
                    Try
                        ' For an Integer parameter, "3" becomes 3, while "three" makes ChangeType
                        ' throw and stays unchecked; the invariant culture keeps parsing the same
                        ' on every machine.
                        checked = Convert.ChangeType(value, info.ParameterType, Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        ' Not convertible: refused below.
                    End Try
                End If
                If checked Is Nothing Then Throw New InvalidParameterTypeException(info.Name, info.ParameterType)
                ' A second call overwrites the values it checks; entries from an earlier call for
                ' parameters not given again stay.
                _parameters(info.Name) = checked
            Next
        End Sub

        Public Sub Start() Implements IApplicationSequencer.Start
            ' A background thread does not keep the process alive, and Start returns as soon as
            ' the thread has started.
            Dim thread As New Threading.Thread(AddressOf Run) With {.IsBackground = True}
            thread.Start()
        End Sub

        Private Sub Run()
            Try
                ' CreateCommands runs on this thread, so its failures, such as a missing job file,
                ' reach observers through OnError rather than through Start; ToList makes both
                ' loops use the same commands.
                Dim commands = CreateCommands().ToList
                For Each sequencerCommand In commands
                    ' Every created feed is published before any command runs, so three commands
                    ' give three created feeds first.
                    Publish(New CommandCreatedFeed($"Created: {sequencerCommand.Description}"))
                Next
                For Each sequencerCommand In commands
                    ' The flag is checked only before each command, so a command that cancels
                    ' still gets its executed feed, and the next command gets the Warning instead.
                    If _cancelled Then
                        Publish(New Feed(TraceLevel.Warning, $"Cancelled before: {sequencerCommand.Description}"))
                        Exit For
                    End If
                    ' An exception here skips this command's executed feed and all later commands,
                    ' and goes to observers through OnError.
                    sequencerCommand.Action.Invoke()
                    Publish(New CommandExecutedFeed($"Executed: {sequencerCommand.Description}"))
                Next
                ' Completion is also published after a cancelled run.
                _feeds.OnCompleted()
            Catch ex As Exception
                _feeds.OnError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Protected so that commands in subclasses can publish their own feeds during the run.
        ''' </summary>
        Protected Sub Publish(feed As IFeed)
            _feeds.OnNext(feed)
        End Sub

        ''' <summary>Stops the run before its next command.</summary>
        Public Sub Cancel() Implements IApplicationSequencer.Cancel
            _cancelled = True
        End Sub

        ''' <summary>Stops the run and completes the observers; what it publishes later is dropped.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' May run while the run thread is still working; the feeds it publishes after this are
            ' dropped.
            _cancelled = True
            _feeds.OnCompleted()
        End Sub

        Public Function Subscribe(observer As IObserver(Of IFeed)) As IDisposable Implements IObservable(Of IFeed).Subscribe
            Return _feeds.Subscribe(observer)
        End Function
    End Class

End Namespace
