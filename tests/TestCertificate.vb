Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' A certificate of the test run's own, put with its private key into the current user's "My"
''' store as a user does (openssl and certmgr), and taken out again at the end.
''' </summary>
Public Class TestCertificate
    Implements IDisposable

    ''' <summary>
    ''' The public certificate alone, kept so that Dispose can remove the same entry from the store.
    ''' </summary>
    Private ReadOnly Certificate As X509Certificate2
    ''' <summary>
    ''' Handed to the signer with "-h" to select this certificate.
    ''' </summary>
    Public ReadOnly Thumbprint As String

    Public Sub New()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        ' A self-signed RSA 2048 certificate valid for 30 days; "-nodes" leaves the key file
        ' unencrypted.
        Exec(folder, "openssl", "req -x509 -newkey rsa:2048 -keyout k.pem -out c.pem -days 30 -nodes -subj /CN=SignerCLI-Test")
        Exec(folder, "openssl", "x509 -outform der -in c.pem -out c.cer")
        ' Bundles the key and the certificate into a password-protected PKCS#12 file, with the PBE
        ' and MAC algorithms named explicitly, for the key import below.
        Exec(folder, "openssl", "pkcs12 -export -out c.pfx -inkey k.pem -in c.pem -passout pass:pw -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        ' The certificate is added first and its key imported after it, so the store entry has a
        ' private key, which the signer's certificate search requires.
        Exec(folder, "certmgr", "-add -c My c.cer")
        Exec(folder, "certmgr", "-importKey -c -p pw My c.pfx")
        Certificate = New X509Certificate2(Path.Combine(folder, "c.cer"))
        Thumbprint = Certificate.Thumbprint
        ' The working files, key included, are deleted; from here on only the store holds them.
        Directory.Delete(folder, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        store.Remove(Certificate)
        store.Close()
    End Sub

    Private Shared Sub Exec(folder As String, command As String, arguments As String)
        ' Output and errors are redirected and read to the end, then discarded; a nonzero exit
        ' code throws, so the fixture cannot be built and the class's tests fail.
        Dim start As New ProcessStartInfo(command, arguments) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using process As Process = Process.Start(start)
            process.StandardOutput.ReadToEnd()
            process.StandardError.ReadToEnd()
            process.WaitForExit()
            If process.ExitCode <> 0 Then Throw New InvalidOperationException(command & " " & arguments & " failed")
        End Using
    End Sub

End Class
