Module CmdLine
    ''' <summary>
    ''' Splits a command line at spaces; a double-quoted stretch stays one argument and keeps its
    ''' quotes. The result starts at index 1. NAME=VALUE is split at the first "=", and an argument
    ''' without "=" is named "P" and its position, so the second argument is P2.
    ''' </summary>
    Public Function ParseCommandLine(ByVal sCommand As String) As CmdLineArgs()
        Dim cmdargs(0) As CmdLineArgs
        Dim sArg As String = ""
        Dim bQuoted As Boolean = False
        Dim nEquals As Integer

        For Each ch As Char In sCommand & " "
            If ch = """"c Then bQuoted = Not bQuoted
            If ch = " "c And Not bQuoted Then
                If sArg <> "" Then
                    ReDim Preserve cmdargs(UBound(cmdargs) + 1)
                    nEquals = InStr(sArg, "=")
                    If nEquals > 0 Then
                        cmdargs(UBound(cmdargs)).Param = Left(sArg, nEquals - 1)
                        cmdargs(UBound(cmdargs)).Value = Mid(sArg, nEquals + 1)
                    Else
                        cmdargs(UBound(cmdargs)).Param = "P" & UBound(cmdargs)
                        cmdargs(UBound(cmdargs)).Value = sArg
                    End If
                    sArg = ""
                End If
            Else
                sArg &= ch
            End If
        Next

        Return cmdargs
    End Function

    ''' <summary>
    ''' Parses a file of command-line arguments by the same rules; its line breaks count as spaces.
    ''' </summary>
    Public Function ParseCommandFile(ByVal sFile As String) As CmdLineArgs()
        Return ParseCommandLine(IO.File.ReadAllText(sFile).Replace(vbCr, " ").Replace(vbLf, " "))
    End Function
End Module
