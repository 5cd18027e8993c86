Imports System.Reactive.Subjects
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Wpf

    Public Class MessagePumpStartedEventArgs
        Inherits EventArgs

        ''' <summary>Set by a Started handler to stop the pump at once.</summary>
        Public Property Abort As Boolean
    End Class

    ''' <summary>
    ''' Runs the host's work on a thread of its own: raises Started, waits for ShutDown (unless
    ''' Started aborted), raises Stopped and completes its observers. It touches no window.
    ''' </summary>
    Public Class MessagePump
        Implements IObservable(Of IFeed)

        Private ReadOnly _feeds As New Subject(Of IFeed)
        Private ReadOnly _shutDown As New Threading.ManualResetEventSlim
        Private _isRunning As Boolean

        Public Event Started As EventHandler(Of MessagePumpStartedEventArgs)
        Public Event Stopped As EventHandler

        ''' <summary>True from StartUp until Stopped has been handled and the observers completed.</summary>
        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _isRunning
            End Get
        End Property

        Public Sub StartUp()
            _isRunning = True
            Dim thread As New Threading.Thread(AddressOf Pump) With {.IsBackground = True}
            thread.Start()
        End Sub

        ''' <summary>Lets the pump stop; callable from any thread.</summary>
        Public Sub ShutDown()
            _shutDown.Set()
        End Sub

        Private Sub Pump()
            Try
                Dim e As New MessagePumpStartedEventArgs
                RaiseEvent Started(Me, e)
                If Not e.Abort Then _shutDown.Wait()
                RaiseEvent Stopped(Me, EventArgs.Empty)
                _feeds.OnCompleted()
            Catch ex As Exception
                _feeds.OnError(ex)
            Finally
                _isRunning = False
            End Try
        End Sub

        Public Function Subscribe(observer As IObserver(Of IFeed)) As IDisposable Implements IObservable(Of IFeed).Subscribe
            Return _feeds.Subscribe(observer)
        End Function
    End Class

End Namespace
