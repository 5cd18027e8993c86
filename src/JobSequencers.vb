Imports SolbeLia.Library
Imports SolbeLia.Library.Application

''' <summary>
''' A job file: named parameter values in XML, e.g.
''' &lt;Job&gt;&lt;Parameter Name="Number"&gt;12345&lt;/Parameter&gt;&lt;/Job&gt;.
''' </summary>
Public Class Job
    ''' <summary>
    ''' Uses the default comparer, so "Number" and "number" are separate parameters.
    ''' </summary>
    Public ReadOnly Property Parameters As New Dictionary(Of String, String)

    Public Shared Function Load(fileName As String) As Job
        ' A UserFriendlyException, so the user sees only this message; malformed XML makes
        ' XDocument.Load throw its own exception instead.
        If Not IO.File.Exists(fileName) Then Throw New UserFriendlyException($"Job file '{fileName}' was not found.")
        Dim job As New Job
        ' Only direct children of the root named Parameter are read, and the root's name is not
        ' checked; a repeated Name keeps the last value, and a missing Name attribute gives a
        ' Nothing key, which the dictionary refuses.
        For Each element In XDocument.Load(fileName).Root.Elements("Parameter")
            job.Parameters(element.@Name) = element.Value
        Next
        Return job
    End Function

    Public Sub Save(fileName As String)
        ' Writes a root named Job with one Parameter element per entry, in the dictionary's
        ' enumeration order.
        Dim root As New XElement("Job", From p In Parameters Select New XElement("Parameter", New XAttribute("Name", p.Key), p.Value))
        ' Replaces any file already there.
        root.Save(fileName)
    End Sub
End Class

''' <summary>What the modes that work on a job file share.</summary>
Public MustInherit Class JobSequencer
    Inherits ApplicationSequencer

    ''' <summary>
    ''' The type is a dictionary, which ChangeType cannot make from text, so Initialize accepts only
    ''' an already parsed dictionary, for example {Number: 12345, Description: Flange}, and not the
    ''' raw argument.
    ''' </summary>
    Protected Shared ReadOnly ParametersInfo As New ApplicationSequencerParameterInfo(
        "Parameters", GetType(Dictionary(Of String, String)), "The parameter values to set", "-Parameters Number=12345|Description=Flange", True)

    Protected Sub New(application As Application)
        MyBase.New(application)
    End Sub

    Protected Shared Function JobInfo(description As String) As ApplicationSequencerParameterInfo
        Return New ApplicationSequencerParameterInfo("Job", GetType(String), description, "-Job ""C:\Temp\Job.xml""", True)
    End Function

    Protected ReadOnly Property JobFileName As String
        Get
            ' Job is mandatory, so after Initialize this returns the path as given.
            Return Parameter("Job")
        End Get
    End Property

    ''' <summary>A command per -Parameters value that sets it in the job, then one that saves it.</summary>
    Protected Function ConfigureCommands(job As Job) As IEnumerable(Of SequencerCommand)
        ' Needs the mandatory Parameters value; PrintJobSequencer does not declare it and does not
        ' call this method.
        Dim values As Dictionary(Of String, String) = Parameter("Parameters")
        ' The values are set only when each command runs; "Number=12345|Description=Flange" gives
        ' "Set Number = 12345", "Set Description = Flange" and then the save command.
        Dim commands = values.Select(Function(p) New SequencerCommand($"Set {p.Key} = {p.Value}", Sub() job.Parameters(p.Key) = p.Value)).ToList
        ' The save comes last, so a run cancelled or failing before it leaves the file on disk
        ' unchanged.
        commands.Add(New SequencerCommand($"Save {JobFileName}", Sub() job.Save(JobFileName)))
        Return commands
    End Function
End Class

''' <summary>Writes a new job file with the -Parameters values.</summary>
Public Class CreateJobSequencer
    Inherits JobSequencer

    Public Sub New(application As Application)
        MyBase.New(application)
    End Sub

    Public Overrides Function GetRequiredParameters() As ApplicationSequencerParameterInfo()
        Return {JobInfo("The job file to write"), ParametersInfo}
    End Function

    Protected Overrides Function CreateCommands() As IEnumerable(Of SequencerCommand)
        ' A new Job, so the file written holds only the given values.
        Return ConfigureCommands(New Job)
    End Function
End Class

''' <summary>Sets the -Parameters values in an existing job file.</summary>
Public Class RunConfiguratorSequencer
    Inherits JobSequencer

    Public Sub New(application As Application)
        MyBase.New(application)
    End Sub

    Public Overrides Function GetRequiredParameters() As ApplicationSequencerParameterInfo()
        Return {JobInfo("The job file to configure"), ParametersInfo}
    End Function

    Protected Overrides Function CreateCommands() As IEnumerable(Of SequencerCommand)
        ' The file is loaded on the run thread, so a missing file reaches observers as OnError
        ' with the user-friendly message.
        Return ConfigureCommands(Job.Load(JobFileName))
    End Function
End Class

''' <summary>Prints each parameter of a job file as "Name = value".</summary>
Public Class PrintJobSequencer
    Inherits JobSequencer

    Public Sub New(application As Application)
        MyBase.New(application)
    End Sub

    Public Overrides Function GetRequiredParameters() As ApplicationSequencerParameterInfo()
        Return {JobInfo("The job file to print")}
    End Function

    Protected Overrides Function CreateCommands() As IEnumerable(Of SequencerCommand)
        ' Run turns this into a list, so the file is loaded once; a job with no parameters gives
        ' no commands, and the run just completes.
        Return Job.Load(JobFileName).Parameters.Select(
            Function(p) New SequencerCommand($"Print {p.Key}", Sub() Publish(New Feed(TraceLevel.Info, $"{p.Key} = {p.Value}"))))
    End Function
End Class
