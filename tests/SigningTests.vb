Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The signing jobs, through CLI.Main behind the licence gate, with the PDF library and editor
''' stand-ins and the test run's own certificate. Paths are handed on in their Windows form
''' under a folder named "C:".
''' </summary>
Public Class SigningTests
    Implements IClassFixture(Of TestCertificate), IDisposable

    Private ReadOnly Certificate As TestCertificate
    Private ReadOnly Folder As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder, while the
    ''' certificate fixture is shared by the whole class.
    ''' </summary>
    Public Sub New(certificate As TestCertificate)
        Me.Certificate = certificate
        ' The folder's last part is named "C:", so the paths that Cli.Win hands on read as Windows
        ' paths under a "C:" drive, e.g. ".../abc/C:/pdf/1.pdf" becomes "...\abc\C:\pdf\1.pdf".
        Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "C:")).FullName
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the random parent folder recursively, not only "C:", so nothing from the test is
        ' left in the temp folder.
        Directory.Delete(Path.GetDirectoryName(Folder), True)
    End Sub

    Private Function NewPdf(name As String) As String
        Dim pdf As String = Path.Combine(Folder, name)
        ' Creates the subfolder named in the relative path, e.g. "pdf" for "pdf/1.pdf", so tests
        ' can keep input and output folders apart.
        Directory.CreateDirectory(Path.GetDirectoryName(pdf))
        Using document As New PdfSharp.Pdf.PdfDocument()
            document.AddPage()
            document.Save(pdf)
        End Using
        Return pdf
    End Function

    ''' <summary>
    ''' This is a text search of the raw file: a signed PDF carries a signature dictionary with
    ''' "/Type/Sig" and a "/ByteRange", and both must be present.
    ''' </summary>
    Private Shared Function IsSigned(pdf As String) As Boolean
        Dim text As String = File.ReadAllText(pdf)
        Return text.Contains("/Type/Sig") And text.Contains("/ByteRange")
    End Function

    <Fact>
    Public Sub PdfByFullPathIsSignedInPlace()
        Dim pdf As String = NewPdf("pdf/1.pdf")
        Assert.Contains("signed OK", Cli.Run(10, Cli.Win(pdf)))
        Assert.True(IsSigned(pdf))
        ' After in-place signing, the input's folder must hold only the input file, with no second
        ' or temporary file beside it.
        Assert.Equal({pdf}, Directory.GetFiles(Path.GetDirectoryName(pdf)))
    End Sub

    <Fact>
    Public Sub OutputFileIsWrittenAndAnExistingOneOverwrittenOnlyWithOw()
        Dim pdf As String = NewPdf("pdf/1.pdf")
        Dim target As String = NewPdf("out/t.pdf")
        ' NewPdf has just created the target, so without "-ow" signing must refuse and leave it
        ' unsigned; the next run adds "-ow" and must overwrite it.
        Assert.Contains("Could not sign", Cli.Run(10, "-o", Cli.Win(target), Cli.Win(pdf)))
        Assert.False(IsSigned(target))
        Assert.Contains("signed OK", Cli.Run(10, "-ow", "-o", Cli.Win(target), Cli.Win(pdf)))
        Assert.True(IsSigned(target))
        ' An output option after the input, or a bare -o name, writes that file and keeps the input.
        Assert.Contains("signed OK", Cli.Run(10, Cli.Win(pdf), "-o", Cli.Win(Path.Combine(Folder, "out", "after.pdf"))))
        ' A bare "-of" name lands beside the input, in "pdf", as the bare "-o" name on the next
        ' line also does.
        Assert.Contains("signed OK", Cli.Run(10, Cli.Win(pdf), "-of", "of.pdf"))
        Assert.Contains("signed OK", Cli.Run(10, "-o", "bare.pdf", Cli.Win(pdf)))
        Assert.True(IsSigned(Path.Combine(Folder, "out", "after.pdf")))
        Assert.True(IsSigned(Path.Combine(Folder, "pdf", "of.pdf")))
        Assert.True(IsSigned(Path.Combine(Folder, "pdf", "bare.pdf")))
        ' None of the runs above may sign the input itself once an output file is named.
        Assert.False(IsSigned(pdf))
    End Sub

    <Fact>
    Public Sub DirectoryModeWritesTheOutputName()
        Dim pdf As String = NewPdf("in/1.pdf")
        Dim before() As Byte = File.ReadAllBytes(pdf)
        Dim output As String = Directory.CreateDirectory(Path.Combine(Folder, "out")).FullName
        Assert.Contains("signed OK", Cli.Run(10, "-id", Cli.Win(Path.GetDirectoryName(pdf)), "-if", "1.pdf", "-od", Cli.Win(output), "-of", "signed.pdf"))
        Assert.True(IsSigned(Path.Combine(output, "signed.pdf")))
        ' In directory mode the input's bytes must stay the same, byte for byte.
        Assert.Equal(before, File.ReadAllBytes(pdf))
    End Sub

    <Fact>
    Public Sub CertificateIsPickedByHashOrSerial()
        Dim pdf As String = NewPdf("pdf/1.pdf")
        ' "-h" with the fixture's thumbprint selects the test certificate from the current user's
        ' store.
        Assert.Contains("signed OK", Cli.Run(10, "-h", Certificate.Thumbprint, Cli.Win(pdf)))
        Assert.True(IsSigned(pdf))
        Dim unsigned As String = NewPdf("pdf/2.pdf")
        ' A serial that matches no certificate must fail, and the folder must still hold just the
        ' two input files, with no output written.
        Assert.Contains("Could not sign", Cli.Run(10, "-s", "DEADBEEF", Cli.Win(unsigned)))
        Assert.False(IsSigned(unsigned))
        Assert.Equal(2, Directory.GetFiles(Path.GetDirectoryName(pdf)).Length)
    End Sub

    <Fact>
    Public Sub ReasonAndLocationComeFromTheSettings()
        Dim pdf As String = NewPdf("pdf/1.pdf")
        ' The reason and location are written under the current user's settings key before the
        ' run; the Finally removes them even when the assertion fails, so later tests sign without
        ' them.
        Using settings As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Selravio\PDF")
            settings.SetValue("reason", "Approved")
            settings.SetValue("location", "Testville")
            settings.Flush()
            Try
                Assert.Contains("signed OK", Cli.Run(10, Cli.Win(pdf)))
            Finally
                settings.DeleteValue("reason")
                settings.DeleteValue("location")
            End Try
        End Using
        Dim text As String = File.ReadAllText(pdf)
        ' PDFsharp writes both values as literal strings in the signature dictionary.
        Assert.Contains("/Reason(Approved)", text)
        Assert.Contains("/Location(Testville)", text)
    End Sub

    <Fact>
    Public Sub EmlByFullPathIsSignedInPlace()
        Dim eml As String = Path.Combine(Folder, "mail.eml")
        ' A minimal message: two headers, a blank line, then the body, with CRLF line ends.
        File.WriteAllText(eml, "From: a@example.com" & vbCrLf & "Subject: Hi" & vbCrLf & vbCrLf & "Hello" & vbCrLf)
        Assert.Contains("signed OK", Cli.Run(10, Cli.Win(eml)))
        ' Signing replaces the body with a multipart/signed part, and no other file may appear in
        ' the folder.
        Assert.Contains("Content-Type: multipart/signed", File.ReadAllText(eml))
        Assert.Equal({eml}, Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub MissingFileIsReported()
        ' A missing input must give both the "does not exist" line and the "no input" line.
        Dim output As String = Cli.Run(10, "-cr", "0", Cli.Win(Path.Combine(Folder, "pdf", "none.pdf")))
        Assert.Contains("Following file does not exist", output)
        Assert.Contains("No input file has been specified", output)
    End Sub

    <Fact>
    Public Sub InteractiveModeLetsTheEditorSign()
        Dim pdf As String = NewPdf("pdf/1.pdf")
        ' DISPLAY is removed from the process environment, which the new AppDomain shares, before
        ' interactive mode runs.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Dim output As String = Cli.Run(10, "-i", Cli.Win(pdf))
        ' Interactive mode must print "OK" on a line of its own, never "signed OK"; the editor
        ' then writes "signed_1.pdf" next to the input and leaves the input unsigned.
        Assert.Contains(Environment.NewLine & "OK", output)
        Assert.DoesNotContain("signed OK", output)
        Assert.True(IsSigned(Path.Combine(Folder, "pdf", "signed_1.pdf")))
        Assert.False(IsSigned(pdf))
    End Sub

End Class
