Imports SolbeLia.Library.Better

' Run redirects Console, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests drive the command-line program end to end through Run, which captures everything printed
''' to Console along with the exit code, and then check the printed text, the written job files and
''' the XML log. Each test instance works in its own temporary folder, which the constructor creates
''' and Dispose deletes with everything in it. xUnit makes a new instance for each test, so files
''' never carry over between tests. SaveJob prepares a two-parameter job file for the modes that
''' read one. One test calls CommandLineParser directly to check how it matches names and splits
''' values.
''' </summary>
Public Class CommandLineApplicationTests
    Implements IDisposable

    ''' <summary>
    ''' Expected text is joined with the platform's line ending so the asserts match on any system.
    ''' </summary>
    Private Shared ReadOnly NewLine As String = Environment.NewLine
    ''' <summary>
    ''' A random name is chosen for each instance, so tests never share files.
    ''' </summary>
    Private ReadOnly _folder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)

    Public Sub New()
        IO.Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(_folder, True)
    End Sub

    Private Function PathOf(name As String) As String
        Return IO.Path.Combine(_folder, name)
    End Function

    ''' <summary>Runs the program as Main does; gives its exit code and what it printed.</summary>
    Private Shared Function Run(ParamArray arguments As String()) As (Code As ExitCode, Output As String)
        ' The original writer is kept so Finally can restore it even if Run throws; otherwise
        ' later output would keep going into this test's writer.
        Dim original = Console.Out
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        Try
            Dim code = New CommandLineApplication().Run(arguments)
            Return (code, output.ToString)
        Finally
            Console.SetOut(original)
        End Try
    End Function

    ''' <summary>
    ''' The file name is fixed, so a second call overwrites the same job.xml.
    ''' </summary>
    Private Function SaveJob() As String
        Dim saved As New Job
        saved.Parameters("Number") = "12345"
        saved.Parameters("Description") = "Flange"
        saved.Save(PathOf("job.xml"))
        Return PathOf("job.xml")
    End Function

    <Fact>
    Public Sub WithoutModePrintsUsageAndModes()
        Dim output = Run().Output
        Assert.Contains("Mode key was not specified.", output)
        Assert.Contains("-Parameters (parameters)" & NewLine, output)
        Assert.Contains($"Available modes:{NewLine}CreateJob{NewLine}PrintJob{NewLine}RunConfigurator{NewLine}", output)
    End Sub

    <Fact>
    Public Sub TraceLevelSetsWhatIsShown()
        Assert.Contains("AutomateWorksApplication: services initialized.", Run("-TraceLevel", "verbose").Output)
        ' Without -TraceLevel the startup message is hidden.
        Assert.DoesNotContain("services initialized", Run().Output)
        ' The short name -t is accepted, but an unknown level yields a Warning exit code and a
        ' message.
        Dim invalid = Run("-t", "Loud")
        Assert.Equal(ExitCode.Warning, invalid.Code)
        Assert.Contains("Invalid value 'Loud' for TraceLevel parameter.", invalid.Output)
    End Sub

    <Fact>
    Public Sub ParserMatchesNamesIgnoringCaseAndKeepsUnknownOptions()
        Dim parser As New CommandLineParser
        parser.Commands.Add(New StringCommand("m", "Mode", GetType(String), "", ""))
        parser.Commands.Add(New StringCommand("w", "Wait", GetType(Boolean), "", ""))
        parser.Commands.Add(New DictionaryCommand("parameters", ":"c, ";"c))
        ' -M and -WAIT match declared names regardless of case. -Job and -Flag were never declared
        ' yet still appear in the result: -Flag has no value and reads as True, while -Job keeps
        ' the string that follows it.
        parser.Parse({"-M", "PrintJob", "-WAIT", "-Job", "a.xml", "-Flag", "-Parameters", "A:1;B:2"})
        Assert.Equal("PrintJob", parser.Result("mode").Value)
        Assert.Equal(True, parser.Result("Wait").TypedValue)
        Assert.Equal("a.xml", parser.Result("Job").TypedValue)
        Assert.Equal(True, parser.Result("Flag").TypedValue)
        Dim parameters As Dictionary(Of String, String) = parser.Result("parameters").TypedValue
        Assert.Equal({"1", "2"}, {parameters("A"), parameters("B")})
    End Sub

    <Fact>
    Public Sub CreateJobWritesTheJobFile()
        Dim result = Run("-Mode", "CreateJob", "-Job", PathOf("new.xml"), "-ParameterSeparator", ";", "-ParameterValueSeparator", ":", "-Parameters", "Number:12345;Description:Flange")
        Assert.Equal(ExitCode.Success, result.Code)
        Assert.Contains("CreateJobSequencer: completed.", result.Output)
        Dim written = Job.Load(PathOf("new.xml"))
        Assert.Equal({"12345", "Flange"}, {written.Parameters("Number"), written.Parameters("Description")})
        ' Only the value separator is given here. The test expects "Number:1|Description:X" to
        ' split at "|", giving Description = X.
        Run("-Mode", "CreateJob", "-Job", PathOf("new.xml"), "-ParameterValueSeparator", ":", "-Parameters", "Number:1|Description:X")
        Assert.Equal("X", Job.Load(PathOf("new.xml")).Parameters("Description"))
    End Sub

    <Fact>
    Public Sub RunConfiguratorChangesTheJobFile()
        ' Pairs use "=" and "|" with no separators given. Number is absent from -Parameters and
        ' must keep 12345, so existing parameters are kept alongside the new ones.
        Dim result = Run("-Mode", "RunConfigurator", "-Job", SaveJob(), "-Parameters", "Description=Flange 2|Material=Steel")
        Assert.Equal(ExitCode.Success, result.Code)
        Dim written = Job.Load(PathOf("job.xml"))
        Assert.Equal({"12345", "Flange 2", "Steel"}, {written.Parameters("Number"), written.Parameters("Description"), written.Parameters("Material")})
    End Sub

    <Fact>
    Public Sub PrintJobPrintsEachParameter()
        ' The lowercase "printjob" checks that mode lookup ignores case.
        Dim output = Run("-Mode", "printjob", "-Job", SaveJob()).Output
        Assert.Contains("Number = 12345" & NewLine, output)
        Assert.Contains("Description = Flange" & NewLine, output)
    End Sub

    <Fact>
    Public Sub ModeHelpListsParametersAndStartsNothing()
        Dim output = Run("-Mode", "CreateJob", "-?").Output
        Assert.Contains($"Mandatory parameters:{NewLine}-Job (String)", output)
        ' Dictionary`2 is the runtime type name of a generic Dictionary with two type arguments.
        Assert.Contains("-Parameters (Dictionary`2)", output)
        Assert.DoesNotContain("Press Esc to abort...", output)
    End Sub

    <Fact>
    Public Sub ParameterChecksStopTheRun()
        Dim missing = Run("-Mode", "PrintJob").Output
        Assert.Contains("Mandatory parameter -Job is missing.", missing)
        Assert.Contains("Mandatory parameters:", missing)
        Assert.Contains("Parameter -Job must be a String.", Run("-Mode", "PrintJob", "-Job").Output)
        Dim unknown = Run("-Mode", "Copy").Output
        Assert.Contains("Application sequencer with key Copy not found.", unknown)
        Assert.Contains("Available modes:", unknown)
        ' Neither failed check may reach the prompt that starts a mode's work.
        Assert.DoesNotContain("Press Esc to abort...", missing & unknown)
    End Sub

    <Fact>
    Public Sub LogHoldsTheErrorAndAFailedSaveIsAnError()
        ' The job file does not exist, so the log must record a UserFriendlyException with its
        ' message and stack trace.
        Run("-Mode", "PrintJob", "-Job", PathOf("missing.xml"), "-Log", PathOf("log.xml"))
        Dim element = XDocument.Load(PathOf("log.xml")).Root.Element("UserFriendlyException")
        Assert.Contains("missing.xml", element.Element("Message").Value)
        Assert.NotNull(element.Element("StackTrace"))
        Run("-Mode", "PrintJob", "-Job", SaveJob(), "-Log", PathOf("log.xml"))
        ' After the successful run, the test expects exactly two CommandExecutedFeed elements in
        ' the log.
        Assert.Equal(2, XDocument.Load(PathOf("log.xml")).Root.Elements("CommandExecutedFeed").Count)
        ' The folder "no" does not exist, so saving the log fails and the exit code becomes Error
        ' even though printing succeeded.
        Dim failed = Run("-Mode", "PrintJob", "-Job", SaveJob(), "-Log", PathOf("no/log.xml"))
        Assert.Equal(ExitCode.Error, failed.Code)
        Assert.Contains("Failed to save log file:", failed.Output)
    End Sub

    <Fact>
    Public Sub KillExcelProcessesKillsBackgroundExcel()
        ' A copy of sleep named EXCEL gives the process that name; this needs a Unix system with
        ' /bin/sleep.
        IO.File.Copy("/bin/sleep", PathOf("EXCEL"))
        Dim excel = Process.Start(New ProcessStartInfo(PathOf("EXCEL"), "60") With {.UseShellExecute = False})
        Dim output = Run("-KillExcelProcesses").Output
        Assert.Contains($"Killing background process EXCEL ({excel.Id}).", output)
        ' Both messages are expected, so after killing, the command finds no EXCEL process left.
        Assert.Contains("No running EXCEL processes found.", output)
        Assert.True(excel.HasExited)
    End Sub

    <Fact>
    Public Sub ShowProgressLogsTheFeeds()
        ' With -ShowProgress, the test expects the log to hold two CommandExecutedFeed elements.
        Dim result = Run("-Mode", "CreateJob", "-Job", PathOf("new.xml"), "-Parameters", "Number=12345", "-ShowProgress", "-Log", PathOf("log.xml"))
        Assert.Equal(ExitCode.Success, result.Code)
        Assert.Equal(2, XDocument.Load(PathOf("log.xml")).Root.Elements("CommandExecutedFeed").Count)
    End Sub

End Class
