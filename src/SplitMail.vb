' Splits a mail input file into one output file per five-digit store, each named "Mail" followed
' by the store number and placed in the mail directory. Main fills the module fields from the
' command line and an optional command file, ValidateParameters normalizes and checks them, and
' then one of two splitters runs. SplitMailT handles text lines that begin with the store number,
' and SplitMailA handles binary records of 266 bytes, each a 10-byte header and a 256-byte
' payload. Both splitters can add the lines or records of an append file to the end of each
' store's output and list each store written in SiteList.txt.
#Region " Components used by other procs "

Imports System.IO

#End Region

Module SplitMail
    ''' <summary>
    ''' These settings start empty, are filled by GetCmdLineArgs and normalized by
    ''' ValidateParameters, and the splitters only read them. An empty string means the option was
    ''' not given.
    ''' </summary>
    Private m_sInputFile As String = ""
    Private m_sMailDir As String = ""
    Private m_sStore As String = ""
    Private m_sFormat As String = ""
    Private m_sSiteList As String = ""
    Private m_sAppendFile As String = ""

#Region " Main "
    <STAThread()> _
    Public Sub Main()

        ' The raw argument string is trimmed and uppercased so that "?", "-?" and "/?" all show
        ' the help and skip processing, leaving the exit code at 0.
        Select Case Trim(UCase(Command()))
            Case "?", "-?", "/?"
                Usage()
                Exit Sub
        End Select

        Try
            GetCmdLineArgs()
            ValidateParameters()
            ' ValidateParameters has already uppercased the format and turned an empty one into
            ' TROVATO, so every value other than ARS here means TROVATO.
            If m_sFormat = "ARS" Then
                SplitMailA()
            Else    'TROVATO Format
                SplitMailT()
            End If

        Catch ex As Exception
            ' An exception from parsing, validation or splitting ends here. Only its message is
            ' printed, with no trailing newline, and exit code 1 reports the failure.
            Console.Write("Error ! {0}", ex.Message)
            Environment.ExitCode = 1

        End Try

    End Sub

#End Region

#Region " GetCmdLine Args "

    ''' <summary>
    ''' Both loops start at index 1, so whatever ParseCommandLine puts at index 0 is never read as a
    ''' setting. Parameter names are matched case-insensitively and unknown names are ignored.
    ''' </summary>
    Public Sub GetCmdLineArgs()
        Dim cmdargs() As CmdLineArgs
        Dim ctr As Integer
        Dim sTempInFile As String
        Dim sCommand As String = Command()

        ' An empty command line leaves every field empty, so ValidateParameters then fails with
        ' "Input file required".
        If sCommand = "" Then Exit Sub

        cmdargs = CmdLine.ParseCommandLine(sCommand)


        ' When a name repeats, the later pair wins because each match simply overwrites the field.
        For ctr = 1 To UBound(cmdargs)
            Debug.WriteLine(cmdargs(ctr).Param & "=" & cmdargs(ctr).Value)
            Select Case UCase(cmdargs(ctr).Param)
                Case "P1", "INPUTFILE"
                    m_sInputFile = cmdargs(ctr).Value

                Case "P2", "MAILDIR"
                    m_sMailDir = cmdargs(ctr).Value

                Case "STORE"
                    m_sStore = cmdargs(ctr).Value

                Case "FORMAT"
                    m_sFormat = cmdargs(ctr).Value

                Case "SITELIST"
                    m_sSiteList = cmdargs(ctr).Value

                Case "APPENDFILE"
                    m_sAppendFile = cmdargs(ctr).Value

                Case "CMDFILE"
                    sTempInFile = cmdargs(ctr).Value

            End Select
        Next

        ' An unset sTempInFile is Nothing, which VB compares as an empty string, so without
        ' CMDFILE this block is skipped.
        If sTempInFile > "" Then
            Try
                cmdargs = CmdLine.ParseCommandFile(sTempInFile)

            Catch ex As Exception
                ' Rethrowing keeps only the message, which Main then prints.
                Throw New Exception(ex.Message)

            End Try

            ' Values from the command file are applied after the command-line values and so
            ' override them. CMDFILE is not recognized inside the file, so command files do not
            ' chain.
            For ctr = 1 To UBound(cmdargs)
                Debug.WriteLine(cmdargs(ctr).Param & "=" & cmdargs(ctr).Value)
                Select Case UCase(cmdargs(ctr).Param)
                    Case "P1", "INPUTFILE"
                        m_sInputFile = cmdargs(ctr).Value

                    Case "P2", "MAILDIR"
                        m_sMailDir = cmdargs(ctr).Value

                    Case "STORE"
                        m_sStore = cmdargs(ctr).Value

                    Case "SITELIST"
                        m_sSiteList = cmdargs(ctr).Value

                    Case "FORMAT"
                        m_sFormat = cmdargs(ctr).Value

                    Case "APPENDFILE"
                        m_sAppendFile = cmdargs(ctr).Value

                End Select
            Next
        End If

    End Sub

#End Region

#Region " Validate Parameters "

    Public Sub ValidateParameters()
        Dim sTemp As String
        Dim fiTemp As FileInfo
        Dim diTemp As DirectoryInfo

        ' One surrounding double quote is stripped from each end before trimming. For example,
        ' "C:\in.dat" with its quotes becomes C:\in.dat.
        If m_sInputFile.StartsWith("""") Then m_sInputFile = m_sInputFile.Remove(0, 1)
        If m_sInputFile.EndsWith("""") Then m_sInputFile = m_sInputFile.Remove(Len(m_sInputFile) - 1, 1)
        m_sInputFile = Trim(m_sInputFile)
        If m_sInputFile = "" Then Throw New Exception("Input file required")
        fiTemp = New FileInfo(m_sInputFile)
        If Not fiTemp.Exists Then Throw New Exception("Input file not found " & m_sInputFile)

        If m_sMailDir.StartsWith("""") Then m_sMailDir = m_sMailDir.Remove(0, 1)
        If m_sMailDir.EndsWith("""") Then m_sMailDir = m_sMailDir.Remove(Len(m_sMailDir) - 1, 1)
        m_sMailDir = Trim(m_sMailDir)
        ' An empty mail directory means the current directory. It is resolved to a full path
        ' ending in a backslash because the splitters build output names by appending "Mail" and
        ' the store number directly.
        If m_sMailDir = "" Then m_sMailDir = ".\"
        diTemp = New DirectoryInfo(m_sMailDir)
        If diTemp.Exists Then
            m_sMailDir = diTemp.FullName
            If Not m_sMailDir.EndsWith("\") Then m_sMailDir = m_sMailDir & "\"
        Else
            Throw New Exception("Invalid mail directory " & m_sMailDir)
        End If

        sTemp = m_sStore
        If sTemp > "" Then
            ' A store number shorter than five characters is left-padded with zeros, so 42 becomes
            ' 00042. A longer value stays unchanged and fails the check below.
            Select Case Len(sTemp)
                Case 1
                    sTemp = "0000" & m_sStore
                Case 2
                    sTemp = "000" & m_sStore
                Case 3
                    sTemp = "00" & m_sStore
                Case 4
                    sTemp = "0" & m_sStore
            End Select
            ' The padded value must be exactly five digits. For example, 1.5 pads to 001.5 and is
            ' rejected because it contains a dot.
            If Not Is5DigitNumber(sTemp) Then Throw New Exception("Invalid store " & m_sStore)
            m_sStore = sTemp
        End If

        m_sFormat = UCase(m_sFormat)
        Select Case m_sFormat
            Case "ARS", "TROVATO"

            Case ""
                m_sFormat = "TROVATO"

            Case Else
                Throw New Exception("Invalid format " & m_sFormat)

        End Select

        m_sSiteList = UCase(m_sSiteList)
        Select Case m_sSiteList
            Case "TRUE", "FALSE"

            Case ""
                m_sSiteList = "FALSE"

            Case Else
                Throw New Exception("Invalid SiteList option " & m_sSiteList)

        End Select

        If m_sAppendFile > "" Then
            If m_sAppendFile.StartsWith("""") Then m_sAppendFile = m_sAppendFile.Remove(0, 1)
            If m_sAppendFile.EndsWith("""") Then m_sAppendFile = m_sAppendFile.Remove(Len(m_sAppendFile) - 1, 1)
            m_sAppendFile = Trim(m_sAppendFile)
            fiTemp = New FileInfo(m_sAppendFile)
            If Not fiTemp.Exists Then Throw New Exception("Append file not found " & m_sAppendFile)
        End If

    End Sub

#End Region

#Region " Split Mail (Text)"
    Public Sub SplitMailT()
        Dim sLine As String
        Dim sTempRec As String
        Dim sStore As String
        Dim sCurrentStore As String = ""
        Dim fInfile As IO.StreamReader
        Dim fOutfile As IO.StreamWriter
        Dim fTextSiteListFile As IO.StreamWriter
        Dim ctr As Integer
        Dim nAppendFN As Integer = 1


        Console.WriteLine()

        Try
            fInfile = File.OpenText(m_sInputFile)
            ' SiteList.txt is opened for appending, so store numbers accumulate across runs.
            If m_sSiteList = "TRUE" Then fTextSiteListFile = New StreamWriter(m_sMailDir & "SiteList.txt", True)
            ' The append file is opened through VB file number 1 so that LineInput and Seek can
            ' reread it once for each store.
            If m_sAppendFile > "" Then FileOpen(nAppendFN, m_sAppendFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockRead)

            Do While fInfile.Peek <> -1
                ' Each line is trimmed before its first five characters are taken as the store
                ' number. Lines whose prefix is not a five-digit number, or that are not the
                ' selected store, are skipped.
                sLine = Trim(fInfile.ReadLine)
                sStore = Mid(sLine, 1, 5)
                If Is5DigitNumber(sStore) And (m_sStore = "" Or m_sStore = sStore) Then
                    ' A new output file starts whenever the store prefix changes. If one store's
                    ' lines are not contiguous, its file is reopened later and extended, because
                    ' the writer appends.
                    If sStore <> sCurrentStore Then
                        If sCurrentStore <> "" Then
                            If m_sAppendFile > "" Then
                                Do While Not EOF(nAppendFN)
                                    sTempRec = LineInput(nAppendFN)
                                    sTempRec = sCurrentStore & Mid(sTempRec, 6)
                                    fOutfile.WriteLine(sTempRec)
                                    ctr += 1
                                Loop
                                ' The append file is rewound to position 1 so that the next store
                                ' receives the same lines.
                                Seek(nAppendFN, 1)
                            End If

                            fOutfile.Flush()
                            fOutfile.Close()

                            ' The count includes the appended lines as well as the store's own
                            ' lines.
                            Console.WriteLine("Wrote {0} records to {1}", ctr, m_sMailDir & "Mail" & sCurrentStore)
                            If m_sSiteList = "TRUE" Then fTextSiteListFile.WriteLine(sCurrentStore)
                        End If
                        ctr = 0
                        ' The second argument True opens the output in append mode, so an existing
                        ' Mail file grows rather than being replaced.
                        fOutfile = New StreamWriter(m_sMailDir & "Mail" & sStore, True)
                    End If

                    fOutfile.WriteLine(sLine)
                    ctr += 1
                    sCurrentStore = sStore
                End If
            Loop

            ' The last store is finished here because the loop only closes a file when the next
            ' store begins. No rewind is needed afterwards.
            If sCurrentStore > "" Then
                If m_sAppendFile > "" Then
                    Do While Not EOF(nAppendFN)
                        sTempRec = LineInput(nAppendFN)
                        sTempRec = sCurrentStore & Mid(sTempRec, 6)
                        fOutfile.WriteLine(sTempRec)
                        ctr += 1
                    Loop
                End If

                fOutfile.Flush()
                fOutfile.Close()

                Console.WriteLine("Wrote {0} records to {1}", ctr, m_sMailDir & "Mail" & sCurrentStore)
                If m_sSiteList = "TRUE" Then fTextSiteListFile.WriteLine(sCurrentStore)
            End If
            If m_sAppendFile > "" Then FileClose(nAppendFN)

            fInfile.Close()
            If m_sSiteList = "TRUE" Then
                fTextSiteListFile.Flush()
                fTextSiteListFile.Close()
            End If

        Catch ex As Exception
            ' Each resource is closed in its own Try, so a close that fails, or a resource that
            ' was never opened, does not stop the remaining cleanup before the rethrow.
            Try
                fInfile.Close()

            Catch ex2 As Exception
            End Try

            Try
                fOutfile.Close()

            Catch ex2 As Exception
            End Try

            Try
                fTextSiteListFile.Close()

            Catch ex2 As Exception
            End Try

            Try
                FileClose(nAppendFN)

            Catch ex2 As Exception
            End Try

            Throw New Exception(ex.Message)

        End Try
    End Sub
#End Region

#Region " Split Mail (ARS)"
    Public Sub SplitMailA()
        ' Upper bound 255 gives 256 bytes, one mail record. bHeader holds the 10-byte header.
        Dim bMailRecord(255) As Byte
        Dim bAppendRecord(255) As Byte
        Dim bHeader(9) As Byte
        Dim sCurrentStoreString As String = ""
        Dim sStoreString As String
        Dim lFSize As Integer
        Dim lAppendFileSize As Integer
        Dim lInOffset As Integer
        Dim fSiteListFile As IO.StreamWriter

        Dim lLastStoreOffset As Integer
        Dim lLastAppendOffset As Integer
        Dim lAppendOffset As Integer
        Dim lCtr As Integer
        Dim lOutOffset As Integer


        ' VB file numbers 1, 2 and 3 keep the input, output and append files apart for FileGet,
        ' FilePut and LOF.
        Dim nInputFN As Integer
        Dim nOutputFN As Integer
        Dim nAppendFN As Integer

        nInputFN = 1
        nOutputFN = 2
        nAppendFN = 3
        Debug.WriteLine("Start SplitMailA")
        Console.WriteLine()

        lFSize = CInt(FileLen(m_sInputFile))

        If m_sAppendFile > "" Then lAppendFileSize = CInt(FileLen(m_sAppendFile))

        ' The input must hold whole 266-byte records. Without an append file, lAppendFileSize
        ' stays 0 and passes its 256-byte check.
        If lFSize Mod 266 <> 0 Then Throw New Exception("Bad input file " & m_sInputFile)
        If lAppendFileSize Mod 256 <> 0 Then Throw New Exception("Bad append file " & m_sAppendFile)

        Try
            ' lLastStoreOffset is the zero-based start of the last record. For example, a file of
            ' 798 bytes gives 532, so the loop reads the records at offsets 0, 266 and 532.
            lLastStoreOffset = lFSize - 266
            FileOpen(nInputFN, m_sInputFile, OpenMode.Binary, OpenAccess.Read, OpenShare.LockRead)
            Debug.WriteLine("FileOpen" & m_sInputFile)
            If m_sSiteList = "TRUE" Then fSiteListFile = New StreamWriter(m_sMailDir & "SiteList.txt", True)
            If m_sAppendFile > "" Then
                lLastAppendOffset = lAppendFileSize - 256
                FileOpen(nAppendFN, m_sAppendFile, OpenMode.Binary, OpenAccess.Read, OpenShare.LockRead)
                Debug.WriteLine("FileOpen" & m_sAppendFile)
            End If

            Do While lInOffset <= lLastStoreOffset
                FileGet(nInputFN, bHeader, lInOffset + 1)
                ' Header bytes 4 to 7 are passed one by one through Convert.EBDtoASC, and a
                ' leading "0" pads the resulting four characters to a five-character store number.
                sStoreString = "0" & Convert.EBDtoASC(Chr(bHeader(4))) & Convert.EBDtoASC(Chr(bHeader(5))) & Convert.EBDtoASC(Chr(bHeader(6))) & Convert.EBDtoASC(Chr(bHeader(7)))
                ' A record is kept only if the store is a five-digit number, Convert.EBDtoInt of
                ' header bytes 8 and 9 is below &HFFFF, and the store matches the STORE option
                ' when one is given.
                If Is5DigitNumber(sStoreString) And Convert.EBDtoInt(bHeader(8), bHeader(9)) < &HFFFF And (m_sStore = "" Or m_sStore = sStoreString) Then
                    'Store changed  ?
                    If sStoreString <> sCurrentStoreString Then
                        'New store ,not first store 
                        If sCurrentStoreString <> "" Then
                            If m_sAppendFile > "" Then
                                ' Append records are copied byte for byte without changing the
                                ' store. lAppendOffset is reset afterwards so the next store
                                ' receives the whole append file again.
                                Do While lAppendOffset <= lLastAppendOffset
                                    FileGet(nAppendFN, bAppendRecord, lAppendOffset + 1)
                                    FilePut(nOutputFN, bAppendRecord, lOutOffset + 1)
                                    lCtr += 1
                                    lAppendOffset += 256
                                    lOutOffset += 256
                                Loop
                                lAppendOffset = 0
                            End If
                            FileClose(nOutputFN)

                            Console.WriteLine("Wrote {0} records to {1}", lCtr, m_sMailDir & "Mail" & sCurrentStoreString)
                            If m_sSiteList = "TRUE" Then fSiteListFile.WriteLine(sCurrentStoreString)
                        End If

                        'processing a new store.Initiate variables and open output file
                        lCtr = 0
                        FileOpen(nOutputFN, m_sMailDir & "Mail" & sStoreString, OpenMode.Binary, OpenAccess.Write, OpenShare.LockWrite)
                        ' Writing starts after any existing content. For example, a Mail file that
                        ' already holds 512 bytes receives its first new record at position 513.
                        lOutOffset = CInt(LOF(nOutputFN))

                    End If

                    ' Positions are 1-based, so lInOffset + 11 skips the 10-byte header. For the
                    ' second record lInOffset is 266, so the header is at positions 267 to 276 and
                    ' the payload at 277 to 532.
                    FileGet(nInputFN, bMailRecord, lInOffset + 11)
                    ' Only the 256-byte payload is written, never the header, so output records
                    ' are 256 bytes while input records are 266.
                    FilePut(nOutputFN, bMailRecord, lOutOffset + 1)
                    lCtr += 1
                    sCurrentStoreString = sStoreString
                    lOutOffset += 256
                End If

                ' Every header's store string is logged, including those of skipped records.
                Debug.WriteLine(sStoreString)
                lInOffset += 266

            Loop

            ' The last store is finished here because inside the loop output files are only closed
            ' when the store changes.
            If sCurrentStoreString > "" Then
                If m_sAppendFile > "" Then
                    Do While lAppendOffset <= lLastAppendOffset
                        FileGet(nAppendFN, bAppendRecord, lAppendOffset + 1)
                        FilePut(nOutputFN, bAppendRecord, lOutOffset + 1)
                        lCtr += 1
                        lAppendOffset += 256
                        lOutOffset += 256
                    Loop
                End If
                FileClose(nOutputFN)

                Console.WriteLine("Wrote {0} records to {1}", lCtr, m_sMailDir & "Mail" & sCurrentStoreString)
                If m_sSiteList = "TRUE" Then fSiteListFile.WriteLine(sCurrentStoreString)
            End If
            If m_sAppendFile > "" Then FileClose(nAppendFN)

            FileClose(nInputFN)
            If m_sSiteList = "TRUE" Then
                fSiteListFile.Flush()
                fSiteListFile.Close()
            End If

        Catch ex As Exception
            ' Each close runs in its own Try so that cleanup continues past handles that are
            ' unopened or already closed. The original message is then rethrown.
            Try
                FileClose(nInputFN)

            Catch ex2 As Exception
            End Try

            Try
                FileClose(nOutputFN)

            Catch ex2 As Exception
            End Try

            Try
                FileClose(nAppendFN)

            Catch ex2 As Exception
            End Try

            Try
                fSiteListFile.Close()

            Catch ex2 As Exception
            End Try

            Throw New Exception(ex.Message)

        End Try

    End Sub

#End Region

#Region " Miscellaneous Procs "
    ''' <summary>
    ''' The value is trimmed, must then be exactly five characters long and pass IsNumeric, and must
    ''' contain no dot or minus sign. For example, 01234 passes, while -1234, 1.234 and " 1234"
    ''' (which is four characters after trimming) fail.
    ''' </summary>
    Public Function Is5DigitNumber(ByVal TestString As String) As Boolean

        TestString = Trim(TestString)
        If Len(TestString) = 5 And IsNumeric(TestString) And InStr(TestString, ".") = 0 And _
        InStr(TestString, "-") = 0 Then Return True

        Return False

    End Function

    Public Sub Usage()
        Console.WriteLine("Splits the input file into its constituent mail files.")
        Console.WriteLine()

        Console.WriteLine("Usage:")
        Console.WriteLine("SPLITMAIL [INPUTFILE=]filename [[MAILDIR=]dirname] [SITELIST=FALSE|TRUE]")
        Console.WriteLine("  [STORE=storenum] [FORMAT=TROVATO|ARS]")
        Console.WriteLine("SPLITMAIL [CMDFILE=textfile]")
        Console.WriteLine()

        Console.WriteLine("  [[INPUTFILE]=filename]  File whose mail records are to be split.")
        Console.WriteLine("                          The parameter name INPUTFILE need only be used if a")
        Console.WriteLine("                          command file is used.")
        Console.WriteLine("  [[MAILDIR]=dirname]     Destination for mail files and Sitelist file.  If not")
        Console.WriteLine("                          specified, the current directory is used.")
        Console.WriteLine("                          The parameter name MAILDIR need only be used if a")
        Console.WriteLine("                          command file is used.")
        Console.WriteLine("  [SITELIST=FALSE|TRUE]   Specifies whether to append a list of stores")
        Console.WriteLine("                          having mail to dirname\SITELIST.TXT.")
        Console.WriteLine("  [STORE=storenum]        Split a single store's mail as indicated by storenum.")
        Console.WriteLine()

        Console.WriteLine("  [FORMAT=TROVATO|ARS]    Mail record format.  TROVATO is the default.")
        Console.WriteLine()

        Console.WriteLine("  [CMDFILE=textfile]      Path to a text file containing command-line")
        Console.WriteLine("                          arguments.")
    End Sub
#End Region

End Module

''' <summary>
''' Holds one name and value pair from CmdLine parsing. GetCmdLineArgs compares Param
''' case-insensitively and copies Value into the matching module field.
''' </summary>
Public Structure CmdLineArgs
    Public Param As String
    Public Value As String
End Structure
