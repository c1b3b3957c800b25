' Checks that the program is licensed, reads the command-line switches into module-level fields,
' works out the input PDF and the output path, and then calls Sign_File. Sign_File signs the
' document through a COM signing library, or through a COM editor in interactive mode. Main fills
' the shared fields (SignFile, the input and output directory and file names, OutPutFile, the
' certificate selectors, Pin, DoRename, DoOverWrite, IsInteractive), and Sign_File reads and
' completes them, so it must run only after parsing has finished. Both methods run under On Error
' Resume Next, so failures show up only through Err.Number checks and file-existence tests. The
' single status string OutputSTR is written to the console once, at the end of Main.
Imports System.Collections.ObjectModel

''' <summary>
''' Help for Command Line parameters
''' </summary>
Module CLI
    ''' <summary>
    ''' Usage lines for the help text. The array is sized to twelve entries only after the licence
    ''' check passes, so the help text is only built on that path.
    ''' </summary>
    Private Options() As String
    Private strStartupArguments() As String = System.Environment.GetCommandLineArgs()
    Private Commandline As String = System.Environment.CommandLine
    Private argc As Integer = My.Application.CommandLineArgs.Count
    ''' <summary>
    ''' Arguments without the executable path. Main loops over these tokens; the raw Commandline
    ''' string is kept separately so paths split at spaces can be rebuilt.
    ''' </summary>
    Private argv As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' Element 0 of GetCommandLineArgs is the executable itself; it is used to print the calling
    ''' syntax in the usage text.
    ''' </summary>
    Private ExePath As String = System.Environment.GetCommandLineArgs()(0)

    ''' <summary>
    ''' Read once when the module initialises; Main may re-read it. A value below 1 blocks
    ''' everything, and a value above 9 allows signing without the registry check and allows the PIN
    ''' switch.
    ''' </summary>
    Private Licenses As Long = PlainHelper.LicensedHighestCount
    ''' <summary>
    ''' Signfile contains full path to the PDF Document
    ''' </summary>
    Private SignFile As String = ""
    ''' <summary>
    ''' Output Status
    ''' </summary>
    Private OutputSTR As String = ""
    ''' <summary>
    ''' String for optional Image file to be included
    ''' </summary>
    Private Image As String = ""
    ''' <summary>
    ''' Main declares its own local i, which hides this field inside Main.
    ''' </summary>
    Private i As Integer = 0
    ''' <summary>
    ''' Set by -info, -help or -?; together with GotParameter it decides whether the usage text is
    ''' printed.
    ''' </summary>
    Private GotInfoPara As Boolean = False
    Private GotHelpPara As Boolean = False
    ''' <summary>
    ''' Set by -i. Main clears it again when its test COM object cannot be created, so signing then
    ''' runs non-interactively.
    ''' </summary>
    Private IsInteractive As Boolean = False


    ''' <summary>
    ''' Hash, UQ, Serial and CR all select the certificate. Sign_File passes the first non-empty
    ''' one, checked in the order CR, UQ, Serial, Hash, and "0" if all are empty.
    ''' </summary>
    Private Hash As String = "" '-h hash 
    Private UQ As String = "" '-uq hash
    Private Serial As String = "" '-s serial
    ''' <summary>
    ''' Smart card reader to be used: '-cr readername'
    ''' </summary>
    Private CR As String = "" '-cr readername
    ''' <summary>
    ''' Only filled when Licenses is above 9; otherwise the PIN value is ignored and a message is
    ''' recorded.
    ''' </summary>
    Private Pin As String = ""
    ''' <summary>
    ''' Full target path. It is set by -o or composed from OutputDirectory &amp; OutPutFileName once
    ''' both are known.
    ''' </summary>
    Private OutPutFile As String = "" '-o full path to output pdf file
    ''' <summary>
    ''' When true, Sign_File deletes an existing target before signing.
    ''' </summary>
    Private DoOverWrite As Boolean = False '-ow
    ''' <summary>
    ''' When true, a successful signing ends with the signed file replacing the input under the
    ''' input's own name, using a temporary .bak copy. An explicit -o or -of clears it.
    ''' </summary>
    Private DoRename As Boolean = False '-rm
    ''' <summary>
    ''' OutputDirectory contains the directory where the Document 
    ''' is to be written when in directory mode.
    ''' Option: -od or Fullpath to output file in -o <fullpath>
    ''' </summary>
    Private OutputDirectory As String = ""
    ''' <summary>
    ''' File name signed document should be written to if 
    ''' -od or Path = "" and Directory = ""
    ''' Option: -of or filename with extension in -o parameter
    ''' </summary>
    Private OutPutFileName As String = ""
    ''' <summary>
    ''' Input directory containing PDF Document
    ''' -id
    ''' </summary>
    Private InputDirectory As String = ""
    ''' <summary>
    ''' Bare file name of the input. It is combined with InputDirectory, which keeps a trailing
    ''' backslash, to form SignFile.
    ''' </summary>
    Private InputFileName As String = ""
    ''' <summary>
    ''' Scratch buffer used when a path is rebuilt from the raw command line.
    ''' </summary>
    Private worker As String = ""

    ''' <summary>
    ''' Works in stages: a licence gate, then a token loop, then fallback searches for the input
    ''' file, then the call to Sign_File, and finally one console message. In the loop, a switch
    ''' such as "-cr" only raises a pending flag, and the next token without a switch prefix
    ''' supplies its value. The form "-cr:value" applies the value at once.
    ''' </summary>
    Public Sub Main()

        ' Any runtime error skips to the next statement. Failed conversions, registry reads and
        ' COM calls therefore leave variables at their defaults instead of stopping the program.
        On Error Resume Next
        Dim strArgument As String = ""
        Dim l As String = ""
        Dim r As Integer = 0
        Dim GotParameter As Boolean = False
        Dim DoPIN As Boolean = False
        Dim DoUQ As Boolean = False
        Dim DoHash As Boolean = False
        Dim DoSerial As Boolean = False
        Dim DoCR As Boolean = False
        Dim DoOUTPUT As Boolean = False
        Dim DoOD As Boolean = False
        Dim DoOF As Boolean = False
        Dim DoIF As Boolean = False
        Dim DoID As Boolean = False
        ' Two reads from the registry's COM class registrations. A dotted default value plus a
        ' braced CLSID count as an alternative entitlement to proceed.
        Dim Keyhash As String = PlainHelper.RegistryRW_STR("HKLM\SOFTWARE\Classes\JTLwawi.CJTLwawi\(Default)", False)
        Dim Keyhashandle As String = PlainHelper.RegistryRW_STR("HKLM\SOFTWARE\Classes\JTLwawi.CJTLwawi\CLSID\(Default)", False)
        Dim FoundKeyHash = False
        Dim DoProceed As Boolean = False
        ' This local i hides the module field. The licence retry loop uses it, and the token loop
        ' increments it without ever reading it.
        Dim i As Integer = 0
        Dim PDFEXP As Integer = 0
        Dim WaitMilliseconds As Integer = 0
        Dim DoWait As Boolean = False

        ' The working directory becomes the Windows system folder, so any relative path passed as
        ' an argument is checked against that folder and not the caller's directory.
        System.IO.Directory.SetCurrentDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.System))
        System.Console.WriteLine(Commandline)


        ' FoundKeyHash becomes true only if both values are non-blank, the default value contains
        ' a ".", and the CLSID value contains both "{" and "}".
        If Trim(Keyhash) <> "" Then
            If InStr(Keyhash, ".") > 0 Then
                If Trim(Keyhashandle) <> "" Then
                    If InStr(Keyhashandle, "{") > 0 And InStr(Keyhashandle, "}") > 0 Then
                        FoundKeyHash = True
                    End If
                End If

            End If
        End If

        ' Polls up to 10 times, 333 ms apart (about 3.3 s at most), and stops at the first count
        ' of 1 or more.
        For i = 1 To 10 Step 1
            If Licenses < 1 Then
                System.Threading.Thread.Sleep(333)
                Licenses = PlainHelper.LicensedHighestCount
            Else
                Exit For
            End If
        Next


        ' With no licence count, nothing is parsed; only the message is printed.
        If Licenses < 1 Then
            OutputSTR = System.Environment.NewLine + System.Environment.NewLine + "Selravio is not properly licensed!" + System.Environment.NewLine + System.Environment.NewLine + "Please purchase a license or contact info@vendor.example" + System.Environment.NewLine + System.Environment.NewLine
        Else

            ' Counts from 1 to 9 proceed only when the registry entitlement was found. For
            ' example, Licenses = 5 without the key gives the unlicensed message.
            If Licenses > 9 Then
                DoProceed = True
            End If

            If FoundKeyHash = True Then
                DoProceed = True
            End If

            If DoProceed = False Then
                OutputSTR = System.Environment.NewLine + System.Environment.NewLine + "Selravio is not properly licensed!" + System.Environment.NewLine + System.Environment.NewLine + "Please purchase a license or contact info@vendor.example" + System.Environment.NewLine + System.Environment.NewLine
            End If

            If DoProceed = True Then

                ' ReDim with upper bound 11 gives twelve elements, indices 0 to 11, one for each
                ' line below.
                ReDim Options(11)


                Options(0) = "-? or -help: Help"
                Options(1) = "-cr: Smart Card Reader to be used"
                Options(2) = "-uq: Unique Container Name of Certficate to be used"
                Options(3) = "-h: Hash of Certficate to be used"
                Options(4) = "-s: Serial Number of Certficate to be used"
                Options(5) = "-p or -pin: Specify PIN (Server License required)"
                Options(6) = "-o or -output: Specify output file name"
                Options(7) = "-ow: Overwrite target"
                Options(8) = "-id: Input Directory"
                Options(9) = "-od: Output Directory"
                Options(10) = "-if: Input File"
                Options(11) = "-of: Output File"

                Dim Option1 As String

                For Each l In argv
                    ' Strips NUL, LF, CR and double quotes, trimming after each step. A quoted
                    ' token such as "C:\a b.pdf" with its quotes becomes C:\a b.pdf. The variable
                    ' l keeps its original case for use as a value.
                    l = Trim(Replace(l, Chr(0), ""))
                    l = Trim(Replace(l, Chr(10), ""))
                    l = Trim(Replace(l, Chr(13), ""))
                    l = Trim(Replace(l, Chr(34), ""))

                    If l <> "" Then
                        ' Only this lowercased copy is used for matching switch names.
                        strArgument = LCase(l)

                        ' Either "-" or "/" marks a switch, and exactly one leading character is
                        ' removed, so "--help" becomes "-help" and matches no case.
                        If Left(strArgument, 1) = "-" Or Left(strArgument, 1) = "/" Then
                            strArgument = Trim(LCase(Right(strArgument, Len(strArgument) - 1)))

                            ' Long and short names are mapped onto one internal name: p to pin, ?
                            ' to help, serial to s, hash to h, reader and r to cr, output to o,
                            ' interactive to i, overwrite to ow.
                            If strArgument = "p" Then
                                strArgument = "pin"
                            End If
                            If strArgument = "?" Then
                                strArgument = "help"
                            End If
                            If strArgument = "serial" Then
                                strArgument = "s"
                            End If
                            If strArgument = "hash" Then
                                strArgument = "h"
                            End If
                            If strArgument = "reader" Then
                                strArgument = "cr"
                            End If
                            If strArgument = "r" Then
                                strArgument = "cr"
                            End If
                            If strArgument = "output" Then
                                strArgument = "o"
                            End If
                            If strArgument = "interactive" Then
                                strArgument = "i"
                            End If
                            If strArgument = "overwrite" Then
                                strArgument = "ow"
                            End If

                            ' A trailing colon is dropped, so "-cr:" followed by a separate token
                            ' behaves like "-cr".
                            If Right(strArgument, 1) = ":" Then
                                strArgument = Left(strArgument, Len(strArgument) - 1)
                            End If
                            ' Each new switch cancels any unconsumed value for pin, hash, serial,
                            ' uq, cr and output. The id, if, od, of and wait flags are not reset
                            ' here and stay pending until a value token arrives.
                            DoPIN = False : DoHash = False : DoSerial = False : DoUQ = False : DoCR = False : DoOUTPUT = False

                            ' Switches that take a value only set their flag here; the Else branch
                            ' of the prefix test consumes the following token.
                            Select Case strArgument

                                Case "id"
                                    DoID = True
                                    GotParameter = True
                                Case "w"
                                    DoWait = True
                                    GotParameter = True
                                Case "if"
                                    DoIF = True
                                    GotParameter = True
                                Case "od"
                                    DoOD = True
                                    GotParameter = True
                                Case "of"
                                    DoOF = True
                                    GotParameter = True

                                Case "ow"

                                    DoOverWrite = True
                                    GotParameter = True
                                Case "i"
                                    IsInteractive = True
                                    GotParameter = True
                                Case "info"
                                    GotInfoPara = True
                                    GotParameter = True
                                Case "help"
                                    GotInfoPara = True
                                    GotParameter = True
                                Case "cr"
                                    GotParameter = True
                                    DoCR = True
                                Case "uq"
                                    GotParameter = True
                                    DoUQ = True
                                Case "s"
                                    GotParameter = True
                                    DoSerial = True
                                Case "h"
                                    GotParameter = True
                                    DoHash = True
                                Case "o"
                                    GotParameter = True
                                    DoOUTPUT = True
                                Case "pin"
                                    GotParameter = True
                                    ' The PIN is accepted only above 9 licences. Otherwise the
                                    ' flag stays false, so the next token is not taken as a PIN,
                                    ' and the refusal message is kept only if no message exists
                                    ' yet.
                                    If Licenses > 9 Then
                                        DoPIN = True
                                    Else
                                        If Trim(OutputSTR) = "" Then OutputSTR = "Selravio is not licensed to accept the PIN Paraemter"
                                    End If

                                Case Else
                                    ' Handles "-name:value". The name is the text before the first
                                    ' colon and the value is everything after it, so "-od:c:\out"
                                    ' gives "od" and "c:\out". The value comes from the lowercased
                                    ' token, so "-uq:AbC" yields "abc".
                                    If InStr(strArgument, ":") > 0 Then
                                        Option1 = Split(strArgument, ":")(0)
                                        l = Right(strArgument, Len(strArgument) - Len(Option1) - 1)
                                        Option1 = Trim(Replace(Option1, Chr(0), ""))
                                        Option1 = Trim(Replace(Option1, Chr(10), ""))
                                        Option1 = Trim(Replace(Option1, Chr(13), ""))
                                        Option1 = Trim(Replace(Option1, Chr(34), ""))
                                        l = Trim(Replace(l, Chr(0), ""))
                                        l = Trim(Replace(l, Chr(10), ""))
                                        l = Trim(Replace(l, Chr(13), ""))
                                        l = Trim(Replace(l, Chr(34), ""))

                                        strArgument = Option1
                                        ' An empty value such as "-x:" only marks that a switch
                                        ' was seen.
                                        If Trim(l) = "" Then
                                            GotParameter = True
                                        Else
                                            ' This alias list lacks the interactive and overwrite
                                            ' names, so "-interactive:x" matches no case below.
                                            If strArgument = "p" Then
                                                strArgument = "pin"
                                            End If
                                            If strArgument = "?" Then
                                                strArgument = "help"
                                            End If
                                            If strArgument = "serial" Then
                                                strArgument = "s"
                                            End If
                                            If strArgument = "hash" Then
                                                strArgument = "h"
                                            End If
                                            If strArgument = "reader" Then
                                                strArgument = "cr"
                                            End If
                                            If strArgument = "r" Then
                                                strArgument = "cr"
                                            End If
                                            If strArgument = "output" Then
                                                strArgument = "o"
                                            End If
                                            ' Values apply immediately here. An unrecognised name
                                            ' sets nothing and leaves GotParameter unchanged; "w"
                                            ' also leaves it unchanged.
                                            Select Case strArgument

                                                Case "w"
                                                    Err.Clear()
                                                    ' CInt raises on text such as "abc"; under Resume
                                                    ' Next that leaves Err set, and the wait then falls
                                                    ' back to 0.
                                                    WaitMilliseconds = CInt(Trim(l))
                                                    If Err.Number <> 0 Then
                                                        WaitMilliseconds = 0
                                                        Err.Clear()
                                                    End If
                                                Case "id"
                                                    InputDirectory = Trim(l)
                                                    GotParameter = True
                                                    ' An existing directory gets a trailing backslash,
                                                    ' so "c:\pdf" becomes "c:\pdf\". A missing one is
                                                    ' cleared, so it is never combined into a path.
                                                    If System.IO.Directory.Exists(InputDirectory) And InputDirectory <> "" Then

                                                        If Right(InputDirectory, 1) <> "\" Then InputDirectory = InputDirectory + "\"
                                                    Else
                                                        InputDirectory = ""
                                                    End If

                                                    ' The input directory and file name can come in
                                                    ' either order. Whichever switch arrives second
                                                    ' completes SignFile, and only if the combined file
                                                    ' exists.
                                                    If System.IO.File.Exists(InputDirectory & InputFileName) Then
                                                        If InputFileName <> "" And InputDirectory <> "" Then SignFile = InputDirectory & InputFileName
                                                    End If

                                                Case "if"
                                                    InputFileName = Trim(l)
                                                    GotParameter = True
                                                    If System.IO.File.Exists(InputDirectory & InputFileName) Then
                                                        If InputFileName <> "" And InputDirectory <> "" Then SignFile = InputDirectory & InputFileName
                                                    End If

                                                Case "od"
                                                    ' Same normalisation as the input directory.
                                                    ' OutPutFile is composed once both the directory and
                                                    ' the name are known.
                                                    OutputDirectory = Trim(l)
                                                    GotParameter = True
                                                    If System.IO.Directory.Exists(OutputDirectory) And OutputDirectory <> "" Then

                                                        If Right(OutputDirectory, 1) <> "\" Then
                                                            OutputDirectory = OutputDirectory + "\"
                                                        End If
                                                    Else
                                                        OutputDirectory = ""
                                                    End If

                                                    If OutPutFileName <> "" And OutputDirectory <> "" Then OutPutFile = OutputDirectory & OutPutFileName
                                                Case "of"
                                                    OutPutFileName = Trim(l)
                                                    GotParameter = True
                                                    ' An explicit output name means the input file must
                                                    ' not be replaced.
                                                    DoRename = False
                                                    If OutPutFileName <> "" And OutputDirectory <> "" Then OutPutFile = OutputDirectory & OutPutFileName
                                                Case "cr"
                                                    GotParameter = True
                                                    CR = Trim(l)
                                                Case "uq"
                                                    GotParameter = True
                                                    UQ = Trim(l)
                                                Case "s"
                                                    GotParameter = True
                                                    Serial = Trim(l)
                                                Case "h"
                                                    GotParameter = True
                                                    Hash = Trim(l)
                                                Case "o"
                                                    GotParameter = True
                                                    ' A full path is split at its last backslash to fill
                                                    ' any unset name and directory. For "c:\out\a.pdf"
                                                    ' (12 chars), the name is "a.pdf" and Left(12 - 1 -
                                                    ' 5 = 6) is "c:\out", plus "\".
                                                    OutPutFile = Trim(l)
                                                    DoRename = False
                                                    If OutPutFileName = "" And InStr(OutPutFile, "\") > 0 Then
                                                        OutPutFileName = Trim(Split(OutPutFile, "\")(UBound(Split(OutPutFile, "\"))))
                                                    End If
                                                    If OutputDirectory = "" And InStr(OutPutFile, "\") > 0 Then
                                                        OutputDirectory = Trim(Left(OutPutFile, Len(OutPutFile) - 1 - Len(Trim(Split(OutPutFile, "\")(UBound(Split(OutPutFile, "\"))))))) & "\"
                                                    End If
                                                Case "pin"
                                                    GotParameter = True
                                                    If Licenses > 9 Then

                                                        Pin = Trim(l)
                                                    Else
                                                        If Trim(OutputSTR) = "" Then OutputSTR = "Selravio is not licensed to accept the PIN Paraemter"
                                                    End If
                                            End Select

                                        End If

                                    End If
                            End Select

                        Else
                            ' A token without a switch prefix feeds every pending flag, and each
                            ' flag is cleared after use. If several flags are pending, the same
                            ' text becomes each of their values.
                            If DoPIN = True Then
                                DoPIN = False
                                Pin = Trim(l)
                            End If

                            If DoHash = True Then
                                DoHash = False
                                Hash = Trim(l)
                            End If

                            If DoSerial = True Then
                                DoSerial = False
                                Serial = Trim(l)

                            End If

                            If DoUQ = True Then
                                DoUQ = False
                                UQ = Trim(l)

                            End If
                            If DoCR = True Then
                                DoCR = False
                                CR = Trim(l)
                            End If
                            If DoWait = True Then
                                DoWait = False
                                Err.Clear()
                                ' Same numeric fallback as the colon form: non-numeric text gives
                                ' 0.
                                WaitMilliseconds = CInt(Trim(l))
                                If Err.Number <> 0 Then
                                    WaitMilliseconds = 0
                                    Err.Clear()
                                End If

                            End If

                            ' If an input directory is already known and the named file is not in
                            ' it, the name is discarded.
                            If DoIF = True Then
                                DoIF = False
                                InputFileName = Trim(l)
                                If InputDirectory <> "" Then
                                    If System.IO.File.Exists(InputDirectory & InputFileName) = False Then
                                        InputFileName = ""
                                    End If
                                End If
                                If System.IO.File.Exists(InputDirectory & InputFileName) Then
                                    If InputFileName <> "" And InputDirectory <> "" Then SignFile = InputDirectory & InputFileName
                                End If

                            End If

                            If DoID = True Then
                                DoID = False
                                InputDirectory = Trim(l)

                                If System.IO.Directory.Exists(InputDirectory) And InputDirectory <> "" Then

                                    If Right(InputDirectory, 1) <> "\" Then InputDirectory = InputDirectory + "\"
                                Else
                                    InputDirectory = ""
                                End If

                                If System.IO.File.Exists(InputDirectory & InputFileName) Then
                                    If InputFileName <> "" And InputDirectory <> "" Then SignFile = InputDirectory & InputFileName
                                End If
                            End If

                            If DoOF = True Then
                                DoOF = False
                                OutPutFileName = Trim(l)
                                DoRename = False
                                If OutPutFileName <> "" And OutputDirectory <> "" Then OutPutFile = OutputDirectory & OutPutFileName
                            End If

                            If DoOD = True Then
                                DoOD = False
                                OutputDirectory = Trim(l)
                                ' Setting the output directory also drops a pending -id flag, so
                                ' that flag cannot take a later token.
                                DoID = False
                                If System.IO.Directory.Exists(OutputDirectory) And OutputDirectory <> "" Then

                                    If Right(OutputDirectory, 1) <> "\" Then
                                        OutputDirectory = OutputDirectory + "\"
                                    End If
                                Else
                                    OutputDirectory = ""
                                End If

                                If OutPutFileName <> "" And OutputDirectory <> "" Then OutPutFile = OutputDirectory & OutPutFileName
                            End If

                            ' An -o value sets the target path and is not also checked as an input
                            ' document.
                            If DoOUTPUT = True Then
                                DoOUTPUT = False
                                OutPutFile = Trim(l)
                                DoRename = False
                                If OutPutFileName = "" And InStr(OutPutFile, "\") > 0 Then
                                    OutPutFileName = Trim(Split(OutPutFile, "\")(UBound(Split(OutPutFile, "\"))))
                                End If
                                If OutputDirectory = "" And InStr(OutPutFile, "\") > 0 Then
                                    OutputDirectory = Trim(Left(OutPutFile, Len(OutPutFile) - 1 - Len(Trim(Split(OutPutFile, "\")(UBound(Split(OutPutFile, "\"))))))) + "\"
                                End If

                            Else
                                ' Every token not taken by -o arrives here, including values
                                ' already taken by -cr or -s. Those usually lack ":\" and fall
                                ' through unchanged.
                                Err.Clear()
                                If l <> "" Then
                                    ' Rebuilds a path that was split at spaces. If a token looks
                                    ' absolute but does not exist, it is found in the raw command
                                    ' line and the text is cut after the first ".pdf". For
                                    ' example, the tokens C:\My and Docs\x.pdf become C:\My
                                    ' Docs\x.pdf, since Left keeps PDFEXP + 3 characters, which
                                    ' ends on the "f".
                                    If InStr(l, ":\") > 0 And System.IO.File.Exists(l) = False Then
                                        If Commandline <> "" Then
                                            If InStr(Commandline, l) > 0 Then
                                                r = InStr(Commandline, l)
                                                worker = Trim(Right(Commandline, Len(Commandline) - r + 1))
                                                PDFEXP = InStr(LCase(worker), ".pdf")

                                                If PDFEXP > 0 Then
                                                    worker = Trim(Left(worker, PDFEXP + 3))
                                                    If System.IO.File.Exists(worker) Then
                                                        l = worker
                                                    End If

                                                End If
                                                System.Console.WriteLine("Using following file: " & l)


                                            End If
                                        End If
                                    End If
                                    ' A token with a dot and ":\" that exists becomes SignFile.
                                    ' Each later matching token overwrites it, so the last
                                    ' existing path wins.
                                    If InStr(l, ".") > 0 And InStr(l, ":\") > 0 Then
                                        If System.IO.File.Exists(l) Then
                                            If Err.Number = 0 Then
                                                System.Console.WriteLine("File exists: " & l)

                                                SignFile = l

                                                If SignFile <> "" Then

                                                    If InputFileName = "" And InStr(SignFile, "\") > 0 Then
                                                        InputFileName = Trim(Split(SignFile, "\")(UBound(Split(SignFile, "\"))))
                                                    End If
                                                    If InputDirectory = "" And InStr(SignFile, "\") > 0 Then
                                                        InputDirectory = Trim(Left(SignFile, Len(SignFile) - 1 - Len(Trim(Split(SignFile, "\")(UBound(Split(SignFile, "\"))))))) + "\"
                                                    End If

                                                    ' Without -of or a -o path, the output name defaults
                                                    ' to "signed_" plus the input name. Without -o, the
                                                    ' result is also marked for in-place replacement.
                                                    If OutPutFileName = "" And InStr(SignFile, "\") > 0 And InputFileName <> "" Then
                                                        OutPutFileName = "signed_" & InputFileName
                                                        If OutPutFile = "" Then DoRename = True
                                                    End If
                                                    ' Without -od or an -o path, the signed file goes
                                                    ' next to the input.
                                                    If OutputDirectory = "" And InStr(SignFile, "\") > 0 And InputDirectory <> "" Then
                                                        OutputDirectory = InputDirectory
                                                    End If

                                                    ' A target set explicitly by -o is never replaced by
                                                    ' the composed default.
                                                    If OutputDirectory <> "" And OutPutFileName <> "" And OutPutFile = "" Then
                                                        OutPutFile = OutputDirectory & OutPutFileName
                                                    End If

                                                End If
                                            End If
                                        Else
                                            System.Console.WriteLine("Following file does not exist: " & l)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                    i = i + 1

                Next
                Err.Clear()
                ' Optional delay from -w, applied after parsing and before the file search; values
                ' of 1 or below are ignored.
                If WaitMilliseconds > 1 Then
                    System.Threading.Thread.Sleep(WaitMilliseconds)
                End If
                Err.Clear()
                Dim donefilesearch As Boolean = False
                ' Splits a confirmed SignFile into name and directory. Left removes only the
                ' name's length, so the directory keeps its trailing backslash.
                If SignFile <> "" Then
                    If System.IO.File.Exists(SignFile) Then
                        donefilesearch = True
                        InputFileName = Trim(Split(SignFile, "\")(UBound(Split(SignFile, "\"))))
                        InputDirectory = Left(SignFile, Len(SignFile) - Len(InputFileName))
                    End If
                End If
                ' Second attempt with surrounding blanks removed from SignFile.
                If donefilesearch = False Then
                    If Trim(SignFile) <> "" Then
                        If System.IO.File.Exists(Trim(SignFile)) Then
                            donefilesearch = True
                            SignFile = Trim(SignFile)
                            InputFileName = Trim(Split(SignFile, "\")(UBound(Split(SignFile, "\"))))
                            InputDirectory = Left(SignFile, Len(SignFile) - Len(InputFileName))
                        End If
                    End If
                End If

                Err.Clear()
                If donefilesearch = False Then
                    ' Last fallback: finds the last ".pdf" in the raw command line, steps back to
                    ' the nearest ":\" before it, and takes the text from the drive letter through
                    ' ".pdf".
                    If Commandline <> "" And InStr(LCase(Commandline), ".pdf") > 0 Then

                        worker = Commandline
                        PDFEXP = InStrRev(LCase(worker), ".pdf")
                        r = InStrRev(LCase(worker), ".pdf")
                        ' PDFEXP and r come from the same expression, so this test reduces to r >
                        ' 0.
                        If PDFEXP = r And r > 0 Then

                            r = InStrRev(LCase(worker), ":\", PDFEXP)
                            ' r > 1 ensures a drive-letter character sits before the colon. The
                            ' length PDFEXP - r + 5 runs from that letter (r - 1) to the last
                            ' character of ".pdf" (PDFEXP + 3).
                            If r > 1 Then
                                worker = Mid(Commandline, r - 1, PDFEXP - r + 5)
                                If worker <> "" Then
                                    If System.IO.File.Exists(worker) Then
                                        SignFile = worker
                                        donefilesearch = True
                                        InputFileName = Trim(Split(SignFile, "\")(UBound(Split(SignFile, "\"))))
                                        InputDirectory = Left(SignFile, Len(SignFile) - Len(InputFileName))
                                        If System.IO.Directory.Exists(InputDirectory) = False Then System.Console.WriteLine("Could not find directory: " & InputDirectory)
                                        If OutputDirectory = "" And InputDirectory <> "" Then OutputDirectory = InputDirectory
                                    Else
                                        System.Console.WriteLine("Could not find file: " & worker)
                                    End If

                                End If
                            End If
                        End If
                        worker = ""
                        r = 0 : PDFEXP = 0
                    End If
                End If
                Err.Clear()
                If SignFile <> "" Then

                    ' Interactive mode is kept only if a test COM object can be created. Otherwise
                    ' IsInteractive is cleared and the direct library signing is used.
                    If IsInteractive = True Then

                        Dim oObj As Object = Nothing

                        Err.Clear()
                        oObj = CreateObject("selravio.empty_test")

                        If Err.Number <> 0 Then
                            IsInteractive = False
                        End If
                        If oObj Is Nothing Then
                            IsInteractive = False
                        End If

                        oObj = Nothing

                    End If
                    ' Sign_File works from the module fields filled above and sets OutputSTR for
                    ' the signing outcome.
                    Sign_File()

                Else
                    ' Nothing could be resolved as an input file; the partial values are printed
                    ' to help diagnose the call.
                    System.Console.WriteLine("Input directory: " & InputDirectory)
                    System.Console.WriteLine("Input file: " & InputFileName)
                    System.Console.WriteLine("No Signfile specified")

                End If
                Err.Clear()

                ' The usage text appears when no switch was recognised or help was asked for,
                ' and no earlier message is pending. The first message set is the one printed.
                If (GotParameter = False Or GotInfoPara = True) And Trim(OutputSTR) = "" Then
                    ' The usage text is built from the Options array, skipping blank entries, and
                    ' followed by two fixed examples.
                    OutputSTR = System.Environment.NewLine & "You need to call: " & vbNewLine & ExePath & " <options> <Full path to PDF File>" & vbNewLine & vbNewLine
                    OutputSTR = OutputSTR & "OPTIONS:" & vbNewLine & vbNewLine
                    For Each Option1 In Options
                        If Trim(Option1) <> "" Then
                            OutputSTR = OutputSTR & Option1 & vbNewLine
                        End If
                    Next
                    OutputSTR = OutputSTR & vbNewLine & "EXAMPLE: " & vbNewLine
                    OutputSTR = OutputSTR & vbNewLine & "SignerCLI.exe -cr 0 c:\pdf\1.pdf" & vbNewLine
                    OutputSTR = OutputSTR & vbNewLine & "SignerCLI.exe -cr 1 -id c:\pdf\ -if 1.pdf -of signed.pdf"
                    OutputSTR = OutputSTR & vbNewLine & vbNewLine
                End If

                ' Reached only when no message exists yet. Without a SignFile, the likely cause is
                ' an unquoted path containing spaces.
                If Trim(OutputSTR) = "" Then
                    If Trim(SignFile) = "" Then
                        OutputSTR = System.Environment.NewLine & "No input file has been specified or you forgot to enclose the file name with quotes!" & System.Environment.NewLine & System.Environment.NewLine
                    End If
                End If


                ' A resolved SignFile that Sign_File left without a message, for example because
                ' the file did not exist, ends here.
                If Trim(OutputSTR) = "" Then OutputSTR = System.Environment.NewLine & "Unspecified problem!" & System.Environment.NewLine & System.Environment.NewLine
            End If
        End If

        ' The only place the collected status is written, so each run prints at most this one
        ' block.
        If Trim(OutputSTR) <> "" Then
            System.Console.Write(OutputSTR)
        End If

        Exit Sub

    End Sub


    ''' <summary>
    ''' Call Method to sign a Files
    ''' </summary>
    Sub Sign_File()

        ' Errors from COM calls on an object that failed to load are skipped, which is why success
        ' is judged by Err.Number and file checks.
        On Error Resume Next
        Dim h As Object = Nothing
        Dim MyObjekt As Boolean = False
        Dim ReaderName As String = ""

        Dim Extension As String = ""
        Dim fn As String = ""
        Dim pt As String = ""


        ' Per-user settings are read first; machine-wide values further down only fill those left
        ' empty.
        Dim SIGN_Location As String = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\PDF\location", False)
        Dim SIGN_Reason As String = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\PDF\reason", False)

        Dim Siglogo As String = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\PDF\picpath", False))

        Dim SignaturePicText As String = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\PDF\signaturetext", False))
        ' This initial value is passed unchanged when neither a picture nor a signature text is
        ' enabled.
        Dim SignaturePicture As String = "2058FEA764"
        'Signature Picture required 2058FEA764
        Dim SignPicOut As String = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\PDF\signpic", False))
        Dim SignTextOut As String = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\PDF\signtext", False))
        Dim EditorObj As Object = Nothing
        Dim DirectCopy As Boolean = False
        Dim SaverLoop As Integer = 0

        If SignPicOut = "" Then SignPicOut = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\signpic", True))
        If SignTextOut = "" Then SignTextOut = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\signtext", True))

        If SignaturePicText = "" Then SignaturePicText = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\signaturetext", True))
        If SIGN_Reason = "" Then SIGN_Reason = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\reason", True)
        If SIGN_Location = "" Then SIGN_Location = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\location", True)

        ' A logo path is kept only if the file exists. An invalid per-user path falls back to the
        ' machine-wide one, which is checked the same way.
        If Siglogo <> "" Then
            If System.IO.File.Exists(Siglogo) = False Then Siglogo = ""
        End If
        If Siglogo = "" Then Siglogo = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\picpath", True)

        If Siglogo <> "" Then
            If System.IO.File.Exists(Siglogo) = False Then Siglogo = ""
        End If
        ' "1" enables a setting. It is switched off when its content is missing, so the library is
        ' never given an empty picture or text.
        If SignPicOut = "1" And Siglogo = "" Then SignPicOut = "0" 'No Picturefile selected, disable
        If SignTextOut = "1" And SignaturePicText = "" Then SignTextOut = "0" 'No signature text, disable

        ' The picture takes precedence over the text. When neither applies, SignaturePicture
        ' keeps its initial value.
        If SignPicOut = "1" And Siglogo <> "" Then
            SignaturePicture = Siglogo
        ElseIf SignTextOut = "1" And SignaturePicText <> "" Then
            SignaturePicture = SignaturePicText
        End If

        ' A missing input directory borrows the output directory and the reverse, and the input
        ' name may borrow the output name.
        If InputDirectory = "" And OutputDirectory <> "" Then
            InputDirectory = OutputDirectory
        End If
        If InputDirectory <> "" And OutputDirectory = "" Then
            OutputDirectory = InputDirectory
        End If
        If InputFileName = "" And OutPutFileName <> "" Then
            InputFileName = OutPutFileName
        End If


        ' Once the output name is defaulted without -o, DoRename makes the signed result
        ' replace the input file under its own name after a successful signing.
        If InputFileName <> "" And OutPutFileName = "" Then
            ' DoRename is set only when no explicit target path exists, so an -o target is never
            ' swapped with the input.
            If OutPutFile = "" Then DoRename = True
            OutPutFileName = "signed_" & InputFileName
        End If

        ' SignFile is built from its parts, or a bare file name gets the input directory as
        ' prefix.
        If SignFile = "" And InputDirectory <> "" And InputFileName <> "" Then
            If Right(InputDirectory, 1) <> "\" Then InputDirectory = InputDirectory + "\"
            SignFile = InputDirectory & InputFileName
        ElseIf InStr(SignFile, "\") < 1 And InputDirectory <> "" Then
            If Right(InputDirectory, 1) <> "\" Then InputDirectory = InputDirectory + "\"
            SignFile = InputDirectory & SignFile
        End If

        ' Same completion for the target path, ensuring the directory ends with a backslash before
        ' joining.
        If OutPutFile = "" And OutputDirectory <> "" And OutPutFileName <> "" Then
            If Right(OutputDirectory, 1) <> "\" Then OutputDirectory = OutputDirectory + "\"
            OutPutFile = OutputDirectory & OutPutFileName
        ElseIf InStr(OutPutFile, "\") < 1 And OutputDirectory <> "" Then
            If Right(OutputDirectory, 1) <> "\" Then OutputDirectory = OutputDirectory + "\"
            OutPutFile = OutputDirectory & OutPutFile
        End If

        System.Console.WriteLine("File to be signed: " & SignFile)

        ' Signing needs an existing input with a backslash in its path. Otherwise OutputSTR stays
        ' untouched and Main prints its own fallback message.
        If SignFile <> "" And InStr(SignFile, "\") > 0 Then
            If System.IO.File.Exists(SignFile) Then
                Err.Clear()
                ' The first attempt creates the library directly. It counts as loaded only if info
                ' is above 0 and no error occurred; the Err check keeps MyObjekt false when
                ' reading info failed.
                h = CreateObject("aloahapdf.edit")
                If h.info > 0 Then If Err.Number = 0 Then MyObjekt = True
                If MyObjekt = False Then
                    h = Nothing
                    Err.Clear()
                    ' The second attempt goes through the helper's own COM creation routine with
                    ' the arguments shown.
                    h = PlainHelper.CreateCOMObject("aloahapdf.edit", False, "", "")
                    If h.info > 0 Then If Err.Number = 0 Then MyObjekt = True
                End If
                If MyObjekt = True Then

                    ' Picks the certificate selector in the order CR, UQ, Serial, Hash, with "0"
                    ' as default. For example, with only "-s 1234" given, "1234" is passed.
                    ReaderName = Trim(CR)
                    If Trim(ReaderName) = "" Then ReaderName = Trim(UQ)
                    If Trim(ReaderName) = "" Then ReaderName = Trim(Serial)
                    If Trim(ReaderName) = "" Then ReaderName = Trim(Hash)
                    If Trim(ReaderName) = "" Then ReaderName = "0"

                    ' The default target for a PDF drops the last extension and appends
                    ' "_signed.pdf", so c:\pdf\1.pdf becomes c:\pdf\1_signed.pdf. The lowercase
                    ' test means .PDF also matches.
                    If Trim(OutPutFile) = "" And InStr(LCase(SignFile), ".pdf") > 0 Then 'sign default
                        Extension = Split(SignFile, ".")(UBound(Split(SignFile, ".")))
                        OutPutFile = Left(SignFile, Len(SignFile) - 1 - Len(Extension)) & "_signed.pdf"
                    End If
                    ' Other inputs get a "signed_" prefix next to the original, and the result is
                    ' marked to replace the input.
                    If Trim(OutPutFile) = "" Then
                        fn = Split(SignFile, "\")(UBound(Split(SignFile, "\"))) 'get file name only
                        If fn <> "" Then
                            pt = Left(SignFile, Len(SignFile) - Len(fn)) 'get path
                            OutPutFile = pt & "signed_" & fn
                            DoRename = True
                        End If
                    End If

                    ' With -ow, an existing target is deleted before signing, so the failure
                    ' cleanup further down treats it as newly created.
                    If DoOverWrite = True Then
                        If OutPutFile <> "" Then
                            If System.IO.File.Exists(OutPutFile) Then System.IO.File.Delete(OutPutFile)
                        End If
                    End If

                    ' The document is handed to the editor COM object with a save path. The loop
                    ' then polls for the output file up to 6000 times at 100 ms, about ten
                    ' minutes, before showing a modal box.
                    If IsInteractive = True Then 'Interactive Mode

                        EditorObj = CreateObject("pdfsaver.remotecontrol")

                        If EditorObj.info > 0 Then
                            If Err.Number = 0 Then
                                If OutPutFile <> "" Then
                                    ' Any existing target is removed first so that the polling
                                    ' loop only finds the file the editor writes.
                                    If System.IO.File.Exists(OutPutFile) Then System.IO.File.Delete(OutPutFile)
                                End If
                                EditorObj.ToolBarEnabled = False
                                EditorObj.LoadDocument(SignFile)
                                EditorObj.savepath = OutPutFile
                                EditorObj.ToolBarEnabled = False
                                DirectCopy = True

                                For SaverLoop = 1 To 6000 Step 1

                                    If System.IO.File.Exists(OutPutFile) Then
                                        Exit For
                                    Else
                                        System.Threading.Thread.Sleep(100)
                                    End If
                                Next

                                MsgBox("Please click OK when Signature is ready!", MsgBoxStyle.OkOnly, "Selravio")
                            End If

                        End If
                        EditorObj = Nothing
                    End If

                    ' Once the editor took the document, the direct library signing below is
                    ' skipped. OK is reported only when the editor wrote the output file.
                    If DirectCopy = True Then
                        OutputSTR = System.Environment.NewLine & "OK" & vbNewLine
                        If System.IO.File.Exists(OutPutFile) = False Then OutputSTR = System.Environment.NewLine & "Could not sign: " & SignFile & System.Environment.NewLine
                    Else


                        ' A PIN is handed to the library only when one was accepted during
                        ' parsing.
                        If Pin <> "" Then
                            h.pin = Pin
                        End If

                        ' These properties are set on the library object before signing and set
                        ' back near the end of this branch, so the object does not keep the CLI
                        ' state.
                        h.loadedfromeditor = True
                        h.loadedfromsaver = True

                        h.readermode = True
                        h.KillContentFile = "sadkfjlasdjfasklfaskfjafjeworusalfjljoe0458203489xcvzxmvn9r2389rsdfkjawe90"
                        h.CalledFromCLI = True

                        System.Console.WriteLine("Target file: " & OutPutFile)
                        ' Recorded before signing so that a failed run deletes only a target file
                        ' it created itself.
                        Dim TargetExisted As Boolean = System.IO.File.Exists(OutPutFile)
                        Err.Clear()
                        ' The method's return value is reused as the success flag; Err is cleared
                        ' just before so that only errors from this call count.
                        MyObjekt = h.Sign_PDF_EML(SignFile, OutPutFile, 0, 0, 0, 0, 0, 0, SIGN_Reason, SIGN_Location, ReaderName, SignaturePicture)

                        ' Success needs the target file to exist, a true return value and no
                        ' error.
                        If System.IO.File.Exists(OutPutFile) And MyObjekt = True And Err.Number = 0 Then
                            ' Replacement order: remove any stale .bak, move the input to .bak,
                            ' move the signed file to the input name, and delete the .bak only
                            ' once the signed file is in place. If the second move fails, the
                            ' original survives as .bak and the signed file stays at its target.
                            If DoRename = True Then
                                If System.IO.File.Exists(SignFile & ".bak") Then System.IO.File.Delete(SignFile & ".bak")
                                System.IO.File.Move(SignFile, SignFile & ".bak")
                                If System.IO.File.Exists(SignFile & ".bak") Then
                                    System.IO.File.Move(OutPutFile, SignFile)
                                    If System.IO.File.Exists(SignFile) Then
                                        OutPutFile = SignFile
                                        If System.IO.File.Exists(SignFile & ".bak") Then System.IO.File.Delete(SignFile & ".bak")
                                    End If
                                End If
                            End If
                            ' Reports the final location, which is the input path after a rename.
                            OutputSTR = System.Environment.NewLine & OutPutFile & " signed OK" & System.Environment.NewLine
                        Else
                            ' A partial output file left by a failed signing is removed. A target that
                            ' was there before the signing is kept.
                            If System.IO.File.Exists(OutPutFile) And TargetExisted = False Then System.IO.File.Delete(OutPutFile)
                            OutputSTR = System.Environment.NewLine & "Could not sign: " & SignFile & System.Environment.NewLine
                        End If

                        ' Clears the PIN and resets the flags set before signing.
                        If Pin <> "" Then h.pin = ""
                        h.CalledFromCLI = False

                        h.readermode = False
                        h.KillContentFile = ""

                        h.loadedfromeditor = False
                        h.loadedfromsaver = False
                        Err.Clear()
                    End If
                Else
                    ' Neither creation attempt gave a usable library object.
                    OutputSTR = System.Environment.NewLine & "Could NOT load Selravio PDF Library" & System.Environment.NewLine
                End If
                ' These cleanup calls run whether or not the object loaded; any error they raise
                ' is skipped under On Error Resume Next.
                h.clean_docu()

                h.cleanitup()
                h = Nothing
                Err.Clear()

            End If

        End If
        ' Clears any leftover error so that nothing from this method is seen as a failure by Main.
        Err.Clear()
        Exit Sub

    End Sub


End Module
