' Runs SplitMail.exe under Mono as a user does, in a fresh folder, on input files each test writes.
Public Class SplitMailTests
    Implements IDisposable
    ''' <summary>
    ''' Five text records whose first five characters are the store. The tests expect the "X0042BAD"
    ''' line to reach no mail file, and the line with leading spaces to land in Mail00007.
    ''' </summary>
    Private Const TROVATO_INPUT As String = "00042AAA" & vbLf & "00042AAB" & vbLf & "00007BBB" & vbLf & "X0042BAD" & vbLf & "   00007CCC" & vbLf
    ''' <summary>
    ''' Each test instance gets its own random temporary folder, so tests never see each other's
    ''' files; Dispose removes the folder with everything inside it.
    ''' </summary>
    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(m_sDir, "out"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    Private Function Run(ByVal sArgs As String, ByRef sOutput As String) As Integer
        ' Only the executable path is quoted here and sArgs is appended as given, so tests that
        ' pass paths containing spaces must add their own quotes.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SplitMail.exe") & """ " & sArgs)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.WorkingDirectory = m_sDir
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Standard output is read to the end before WaitForExit; waiting first could block if
            ' the child fills the pipe buffer.
            sOutput = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Function Lines(ByVal sName As String) As String()
        Return File.ReadAllLines(Path.Combine(m_sDir, sName))
    End Function

    Private Sub Put(ByVal sName As String, ByVal data As Byte())
        File.WriteAllBytes(Path.Combine(m_sDir, sName), data)
    End Sub

    Private Sub Put(ByVal sName As String, ByVal sText As String)
        File.WriteAllText(Path.Combine(m_sDir, sName), sText)
    End Sub

    Private Function MailFiles() As String()
        ' The search covers subfolders too, so mail written to the folder root or to out/ both
        ' count; only bare file names are returned.
        Return Directory.GetFiles(m_sDir, "Mail*", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)).ToArray()
    End Function

    <Fact>
    Public Sub HelpPrintsUsageAndWritesNothing()
        Dim sOut As String = ""
        For Each sArg As String In {"/?", "?", "-?"}
            Assert.Equal(0, Run(sArg, sOut))
            Assert.Contains("SPLITMAIL [CMDFILE=textfile]", sOut)
        Next
        ' Nothing was put in the folder, so any file at all would mean a help request wrote
        ' output.
        Assert.Empty(Directory.GetFiles(m_sDir, "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub SplitsTrovatoByStoreIntoCurrentFolder()
        Dim sOut As String = ""
        Put("in.txt", TROVATO_INPUT)
        ' With no mail directory argument, the mail files are expected in the working folder,
        ' which is m_sDir itself.
        Assert.Equal(0, Run("in.txt", sOut))
        Assert.Equal({"00042AAA", "00042AAB"}, Lines("Mail00042"))
        Assert.Equal({"00007BBB", "00007CCC"}, Lines("Mail00007"))
        ' The regex fixes the report order as store 42 then store 7, the order in which each store
        ' first appears in the input.
        Assert.Matches("Wrote 2 records to \S*Mail00042\s+Wrote 2 records to \S*Mail00007\s*$", sOut)
    End Sub

    <Fact>
    Public Sub StoreFilterIsPaddedAndWritesOneStore()
        Dim sOut As String = ""
        Put("in.txt", TROVATO_INPUT)
        ' STORE=42 must select the file named Mail00042, so the store value is matched zero-padded
        ' to five digits.
        Assert.Equal(0, Run("in.txt out STORE=42", sOut))
        Assert.Equal({"Mail00042"}, MailFiles())
    End Sub

    <Fact>
    Public Sub SiteListAppendsStoresWritten()
        Dim sOut As String = ""
        Put("in.txt", TROVATO_INPUT)
        Put("out/SiteList.txt", "11111" & vbLf)
        Assert.Equal(0, Run("in.txt out SITELIST=true", sOut))
        ' The existing entry is kept, and the written stores follow in order of first appearance.
        Assert.Equal({"11111", "00042", "00007"}, Lines("out/SiteList.txt"))
    End Sub

    <Fact>
    Public Sub AppendFileFollowsEveryStoreWithItsStore()
        Dim sOut As String = ""
        Put("in.txt", TROVATO_INPUT)
        Put("app.txt", "99999HELLO" & vbLf & "X" & vbLf)
        Assert.Equal(0, Run("in.txt out APPENDFILE=app.txt", sOut))
        ' Each store's lines are followed by the append file with its first five characters
        ' replaced by the store. "99999HELLO" becomes "00042HELLO", and "X", shorter than five
        ' characters, becomes just "00042".
        Assert.Equal({"00042AAA", "00042AAB", "00042HELLO", "00042"}, Lines("out/Mail00042"))
        Assert.Equal({"00007BBB", "00007CCC", "00007HELLO", "00007"}, Lines("out/Mail00007"))
        Assert.Contains("Wrote 4 records to", sOut)
    End Sub

    <Fact>
    Public Sub CommandFileValuesWinOverCommandLine()
        Dim sOut As String = ""
        Put("in.txt", TROVATO_INPUT)
        Put("cmd.txt", "INPUTFILE=in.txt" & vbCrLf & "MAILDIR=out STORE=42" & vbCrLf)
        ' The command line asks for store 7 but the file says 42. Only Mail00042 may exist, so
        ' values from the file must win.
        Assert.Equal(0, Run("CMDFILE=cmd.txt STORE=7", sOut))
        Assert.Equal({"Mail00042"}, MailFiles())
    End Sub

    <Fact>
    Public Sub PositionalArgumentsTakeQuotedPathWithSpace()
        Dim sOut As String = ""
        Put("my mail.txt", TROVATO_INPUT)
        Assert.Equal(0, Run("""my mail.txt"" out", sOut))
        Assert.Equal({"00007BBB", "00007CCC"}, Lines("out/Mail00007"))
    End Sub

    <Fact>
    Public Sub SplitsArsRecordsWithSiteListAndAppendFile()
        Dim sOut As String = ""
        Dim input As New List(Of Byte)
        ' Each ARS record is 4 zero bytes, a 4-byte EBCDIC store, two flag bytes and a 256-byte
        ' payload, 266 bytes in all. The 0007 record with flags FF FF and the 0A07 record are
        ' expected to be left out.
        For Each r In {Tuple.Create("0042", &H0, "1"c), Tuple.Create("0042", &H0, "2"c), Tuple.Create("0007", &HFF, "X"c),
                       Tuple.Create("0A07", &H0, "Y"c), Tuple.Create("0007", &H0, "3"c)}
            input.AddRange(New Byte() {0, 0, 0, 0})
            input.AddRange(Text.Encoding.GetEncoding(37).GetBytes(r.Item1))
            input.AddRange(New Byte() {CByte(r.Item2), &HFF})
            input.AddRange(Payload(r.Item3))
        Next
        Put("in.ars", input.ToArray())
        Put("app.ars", Payload("Z"c))
        Assert.Equal(0, Run("INPUTFILE=in.ars MAILDIR=out FORMAT=ars SITELIST=TRUE APPENDFILE=app.ars", sOut))
        ' Output files hold payloads only, with headers stripped; the append payload follows each
        ' store, and the four-digit store 0042 names Mail00042.
        Assert.Equal(Payload("1"c).Concat(Payload("2"c)).Concat(Payload("Z"c)), File.ReadAllBytes(Path.Combine(m_sDir, "out/Mail00042")))
        Assert.Equal(Payload("3"c).Concat(Payload("Z"c)), File.ReadAllBytes(Path.Combine(m_sDir, "out/Mail00007")))
        Assert.Equal({"00042", "00007"}, Lines("out/SiteList.txt"))
    End Sub

    Private Shared Function Payload(ByVal c As Char) As Byte()
        ' 256 copies of the character's code, one ARS payload.
        Return Enumerable.Repeat(CByte(AscW(c)), 256).ToArray()
    End Function

    ''' <summary>
    ''' The empty message in the last case checks only the "Error ! " prefix. TrimStart allows
    ''' leading whitespace before the error text.
    ''' </summary>
    <Theory>
    <InlineData("nothere.txt", "Input file not found nothere.txt")>
    <InlineData("in.txt FORMAT=XYZ", "Invalid format XYZ")>
    <InlineData("in.txt STORE=4A", "Invalid store 4A")>
    <InlineData("in.txt nodir", "Invalid mail directory nodir")>
    <InlineData("in.txt FORMAT=ARS", "Bad input file in.txt")>
    <InlineData("CMDFILE=nothere.cmd", "")>
    Public Sub ErrorsPrintMessageAndExitWithOne(ByVal sArgs As String, ByVal sMessage As String)
        Dim sOut As String = ""
        Put("in.txt", TROVATO_INPUT)
        Assert.Equal(1, Run(sArgs, sOut))
        Assert.StartsWith("Error ! " & sMessage, sOut.TrimStart())
        ' No mail file may be left behind after any error.
        Assert.Empty(MailFiles())
    End Sub

    <Fact>
    Public Sub ParsesQuotesFirstEqualsAndPositions()
        ' The double space yields no empty argument, quotes stay in values, and A=b=c splits only
        ' at the first "=".
        Dim a As CmdLineArgs() = CmdLine.ParseCommandLine("""my mail.txt""  out A=b=c INPUTFILE=""x y""")
        Assert.Equal(4, UBound(a))
        Assert.Equal({"P1", """my mail.txt""", "P2", "out", "A", "b=c", "INPUTFILE", """x y"""},
                     {a(1).Param, a(1).Value, a(2).Param, a(2).Value, a(3).Param, a(3).Value, a(4).Param, a(4).Value})
        Put("cmd.txt", "CMDFILE=x" & vbCrLf & "in.txt" & vbLf)
        a = CmdLine.ParseCommandFile(Path.Combine(m_sDir, "cmd.txt"))
        Assert.Equal(2, UBound(a))
        ' The named CMDFILE entry takes slot 1, so "in.txt" is P2: positions count every argument,
        ' not just unnamed ones.
        Assert.Equal({"P2", "in.txt"}, {a(2).Param, a(2).Value})
    End Sub

    <Fact>
    Public Sub ConvertsEbcdicStoreAndFlag()
        Assert.Equal("09A ", Convert.EBDtoASC(Chr(&HF0)) & Convert.EBDtoASC(Chr(&HF9)) & Convert.EBDtoASC(Chr(&HC1)) & Convert.EBDtoASC(Chr(&H40)))
        Assert.Equal(&HFFFF, Convert.EBDtoInt(&HFF, &HFF))
        ' 1 * 256 + 2 = 258, which is &H102.
        Assert.Equal(&H102, Convert.EBDtoInt(1, 2))
    End Sub
End Class
