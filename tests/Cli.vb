Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs CLI.Main as the program does, in an AppDomain of its own, since the module keeps its
''' state in Shared fields that are set once. Licenses, argv and Commandline are set from the
''' test's call; what Main writes to the console is returned.
''' </summary>
Public Class Cli
    Inherits MarshalByRefObject

    Public Shared Function Run(licenses As Long, ParamArray args() As String) As String
        Dim domain As AppDomain = AppDomain.CreateDomain("SignerCLI", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim runner As Cli = CType(domain.CreateInstanceAndUnwrap(GetType(Cli).Assembly.FullName, GetType(Cli).FullName), Cli)
            Return runner.RunHere(licenses, args)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Public Function RunHere(licenses As Long, args() As String) As String
        Dim cliModule As Type = Assembly.Load("SignerCLI").GetType("SignerCLI.CLI")
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        cliModule.GetField("Licenses", flags).SetValue(Nothing, licenses)
        cliModule.GetField("argv", flags).SetValue(Nothing, New ReadOnlyCollection(Of String)(args))
        cliModule.GetField("Commandline", flags).SetValue(Nothing, "SignerCLI.exe " & String.Join(" ", args))
        Dim output As New StringWriter()
        Console.SetOut(output)
        cliModule.GetMethod("Main").Invoke(Nothing, Nothing)
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The Windows form of a path under a folder named "C:", as MONO_IOMAP maps it back.
    ''' </summary>
    Public Shared Function Win(path As String) As String
        Return path.Replace("/", "\")
    End Function

End Class
