' Stand-in for the product's editor (ProgId "pdfsaver.remotecontrol"), another program with a
' window, which is not part of this source. It opens no window: once a document is loaded and
' savepath is set, it writes the document there signed through the PDF library stand-in with
' reader "0" and the default appearance, as a person does in the editor by signing and saving.
<System.Runtime.InteropServices.ProgId("pdfsaver.remotecontrol")>
Public Class PdfEditor

    Public ReadOnly Property info As Integer = 1
    Public Property ToolBarEnabled As Boolean = True

    Private Document As String = ""
    Private SaveTo As String = ""

    Public Sub LoadDocument(path As String)
        Document = path
        Save()
    End Sub

    Public Property savepath As String
        Get
            Return SaveTo
        End Get
        Set(value As String)
            SaveTo = value
            Save()
        End Set
    End Property

    Private Sub Save()
        If Document = "" Or SaveTo = "" Then Return
        Dim library As New PdfLibrary()
        library.Sign_PDF_EML(Document, SaveTo, 0, 0, 0, 0, 0, 0, "", "", "0", PdfLibrary.DefaultAppearance)
        library.clean_docu()
        library.cleanitup()
    End Sub

End Class
