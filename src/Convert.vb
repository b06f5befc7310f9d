Module Convert
    ''' <summary>
    ''' Returns the character that one EBCDIC byte (code page 037), passed as Chr of that byte,
    ''' stands for. &HF0 to &HF9 give "0" to "9".
    ''' </summary>
    Public Function EBDtoASC(ByVal sEBCDIC As String) As String
        Return System.Text.Encoding.GetEncoding(37).GetString(New Byte() {CByte(Asc(sEBCDIC))})
    End Function

    ''' <summary>
    ''' Two header bytes as one unsigned 16-bit number, the first byte high.
    ''' </summary>
    Public Function EBDtoInt(ByVal b1 As Byte, ByVal b2 As Byte) As Integer
        Return b1 * 256 + b2
    End Function
End Module
