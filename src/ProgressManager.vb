Imports System.Windows.Forms
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Wpf.AutomateWorks.UserInterface

    Public Class ProgressState
        Public Property Header As String
        Public Property Message As String
        Public Property IsIndeterminate As Boolean
        Public Property Minimum As Integer
        Public Property Maximum As Integer
        Public Property Value As Integer
    End Class

    ''' <summary>
    ''' Shows the progress window on a UI thread of its own; the window polls ProgressState.
    ''' </summary>
    Public Class ProgressManager
        Private _progressState As ProgressState
        Private _thread As Threading.Thread
        Friend Closed As Boolean

        ''' <summary>Called by the window's Cancel button.</summary>
        Public Property CancelAction As Action

        Public Sub New(application As Library.Application.Application)
            ' The window shows only the state it is handed; it needs nothing of the application.
        End Sub

        ''' <summary>Settable from any thread, before the window exists too; ignored after CloseWindow.</summary>
        Public Property ProgressState As ProgressState
            Get
                Return _progressState
            End Get
            Set(value As ProgressState)
                If Not Closed Then _progressState = value
            End Set
        End Property

        ''' <summary>Returns once the window is shown; throws what kept it from showing.</summary>
        Public Sub ShowWindow()
            Dim shown As New Threading.ManualResetEventSlim
            Dim failure As Exception = Nothing
            _thread = New Threading.Thread(
                Sub()
                    Try
                        Dim window As New ProgressWindow(Me)
                        AddHandler window.Shown, Sub() shown.Set()
                        Windows.Forms.Application.Run(window)
                    Catch ex As Exception
                        failure = ex
                        shown.Set()
                    End Try
                End Sub) With {.IsBackground = True}
            _thread.SetApartmentState(Threading.ApartmentState.STA)
            _thread.Start()
            shown.Wait()
            If failure IsNot Nothing Then Throw failure
        End Sub

        ''' <summary>Closes the window and waits for its thread to end.</summary>
        Public Sub CloseWindow()
            Closed = True
            _thread.Join()
        End Sub
    End Class

    ''' <summary>The progress window: header, message, progress bar and a Cancel button.</summary>
    Friend Class ProgressWindow
        Inherits Form

        Private ReadOnly _header As New Label With {.Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(376, 20)}
        Private ReadOnly _message As New Label With {.Location = New Drawing.Point(12, 36), .Size = New Drawing.Size(376, 20)}
        Private ReadOnly _bar As New ProgressBar With {.Location = New Drawing.Point(12, 62), .Size = New Drawing.Size(376, 22)}
        Private ReadOnly _cancel As New Button With {.Location = New Drawing.Point(313, 94), .Text = "Cancel"}
        Private ReadOnly _timer As New Timer With {.Interval = 100, .Enabled = True}

        Public Sub New(manager As ProgressManager)
            Text = "AutomateWorks"
            ClientSize = New Drawing.Size(400, 128)
            FormBorderStyle = FormBorderStyle.FixedDialog
            Controls.AddRange({_header, _message, _bar, _cancel})
            AddHandler _cancel.Click, Sub() manager.CancelAction?.Invoke()
            ' The window takes the newest state on its own thread, and closes once the manager is closed.
            AddHandler _timer.Tick, Sub()
                                        If manager.Closed Then
                                            _timer.Stop()
                                            Close()
                                        Else
                                            Display(manager.ProgressState)
                                        End If
                                    End Sub
        End Sub

        Private Sub Display(state As ProgressState)
            If state Is Nothing Then Return
            _header.Text = state.Header
            _message.Text = state.Message
            _bar.Style = If(state.IsIndeterminate, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
            _bar.Minimum = state.Minimum
            _bar.Maximum = state.Maximum
            _bar.Value = state.Value
        End Sub
    End Class

    Public Class UserInterfaceFactory
        Implements IUserInterfaceFactory

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
