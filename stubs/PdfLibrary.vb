' Stand-in for the product's PDF library (ProgId "aloahapdf.edit"), which is not part of this
' source. It holds only the members CLI.vb uses. The smart card reader is a device: its
' stand-in is the current user's "My" certificate store. PDF files are signed with PDFsharp,
' e-mail messages (.eml) as S/MIME multipart/signed with MimeKit.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports MimeKit
Imports MimeKit.Cryptography
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Annotations
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Signatures

<System.Runtime.InteropServices.ProgId("aloahapdf.edit")>
Public Class PdfLibrary

    ''' <summary>
    ''' The Picture value that asks for the library's default signature appearance.
    ''' </summary>
    Public Const DefaultAppearance As String = "2058FEA764"

    Public ReadOnly Property info As Integer = 1
    Public Property pin As String = ""
    Public Property loadedfromeditor As Boolean
    Public Property loadedfromsaver As Boolean
    Public Property readermode As Boolean
    Public Property KillContentFile As String = ""
    Public Property CalledFromCLI As Boolean

    Private Document As PdfDocument
    Private Message As MimeMessage
    Private Certificate As X509Certificate2

    Shared Sub New()
        PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
    End Sub

    ''' <summary>
    ''' Signs InFile into OutFile with the certificate that ReaderName picks. Left, Bottom, Right
    ''' and Top place the signature box in points on page Page (from 1), FontSize sizes its text;
    ''' zeros give a default box on the first page. Picture is an image file, a text, or
    ''' DefaultAppearance. An existing OutFile is not overwritten.
    ''' </summary>
    Public Function Sign_PDF_EML(InFile As String, OutFile As String, Left As Double, Bottom As Double, Right As Double, Top As Double, Page As Integer, FontSize As Double, Reason As String, Location As String, ReaderName As String, Picture As String) As Boolean
        If File.Exists(OutFile) Then Return False
        Certificate = FindCertificate(ReaderName)
        If Certificate Is Nothing Then Return False
        Dim signed As New MemoryStream()
        Select Case LCase(Path.GetExtension(InFile))
            Case ".pdf"
                Document = PdfReader.Open(New MemoryStream(File.ReadAllBytes(InFile)), PdfDocumentOpenMode.Modify)
                Dim box As New XRect(Left, Bottom, Right - Left, Top - Bottom)
                If box.Width <= 0 Or box.Height <= 0 Then box = New XRect(36, 36, 200, 60)
                Dim options As New DigitalSignatureOptions() With {
                    .Reason = Reason, .Location = Location, .Rectangle = box, .PageIndex = Math.Max(Page - 1, 0),
                    .AppearanceHandler = If(Picture = DefaultAppearance, Nothing, New Appearance(Picture, If(FontSize > 0, FontSize, 10)))}
                DigitalSignatureHandler.ForDocument(Document, New PdfSharpDefaultSigner(Certificate, PdfMessageDigestType.SHA256, Nothing), options)
                Document.Save(signed)
            Case ".eml"
                Message = MimeMessage.Load(New MemoryStream(File.ReadAllBytes(InFile)))
                Message.Body = MultipartSigned.Create(New TemporarySecureMimeContext(), New CmsSigner(Certificate), Message.Body)
                Message.WriteTo(signed)
            Case Else
                Return False
        End Select
        File.WriteAllBytes(OutFile, signed.ToArray())
        Return True
    End Function

    ''' <summary>
    ''' The certificate with a private key whose thumbprint, serial number or key container name
    ''' is ReaderName, else the one at that place among them, from 0; Nothing when none fits.
    ''' </summary>
    Private Shared Function FindCertificate(ReaderName As String) As X509Certificate2
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Dim withKey As New List(Of X509Certificate2)
        For Each cert As X509Certificate2 In store.Certificates
            If cert.HasPrivateKey Then withKey.Add(cert)
        Next
        store.Close()
        For Each cert As X509Certificate2 In withKey
            Dim key As ICspAsymmetricAlgorithm = TryCast(cert.PrivateKey, ICspAsymmetricAlgorithm)
            Dim container As String = If(key Is Nothing, "", key.CspKeyContainerInfo.KeyContainerName)
            If String.Equals(cert.Thumbprint, ReaderName, StringComparison.OrdinalIgnoreCase) Or
               String.Equals(cert.SerialNumber, ReaderName, StringComparison.OrdinalIgnoreCase) Or
               String.Equals(container, ReaderName, StringComparison.OrdinalIgnoreCase) Then Return cert
        Next
        Dim place As Integer
        If Integer.TryParse(ReaderName, place) AndAlso place >= 0 AndAlso place < withKey.Count Then Return withKey(place)
        Return Nothing
    End Function

    Public Sub clean_docu()
        If Document IsNot Nothing Then Document.Dispose()
        Document = Nothing
        Message = Nothing
    End Sub

    Public Sub cleanitup()
        If Certificate IsNot Nothing Then Certificate.Reset()
        Certificate = Nothing
    End Sub

    ''' <summary>
    ''' Draws the signature box: the picture when it is an existing image file, else the text.
    ''' </summary>
    Private Class Appearance
        Implements IAnnotationAppearanceHandler

        Private ReadOnly Picture As String
        Private ReadOnly FontSize As Double

        Public Sub New(Picture As String, FontSize As Double)
            Me.Picture = Picture
            Me.FontSize = FontSize
        End Sub

        Public Sub DrawAppearance(gfx As XGraphics, rect As XRect) Implements IAnnotationAppearanceHandler.DrawAppearance
            ' The form's own space starts at 0,0, whatever the box's place on the page.
            rect = New XRect(0, 0, rect.Width, rect.Height)
            If File.Exists(Picture) Then
                Using image As XImage = XImage.FromStream(New MemoryStream(File.ReadAllBytes(Picture)))
                    gfx.DrawImage(image, rect)
                End Using
            Else
                gfx.DrawString(Picture, New XFont("Arial", FontSize), XBrushes.Black, rect, XStringFormats.Center)
            End If
        End Sub
    End Class

End Class
