''' <summary>
''' Exposes command-line arguments as a string sequence through one function.
''' </summary>
Public Interface IEnvironmentService
    Function GetCommandLineArguments() As IEnumerable(Of String)
End Interface
