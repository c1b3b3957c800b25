Imports Xunit

Public Class LicenceAndUsageTests

    Private Const Refusal As String = "Selravio is not properly licensed!"

    ''' <summary>
    ''' With 0 licences the refusal must appear and the usage must not, so the licence gate has to
    ''' stop Main before "-help" is handled.
    ''' </summary>
    <Fact>
    Public Sub WithoutLicencesTheStartRefuses()
        Dim output As String = Cli.Run(0, "-help")
        Assert.Contains(Refusal, output)
        Assert.DoesNotContain("OPTIONS:", output)
    End Sub

    <Fact>
    Public Sub FewerThanTenLicencesRefuseWithoutTheRegistryCheck()
        Assert.Contains(Refusal, Cli.Run(5, "-help"))
    End Sub

    <Fact>
    Public Sub NoArgumentsAndHelpPrintTheUsage()
        For Each args As String() In {New String() {}, New String() {"-help"}}
            Dim output As String = Cli.Run(10, args)
            Assert.DoesNotContain(Refusal, output)
            Assert.Contains("OPTIONS:", output)
            Assert.Contains("-? or -help: Help", output)
            Assert.Contains("-of: Output File", output)
            ' Exactly 12 lines must start with "-" and contain ": ", one per usage option, so
            ' adding or dropping an option line in the usage text changes this count.
            Assert.Equal(12, output.Split({vbNewLine}, StringSplitOptions.None).Count(Function(line) line.StartsWith("-") And line.Contains(": ")))
        Next
    End Sub

End Class
