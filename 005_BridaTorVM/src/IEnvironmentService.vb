''' <summary>
''' Exposes the command-line arguments as a sequence of strings behind an interface.
''' </summary>
Public Interface IEnvironmentService

    Function GetCommandLineArguments() As IEnumerable(Of String)
End Interface
