Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library.Application

''' <summary>
''' Drives ApplicationSequencer through a minimal subclass and checks parameter conversion and
''' cancellation.
''' </summary>
Public Class ApplicationSequencerTests

    ''' <summary>A sequencer of Steps commands; the second one cancels the run.</summary>
    Private Class StepsSequencer
        Inherits ApplicationSequencer

        Public Sub New()
            ' The base class only stores the application, so Nothing is enough here.
            MyBase.New(Nothing)
        End Sub

        Public Overrides Function GetRequiredParameters() As ApplicationSequencerParameterInfo()
            ' A mandatory Integer, so a String value must convert or be refused.
            Return {New ApplicationSequencerParameterInfo("Steps", GetType(Integer), "", "", True)}
        End Function

        Protected Overrides Function CreateCommands() As IEnumerable(Of SequencerCommand)
            ' Parameter returns the converted Integer 3, giving Step 1 to Step 3; Step 2's action
            ' cancels, which takes effect before Step 3.
            Return Enumerable.Range(1, Parameter("Steps")).Select(
                Function(i) New SequencerCommand($"Step {i}", Sub() If i = 2 Then Cancel()))
        End Function
    End Class

    <Fact>
    Public Sub StringThatDoesNotConvertIsRefused()
        Dim parameters As New Dictionary(Of String, Object) From {{"Steps", "three"}}
        ' "three" makes ChangeType throw, so checking ends in InvalidParameterTypeException.
        Assert.Throws(Of InvalidParameterTypeException)(Sub() Call New StepsSequencer().Initialize(parameters))
    End Sub

    <Fact>
    Public Sub CancelStopsBeforeTheNextCommand()
        Dim sequencer As New StepsSequencer
        ' The String "3" converts to the Integer 3.
        sequencer.Initialize(New Dictionary(Of String, Object) From {{"Steps", "3"}})
        Dim feeds As New List(Of IFeed)
        Dim done As New Threading.ManualResetEventSlim
        ' Subscribing before Start catches every feed, and completion sets done; the list is
        ' filled on the run thread and read only after the wait.
        sequencer.Subscribe(Sub(feed) feeds.Add(feed), Sub() done.Set())
        sequencer.Start()
        ' Waits up to ten seconds for completion.
        Assert.True(done.Wait(10000))
        Assert.Equal(3, feeds.OfType(Of CommandCreatedFeed).Count)
        ' Steps 1 and 2 both run, since the cancel in Step 2 is checked only before Step 3.
        Assert.Equal(2, feeds.OfType(Of CommandExecutedFeed).Count)
        Assert.Equal("Cancelled before: Step 3", feeds.Last.Message)
        Assert.Equal(TraceLevel.Warning, feeds.Last.Level)
    End Sub

End Class
