Imports BridaTor.Common

''' <summary>
''' Hands the command line to the view models. Index 0 is the program's own path, as
''' Environment.GetCommandLineArgs gives it, so the first argument after it (a drawing to open)
''' is at index 1.
''' </summary>
Public Class EnvironmentService
    Implements IEnvironmentService

    Public Function GetCommandLineArguments() As IEnumerable(Of String) Implements IEnvironmentService.GetCommandLineArguments
        Return Environment.GetCommandLineArgs()
    End Function
End Class
