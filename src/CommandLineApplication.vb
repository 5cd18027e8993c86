' Runs the program as a console host: Run declares and parses the command-line options, takes the
' general ones out of the parser result, starts a MessagePump and then polls the keyboard until
' the pump stops running. The pump's Started handler builds the application object, initializes
' services, can open a progress window and starts the sequencer for the chosen mode; whatever
' options remain in the parser result become that sequencer's parameters. Feeds from the
' application, the pump and the sequencer are filtered by trace level and reach OnNext, which
' prints them, appends them to the XML log and advances the progress window. Sequencer completion
' or a reported error shuts the pump down, the Stopped handler tears down what Started built, and
' Run saves the log and returns an exit code.
Imports System.Text
Imports SolbeLia.Library.Better
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library
Imports SolbeLia.Library.Application
Imports SolbeLia.Wpf
Imports SolbeLia.Wpf.AutomateWorks.UserInterface
Imports System.Reactive.Linq

Public Class CommandLineApplication
    Implements IApplicationHost
    Implements IObserver(Of IFeed)

    Private _application As Application
    Private _progressManager As ProgressManager
    Public ReadOnly Property Application As Application
        Get
            Return _application
        End Get
    End Property
    Public ReadOnly Property ProgressManager As ProgressManager
        Get
            Return _progressManager
        End Get
    End Property

    Private WithEvents _messagePump As MessagePump
    Public ReadOnly Property MessagePump As MessagePump
        Get
            Return _messagePump
        End Get
    End Property
    ''' <summary>
    ''' Set from -Mode in Run, then replaced in StartApplicationSequencer by the descriptor's own
    ''' spelling of the key once a case-insensitive match is found.
    ''' </summary>
    Private _modeKey As String

    Private _commandLineParser As Library.Better.CommandLineParser
    ''' <summary>
    ''' Feeds pass the Where filters only when their Level is at or below this value; with the
    ''' default Info (3), Verbose (4) feeds are dropped while Error (1) and Warning (2) pass.
    ''' </summary>
    Private _traceLevel As TraceLevel = TraceLevel.Info
    Private _waitForUserBeforeExit As Boolean
    Private _showHelp As Boolean
    ''' <summary>
    ''' Stays Nothing unless -Log is given; every write to it checks for Nothing first, and Run's
    ''' Finally block saves it to _logFileName.
    ''' </summary>
    Private _log As XDocument
    Private _logFileName As String

    Private _applicationSubscription As IDisposable
    ''' <summary>
    ''' When True, background processes are cleaned up both in Run right after parsing and again in
    ''' IApplicationHost_TerminateServices.
    ''' </summary>
    Private _killExcelProcesses As Boolean

    Private _userInterfaceFactory As IUserInterfaceFactory
    Private _modeFactory As ModeFactory
    Private _sequencerFactory As ApplicationSequencerFactory

    Private _services As Services

    ''' <summary>
    ''' The application object is created here, not in Run, so that all startup work happens after
    ''' the pump has started; startup failures are reported through OnError rather than propagating
    ''' out of this handler.
    ''' </summary>
    Private Sub _messagePump_Started(sender As Object, e As MessagePumpStartedEventArgs) Handles _messagePump.Started
        If _traceLevel = TraceLevel.Verbose Then Console.WriteLine("Initializing application...")

        ' Only "CreateJob" selects WorkerApplication; "RunConfigurator" and any other key,
        ' including Nothing, build the same application type.
        Select Case _modeKey
            Case "CreateJob"
                _application = New WorkerApplication(Me)
            Case "RunConfigurator"
                _application = New AutomateWorksApplication(Me)
            Case Else
                _application = New AutomateWorksApplication(Me)
        End Select

        ' The filter lambda reads the _traceLevel field each time a feed arrives, so it follows
        ' the value Run parsed from -TraceLevel.
        _applicationSubscription = _application.Where(Function(f As IFeed) f.Level <= _traceLevel).Subscribe(AddressOf OnNext)

        IApplicationHost_InitializeServices()
        _application.InitializeServices()
        _application.InitializeApplication()
        Try
            ' ShowProgress is never removed from the parser result in Run, which is why it can
            ' still be checked here; it therefore also reaches the sequencer's parameter
            ' dictionary.
            If _commandLineParser.Result.Contains("ShowProgress") Then
                Dim state As New ProgressState With {
                .Header = "AutomateWorks is running...",
                .IsIndeterminate = False,
                .Maximum = 0,
                .Value = 0,
                .Minimum = 0}
                _progressManager = New ProgressManager(Me._application)
                _progressManager.ProgressState = state
                _progressManager.CancelAction = AddressOf CancelApplicationSequencer
                _progressManager.ShowWindow()
            End If
            StartApplicationSequencer()
        Catch ex As Exception
            ' OnError prints the message, logs it, disposes any sequencer and shuts the pump down,
            ' so a missing mode, an unknown mode or the help request all end here.
            OnError(ex)
            e.Abort = True
        End Try
    End Sub

    ''' <summary>
    ''' Undoes the Started handler: closes the progress window, terminates the application and
    ''' services, then drops the application feed subscription.
    ''' </summary>
    Private Sub _messagePump_Stopped(sender As Object, e As EventArgs) Handles _messagePump.Stopped
        If _traceLevel = TraceLevel.Verbose Then Console.WriteLine("Terminating application...")

        If _progressManager IsNot Nothing Then
            _progressManager.CloseWindow()
            _progressManager = Nothing
        End If
        _application.TerminateApplication()
        _application.TerminateServices()
        IApplicationHost_TerminateServices()

        _applicationSubscription.Dispose()
        _applicationSubscription = Nothing
    End Sub

    ''' <summary>
    ''' Kills only processes named EXCEL that are still running and have no main window; processes
    ''' with a visible window are left alone.
    ''' </summary>
    Private Sub CleanUpExcelProcesses()
        Dim processes = Process.GetProcessesByName("EXCEL")
        If processes.Count = 0 Then Console.WriteLine("No running EXCEL processes found.")
        For Each excelProcess In processes
            If Not excelProcess.HasExited AndAlso excelProcess.MainWindowHandle = IntPtr.Zero Then
                Console.WriteLine($"Killing background process {excelProcess.ProcessName} ({excelProcess.Id}).")
                Try
                    excelProcess.Kill()
                    ' Waiting for exit means a killed process is gone before the next one is
                    ' handled or before the caller continues.
                    excelProcess.WaitForExit()
                Catch ex As System.ComponentModel.Win32Exception
                    Console.WriteLine($"Failed to kill background process: {ex.Message}.")
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Run specified command.
    ''' </summary>
    ''' <param name="arguments">Arguments to run with.</param>
    ''' <remarks>Waiting on tasks is here and synchronous. Everything else should be asynchronous.</remarks>
    Public Function Run(arguments As String()) As ExitCode
        Console.WriteLine("AutomateWorks 6 Command Line Utility")
        Console.WriteLine("(c) 2018 Example Vendor Inc.")
        Dim result As ExitCode = ExitCode.Success
        Try
            'Parse command line arguments
            _commandLineParser = New Library.Better.CommandLineParser
            'add supported commands
            '-mode <RunConfigurator|CreateJob|PrintJob> Mode to activate or Operation to run
            _commandLineParser.Commands.Add(
                New StringCommand("m", "Mode", GetType(String), "Mode to activate or Operation to run", "-Mode RunConfigurator"))
            ' TraceLevel has five names (Off, Error, Warning, Info, Verbose), which is why indices
            ' 0 to 4 can be used to build the example text below.
            Dim traceLevels As String() = [Enum].GetNames(GetType(TraceLevel))
            '-TraceLevel <Error|Information|Verbose>
            _commandLineParser.Commands.Add(
                New StringCommand("t", "TraceLevel", GetType(String), "The verbosity of output",
                                  $"-TraceLevel {traceLevels(0)}|{traceLevels(1)}|{traceLevels(2)}|{traceLevels(3)}|{traceLevels(4)}"))
            '-Log <File name>
            _commandLineParser.Commands.Add(
                New StringCommand("l", "Log", GetType(String), "Log file name", "-Log ""C:\Temp\Log.xml"""))
            '-Wait <...><Wait for user before exit>
            _commandLineParser.Commands.Add(
                New StringCommand("w", "Wait", GetType(Boolean), "Wait for user before exit", "-Wait"))
            '-ShowProgress <...><Display progress bar>
            _commandLineParser.Commands.Add(
                New StringCommand("p", "ShowProgress", GetType(Boolean), "Show progress bar", "-ShowProgress"))
            '-? <...><Display help>
            _commandLineParser.Commands.Add(
                New StringCommand("?", "Help", GetType(Boolean), "Show general or mode-specific help", "-Mode Copy -?"))
            '-KillExcelProcesses <Tells whether we should check for excel processes and kill unwanted hanging excel processes>
            _commandLineParser.Commands.Add(
                New StringCommand("kep", "KillExcelProcesses", GetType(Boolean), "Kill excel processses prior and post to running", "-KillExcelProcesses"))


            'define parameters command that contains dictionary of all mode specific parameters
            'these parameters are separated by an equals sign or other parameter value separator
            'example:
            '-Mode CreateJob -Mappings C:\Temp\Mapping.xml -Jobs "C:\Temp\Flange.pkg=C:\Temp\Flanges|C:\Temp\Parameters.xlsx=Parameters" -Model
            'Defining default parameter separators
            Dim vsep As Char = "="c
            Dim psep As Char = "|"c


            ' These two command objects are added to both parsers, so parsing with temporaryParser
            ' fills in their TypedValue before the dictionary command that depends on them is
            ' built.
            Dim parameterSeparator As New StringCommand("ps", "ParameterSeparator", GetType(String), $"Parameter separator to use in parameters argument (default is '{psep}')", "-ParameterSeparator |")
            Dim parameterValueSeparator As New StringCommand("pvs", "ParameterValueSeparator", GetType(String), $"Parameter value separator to use in parameters argument (default is '{vsep}')", "-ParameterValueSeparator =")
            _commandLineParser.Commands.Add(parameterSeparator)
            _commandLineParser.Commands.Add(parameterValueSeparator)

            'Parse parameter value separators
            Dim temporaryParser As New Library.Better.CommandLineParser
            temporaryParser.Commands.Add(parameterSeparator)
            temporaryParser.Commands.Add(parameterValueSeparator)
            ' Separators must be known before the Parameters command is created, because
            ' DictionaryCommand receives them in its constructor; the full parse after that uses
            ' the chosen separators.
            Try
                temporaryParser.Parse(arguments)
                ' Only the first character of each value is used, e.g. "-ParameterSeparator ;;"
                ' gives ';'. A separator that is not given, or given empty, keeps its default,
                ' '|' or '='.
                If Not String.IsNullOrEmpty(CStr(parameterSeparator.TypedValue)) Then psep = CStr(parameterSeparator.TypedValue)(0)
                If Not String.IsNullOrEmpty(CStr(parameterValueSeparator.TypedValue)) Then vsep = CStr(parameterValueSeparator.TypedValue)(0)
            Catch ex As Exception
                'Ignore exception since we only parse parameter value separators
            End Try

            ' With "-ParameterSeparator ;" the Parameters value "Number=12345;Description=Flange"
            ' is split on ';' into pairs and each pair is split on '=' into key and value.
            Dim parametersCommand As New Library.Better.DictionaryCommand("parameters", vsep, psep)
            parametersCommand.Name = "Parameters"
            parametersCommand.Example = $"-Parameters Number{vsep}12345{psep}Description{vsep}Flange"

            _commandLineParser.Commands.Add(parametersCommand)
            ' General options are removed from Result after they are read below, so what remains
            ' is exactly the set of mode-specific parameters handed to the sequencer.
            _commandLineParser.Parse(arguments)

            ' KillExcelProcesses is not removed from Result, so it also reaches the sequencer's
            ' parameters.
            If _commandLineParser.Result.Contains("KillExcelProcesses") Then
                _killExcelProcesses = True
                CleanUpExcelProcesses()
            End If

            If _commandLineParser.Result.Contains("TraceLevel") Then
                Try
                    Dim command = _commandLineParser.Result("TraceLevel")
                    ' Parsing ignores case and also accepts numeric text, so "verbose" and "4"
                    ' both give TraceLevel.Verbose; an unknown name throws ArgumentException,
                    ' caught below.
                    _traceLevel = [Enum].Parse(GetType(TraceLevel), command.Value, True)
                    _commandLineParser.Result.Remove(command)
                Catch ex As ArgumentException
                    ' Remove was not reached when parsing failed, so the command can still be
                    ' looked up here to quote the bad value.
                    Throw New UserFriendlyException($"Invalid value '{_commandLineParser.Result("TraceLevel").Value}' for TraceLevel parameter.")
                End Try
            End If

            If _commandLineParser.Result.Contains("Log") Then
                Dim command = _commandLineParser.Result("Log")
                'Init log
                _log = New XDocument
                _log.Add(New XElement("Log"))
                _logFileName = command.Value
                _commandLineParser.Result.Remove(command)
                ' The command is removed before this check, so an empty value ends the run through
                ' the UserFriendlyException handler with exit code Warning.
                If String.IsNullOrEmpty(_logFileName) Then
                    Throw New UserFriendlyException("Log parameter was specified, but log filename was missing.")
                End If
            End If

            If _commandLineParser.Result.Contains("Wait") Then
                Dim command = _commandLineParser.Result("Wait")
                _commandLineParser.Result.Remove(command)
                _waitForUserBeforeExit = True
            End If

            If _commandLineParser.Result.Contains("Help") Then
                Dim command = _commandLineParser.Result("Help")
                _commandLineParser.Result.Remove(command)
                _showHelp = True
            End If

            If _commandLineParser.Result.Contains("Mode") Then
                Dim command = _commandLineParser.Result("mode")
                _modeKey = command.Value
                _commandLineParser.Result.Remove(command)
            End If
            ' The subscription is made before StartUp so that feeds raised while the pump starts
            ' are already printed and logged.
            _messagePump = New MessagePump
            _messagePumpSubscription = _messagePump.Where(Function(f As IFeed) f.Level <= _traceLevel).Subscribe(AddressOf OnNext, AddressOf OnError, AddressOf MessagePumpCompleted)
            _messagePump.StartUp()


            ' Polls every 500 ms, so a stopped pump is noticed up to half a second late; Escape or
            ' Q asks the current sequencer to cancel, which does nothing while no sequencer has
            ' been started.
            While _messagePump.IsRunning
                If Console.KeyAvailable Then
                    Dim key = Console.ReadKey(True)
                    If key.Key = ConsoleKey.Escape Or key.Key = ConsoleKey.Q Then
                        Console.WriteLine("Cancelling...")
                        CancelApplicationSequencer()
                    End If
                End If
                Threading.Thread.Sleep(500)
            End While
            If _waitForUserBeforeExit Then
                Console.WriteLine("Finished, press any key to exit.")
                Console.ReadKey(True)
            End If
        Catch ex As UserFriendlyException
            Console.WriteLine(ex.Message)
            Console.WriteLine("Press any key to exit.")
            If _waitForUserBeforeExit Then Console.ReadKey(True)
            result = ExitCode.Warning
        Catch ex As Exception
            Dim errorBuilder As New StringBuilder
            errorBuilder.AppendLine("Unhandled exception occured while trying to run CustomWorks:")
            errorBuilder.AppendLine(ex.ToString)
            errorBuilder.AppendLine("Stack trace:")
            errorBuilder.AppendLine(ex.StackTrace)
            If _log IsNot Nothing Then _log.Root.Add(CreateExceptionElement(ex))
            Console.WriteLine(errorBuilder)
            If _waitForUserBeforeExit Then
                Console.WriteLine("Press any key to exit.")
                Console.ReadKey(True)
            End If
            result = ExitCode.[Error]
        Finally
            ' Runs on every path, so the log is saved after success and after failures alike; a
            ' failed save changes the result to Error even if the run had succeeded.
            If _log IsNot Nothing Then
                Try
                    _log.Save(_logFileName)
                Catch ex As Exception
                    Dim errorBuilder As New StringBuilder
                    errorBuilder.AppendLine("Failed to save log file:")
                    errorBuilder.AppendLine(ex.Message)
                    Console.WriteLine(errorBuilder)
                    If _waitForUserBeforeExit Then
                        Console.WriteLine("Press any key to exit.")
                        Console.ReadKey(True)
                    End If
                    result = ExitCode.[Error]
                End Try
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds one element per exception, named after its type, with the inner exception nested
    ''' recursively; for example an InvalidOperationException wrapping an IOException gives an
    ''' InvalidOperationException element that holds Message, StackTrace and a child IOException
    ''' element.
    ''' </summary>
    Private Function CreateExceptionElement(ex As Exception) As XElement
        Dim element As New XElement(ex.GetType.Name)
        element.Add(New XElement("Message", ex.Message))
        If Not String.IsNullOrEmpty(ex.Source) Then element.Add(New XElement("Source", ex.Source))
        element.Add(New XElement("StackTrace", ex.StackTrace))
        If ex.InnerException IsNot Nothing Then
            element.Add(CreateExceptionElement(ex.InnerException))
        End If
        Return element
    End Function

    ''' <summary>
    ''' Creates the factories and the Services container that GetService searches, all bound to the
    ''' application built in the Started handler, so _application must already exist.
    ''' </summary>
    Private Sub IApplicationHost_InitializeServices() Implements IApplicationHost.InitializeServices
        _userInterfaceFactory = New UserInterfaceFactory

        _modeFactory = New CallingAssemblyModeFactory(_application)
        _modeFactory.Initialize("CommandLineApplication")

        _sequencerFactory = New ApplicationSequencerFactory(_application)
        _sequencerFactory.Initialize()

        _services = New Services(_application)

        _application.InitializeServices()
    End Sub

    ''' <summary>
    ''' Clears the mode factory and disposes the services and the user interface factory, then
    ''' repeats the process cleanup if -KillExcelProcesses was given.
    ''' </summary>
    Private Sub IApplicationHost_TerminateServices() Implements IApplicationHost.TerminateServices
        _application.TerminateServices()

        _modeFactory = Nothing
        _services.Dispose()
        _services = Nothing
        _userInterfaceFactory.Dispose()
        _userInterfaceFactory = Nothing

        If _killExcelProcesses Then CleanUpExcelProcesses()
    End Sub

    Public ReadOnly Property HostType As ApplicationHostType Implements IApplicationHost.HostType
        Get
            Return ApplicationHostType.Console
        End Get
    End Property

    Private Sub IApplicationHost_Close() Implements IApplicationHost.Close

    End Sub

    Public Event Closing As EventHandler Implements IApplicationHost.Closing
    Private _sequencer As IApplicationSequencer = Nothing
    Private _sequencerSubscription As IDisposable = Nothing
    Private _messagePumpSubscription As IDisposable = Nothing

    ''' <summary>
    ''' Throws UserFriendlyException when no mode was given, when no sequencer key matches, or when
    ''' help was requested, each time after printing usage text; in the Started handler these end up
    ''' in OnError.
    ''' </summary>
    Public Sub StartApplicationSequencer()
        'Select command line sequence according to mode
        Dim found As Boolean = False
        If String.IsNullOrEmpty(_modeKey) Then
            OutputGeneralInstructions()
            Throw New UserFriendlyException("Mode key was not specified.")
        End If

        Dim sequencer As IApplicationSequencer

        ' Matching ignores case, so "-Mode createjob" finds a descriptor keyed "CreateJob", and
        ' the descriptor's spelling is kept for CreateSequencer.
        For Each descriptor As IApplicationSequencerDescriptor In _sequencerFactory.GetAvailableSequencers
            If descriptor.Key.Equals(_modeKey, StringComparison.InvariantCultureIgnoreCase) Then
                _modeKey = descriptor.Key
                found = True
                Exit For
            End If
        Next
        If found = False Then
            OutputGeneralInstructions()
            Throw New UserFriendlyException($"Application sequencer with key {_modeKey} not found.")
        End If

        sequencer = _sequencerFactory.CreateSequencer(_modeKey)
        If _showHelp Then
            OutputRequiredParameters(sequencer.GetRequiredParameters)
            ' An empty message is thrown so that help ends the run through the error path while
            ' printing nothing beyond the parameter list.
            Throw New UserFriendlyException(String.Empty)
        End If

        Try
            'ApplicationSequencer takes in list of parameters as IDictionary(Of String, Object)
            Dim parameters As New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase)
            For Each command In _commandLineParser.Result
                parameters.Add(command.Abbreviation, command.TypedValue)
            Next
            'sequencer checks for mandatory parameters and throws exception they are not defined or parameters are not of proper type
            sequencer.Initialize(parameters)
        Catch ex As UserFriendlyException
            Console.WriteLine(ex.Message)
            Throw
        Catch ex As Library.Application.MandatoryParameterMissingException
            Console.WriteLine(ex.Message)
            OutputRequiredParameters(sequencer.GetRequiredParameters)
            Throw New UserFriendlyException(ex.Message, ex)
        Catch ex As Library.Application.InvalidParameterTypeException
            Console.WriteLine(ex.Message)
            OutputRequiredParameters(sequencer.GetRequiredParameters)
            Throw New UserFriendlyException(ex.Message, ex)
        End Try

        _sequencer = sequencer
        ' Subscribing Me routes the sequencer's feeds, errors and completion to OnNext, OnError
        ' and OnCompleted, and OnCompleted is what shuts the pump down after a normal run.
        _sequencerSubscription = _sequencer.Where(Function(f As IFeed) f.Level <= _traceLevel).Subscribe(Me)
        Console.WriteLine("Press Esc to abort...")
        _sequencer.Start()

    End Sub

    Private Sub OutputGeneralInstructions()
        Console.WriteLine()
        Console.WriteLine("Usage:")
        ' GetFileName keeps the text after the last path separator, so a location like
        ' C:\Tools\cli.exe prints "cli.exe [General parameters] [Mode-specific parameters]".
        Console.WriteLine(IO.Path.GetFileName($"{Me.GetType.Assembly.Location} [General parameters] [Mode-specific parameters]"))
        Console.WriteLine()
        Console.WriteLine("General parameters:")
        For Each cmd In _commandLineParser.Commands
            ' The dictionary command is shown as taking "parameters" instead of the name of its
            ' value type.
            If TypeOf cmd Is Library.Better.DictionaryCommand Then
                Console.WriteLine("-{0} ({1})", cmd.Name, "parameters")
                Console.WriteLine(cmd.Description)
                Console.WriteLine($"Example: {cmd.Example}")
                Console.WriteLine()
            Else
                Console.WriteLine("-{0} ({1})", cmd.Name, cmd.Type.Name)
                Console.WriteLine(cmd.Description)
                Console.WriteLine($"Example: {cmd.Example}")
                Console.WriteLine()
            End If
        Next
        Console.WriteLine("Available modes:")
        'Output a list of available modes
        For Each sq In _sequencerFactory.GetAvailableSequencers
            Console.WriteLine(sq.Key)
        Next
        Console.WriteLine()
    End Sub

    Private Sub OutputRequiredParameters(params As ApplicationSequencerParameterInfo())
        ' Both queries are deferred, so Count and the following loop each enumerate params again;
        ' a section whose query is empty is not printed.
        Dim required = From p In params
                       Where p.Mandatory
                       Select p
        Dim [optional] = From p In params
                         Where Not p.Mandatory
                         Select p

        If required.Count > 0 Then
            Console.WriteLine()
            Console.WriteLine("Mandatory parameters:")
            For Each p In required
                Console.WriteLine($"-{p.Name} ({p.ParameterType.Name})")
                Console.WriteLine(p.Description)
                Console.WriteLine($"Example: {p.Example}")
                Console.WriteLine()
            Next
        End If

        If [optional].Count > 0 Then
            Console.WriteLine()
            Console.WriteLine("Optional parameters:")
            For Each p In [optional]
                Console.WriteLine($"-{p.Name} ({p.ParameterType.Name})")
                Console.WriteLine(p.Description)
                Console.WriteLine($"Example: {p.Example}")
                Console.WriteLine()
            Next
        End If

    End Sub
    ''' <summary>
    ''' Called from the Escape/Q keys in Run and from the progress window's cancel action; it does
    ''' nothing before a sequencer exists or after it has been released.
    ''' </summary>
    Friend Sub CancelApplicationSequencer()
        If _sequencer IsNot Nothing Then
            _sequencer.Cancel()
        End If
    End Sub

    Private Sub MessagePumpCompleted()
        _messagePumpSubscription.Dispose()
    End Sub

    ''' <summary>
    ''' Called when the sequencer's feed completes: the subscription and the sequencer are disposed
    ''' before the pump is shut down, so the Stopped handler finds no sequencer left.
    ''' </summary>
    Public Sub OnCompleted() Implements IObserver(Of IFeed).OnCompleted
        Console.WriteLine(Me._sequencer.GetType.Name & ": completed.")
        _sequencerSubscription.Dispose()
        _sequencer.Dispose()
        _sequencer = Nothing
        _messagePump.ShutDown()
    End Sub

    Public Sub OnError(ex As Exception) Implements IObserver(Of IFeed).OnError
        'Add exception to XML log (if there is one to add to)
        If ex.GetType Is GetType(UserFriendlyException) Then
            Console.WriteLine(ex.Message)
        Else
            ' When the inner exception is a security exception, only its message is shown instead
            ' of the full exception text.
            If ex.InnerException IsNot Nothing AndAlso GetType(Interfaces.Security.SecurityException).IsAssignableFrom(ex.InnerException.GetType) Then
                Console.WriteLine(ex.InnerException.Message)
            Else
                Console.WriteLine(ex.ToString & vbNewLine & ex.StackTrace)
            End If
        End If

        If _log IsNot Nothing Then _log.Root.Add(CreateExceptionElement(ex))

        ' Shares the sequencer teardown with OnCompleted but checks for Nothing first, because
        ' errors can also come from the pump or from startup, before any sequencer exists.
        If _sequencer IsNot Nothing Then
            _sequencer.Dispose()
            _sequencer = Nothing
        End If
        If _sequencerSubscription IsNot Nothing Then
            _sequencerSubscription.Dispose()
            _sequencerSubscription = Nothing
        End If
        _messagePump.ShutDown()
    End Sub

    ''' <summary>
    ''' Receives filtered feeds from the application, the pump and the sequencer; Warning is shown
    ''' in yellow, Error in red, Verbose in dark gray, other levels in the current colour, and the
    ''' colour is reset after each line.
    ''' </summary>
    Public Sub OnNext(value As IFeed) Implements IObserver(Of IFeed).OnNext
        If value Is Nothing Then Return
        Select Case value.Level
            Case TraceLevel.Warning
                Console.ForegroundColor = ConsoleColor.Yellow
            Case TraceLevel.Error
                Console.ForegroundColor = ConsoleColor.Red
            Case TraceLevel.Verbose
                Console.ForegroundColor = ConsoleColor.DarkGray
        End Select
        Console.WriteLine(value.Message)
        Console.ResetColor()
        If _log IsNot Nothing AndAlso _log.Root IsNot Nothing Then _log.Root.Add(value.ToXml)

        ' Copying the field once means the null check and the updates below use the same manager
        ' even if the Stopped handler sets the field to Nothing in the meantime.
        Dim manager = _progressManager
        ' Without a progress window the method ends here.
        If manager Is Nothing Then Return
        Dim maximum As Integer = 0, progressValue As Integer = 0
        If manager.ProgressState IsNot Nothing Then
            maximum = manager.ProgressState.Maximum
            progressValue = manager.ProgressState.Value
        End If

        ' A created command adds one step to the total and an executed command completes one; for
        ' example Maximum 3 and Value 1 become Maximum 3 and Value 2 after a CommandExecutedFeed.
        If TypeOf value Is CommandCreatedFeed Then
            maximum += 1
        ElseIf TypeOf value Is CommandExecutedFeed Then
            progressValue += 1
        End If

        Dim header As String
        If manager.ProgressState Is Nothing Then
            header = "AutomateWorks is running..."
        Else
            header = manager.ProgressState.Header
        End If
        ' A new ProgressState is assigned on every feed instead of changing the existing one;
        ' Minimum and IsIndeterminate are not set, so they keep the ProgressState defaults.
        manager.ProgressState = New ProgressState With {.Header = header, .Message = value.Message, .Maximum = maximum, .Value = progressValue}

    End Sub

    ''' <summary>
    ''' The console host has no window of its own, so 0 is returned as the handle.
    ''' </summary>
    Public ReadOnly Property HWnd As Integer Implements IApplicationHost.HWnd
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The three factories are checked first, in order, and the first one whose type fits T is
    ''' returned; anything else is looked up in _services. All of them must exist, so call this only
    ''' between InitializeServices and TerminateServices.
    ''' </summary>
    Public Function GetService(Of T As Class)() As T Implements IServiceContainer.GetService
        For Each instance As Object In {_modeFactory, _sequencerFactory, _userInterfaceFactory}
            If GetType(T).IsAssignableFrom(instance.GetType) Then Return CType(instance, T)
        Next
        Return _services.GetService(Of T)
    End Function

    ''' <summary>
    ''' The console host allows every mode descriptor.
    ''' </summary>
    Public Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean Implements IApplicationHost.CanActivateMode
        Return True
    End Function

#Region "Idle Callback"

    Public Function SetIdleCallback(callback As Action) As IDisposable Implements IApplicationHost.SetIdleCallback
        Throw New NotImplementedException
    End Function

#End Region
End Class
