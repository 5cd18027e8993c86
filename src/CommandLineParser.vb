Imports System.Collections.ObjectModel

Namespace Global.SolbeLia.Library.Better

    ''' <summary>
    ''' A command-line option: "-Name value" or "-Abbreviation value".
    ''' </summary>
    Public MustInherit Class Command
        Public Property Abbreviation As String
        Public Property Name As String
        Public Property Type As Type
        Public Property Description As String
        Public Property Example As String
        ''' <summary>The value as given, Nothing for an option given without one.</summary>
        Public Property Value As String
        Public MustOverride ReadOnly Property TypedValue As Object
    End Class

    Public Class StringCommand
        Inherits Command

        Public Sub New(abbreviation As String, name As String, type As Type, description As String, example As String)
            Me.Abbreviation = abbreviation
            Me.Name = name
            Me.Type = type
            Me.Description = description
            Me.Example = example
        End Sub

        ''' <summary>Value converted to Type; a Boolean option given with no value is True.</summary>
        Public Overrides ReadOnly Property TypedValue As Object
            Get
                If Value Is Nothing AndAlso Type Is GetType(Boolean) Then Return True
                If Value Is Nothing Then Return Nothing
                Return Convert.ChangeType(Value, Type, Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Name-value pairs in one argument, e.g. "Number=12345|Description=Flange".
    ''' </summary>
    Public Class DictionaryCommand
        Inherits Command

        Private ReadOnly _valueSeparator As Char
        Private ReadOnly _parameterSeparator As Char

        Public Sub New(abbreviation As String, valueSeparator As Char, parameterSeparator As Char)
            Me.Abbreviation = abbreviation
            Me.Name = abbreviation
            Me.Type = GetType(Dictionary(Of String, String))
            Me.Description = $"Mode-specific parameters, each Name{valueSeparator}Value, separated by '{parameterSeparator}'"
            _valueSeparator = valueSeparator
            _parameterSeparator = parameterSeparator
        End Sub

        Public Overrides ReadOnly Property TypedValue As Object
            Get
                If Value Is Nothing Then Return Nothing
                Dim parameters As New Dictionary(Of String, String)
                For Each entry In Value.Split({_parameterSeparator}, StringSplitOptions.RemoveEmptyEntries)
                    Dim pair = entry.Split({_valueSeparator}, 2)
                    parameters(pair(0)) = If(pair.Length > 1, pair(1), String.Empty)
                Next
                Return parameters
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The parsed commands, keyed by Name ignoring case.
    ''' </summary>
    Public Class CommandCollection
        Inherits KeyedCollection(Of String, Command)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Protected Overrides Function GetKeyForItem(item As Command) As String
            Return item.Name
        End Function
    End Class

    Public Class CommandLineParser
        Public ReadOnly Property Commands As New List(Of Command)
        Public ReadOnly Property Result As New CommandCollection

        ''' <summary>
        ''' Matches each "-Option" to a command by name or abbreviation, ignoring case; the next
        ''' argument is its value unless it starts with '-'. An option that matches no command is
        ''' kept as a String command (Boolean when it has no value) named after the option.
        ''' </summary>
        Public Sub Parse(arguments As String())
            Dim index = 0
            While index < arguments.Length
                Dim argument = arguments(index)
                index += 1
                If Not argument.StartsWith("-") Then Continue While
                Dim name = argument.Substring(1)
                Dim value As String = Nothing
                If index < arguments.Length AndAlso Not arguments(index).StartsWith("-") Then
                    value = arguments(index)
                    index += 1
                End If
                Dim command = Commands.FirstOrDefault(
                    Function(c) name.Equals(c.Name, StringComparison.OrdinalIgnoreCase) OrElse
                                name.Equals(c.Abbreviation, StringComparison.OrdinalIgnoreCase))
                If command Is Nothing Then
                    command = New StringCommand(name, name, If(value Is Nothing, GetType(Boolean), GetType(String)), Nothing, Nothing)
                End If
                command.Value = value
                Result.Add(command)
            End While
        End Sub
    End Class

End Namespace
