Imports System.Runtime.InteropServices

Imports SolbeLia.AutomateWorks.Application
Imports SolbeLia.Library.CommandLineParser

Module Module1

    Private Const SW_HIDE As Integer = 0

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Function GetConsoleWindow() As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    <STAThread>
    Public Function Main(arguments As String()) As Integer

        ' Tool name is the last dot-separated part of the assembly name, e.g.
        ' "SolbeLia.AutomateWorks.Tool" gives "Tool". This runs before Try, so if it throws,
        ' termination is skipped.
        AutomateWorksApplication.InitializeUsageProxy(
            GetType(Module1).Assembly.GetName().Name.Split("."c).Last(),
            My.Application.Info.Version,
            Nothing,
            Nothing
        )

        Try

            Dim app As New CommandLineApplication()

            Return app.Run(arguments)

        Finally

            ' This runs even when Run throws.
            AutomateWorksApplication.TerminateUsageProxy()

        End Try

    End Function

End Module

Public Enum ExitCode As Integer

    Success = 0
    [Error] = -1
    Warning = -2

End Enum
