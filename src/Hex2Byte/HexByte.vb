Namespace Global.Hex2Byte
    ''' <summary>
    ''' Hex text and bytes, two upper-case digits a byte.
    ''' </summary>
    Public Class HexByte
        Public Shared Function HexToBytes(iHex As String) As Byte()
            ' One byte per two characters, so a trailing odd character is dropped. An empty string
            ' gives b(-1), an empty array, and the loop does not run.
            Dim b(Len(iHex) \ 2 - 1) As Byte
            For i As Integer = 0 To UBound(b)
                ' Mid is 1-based, so byte i reads characters 2i+1 and 2i+2. Convert.ToByte throws
                ' on a non-hex digit.
                b(i) = Convert.ToByte(Mid(iHex, i * 2 + 1, 2), 16)
            Next
            Return b
        End Function

        Public Shared Function BytesToHex(iBytes() As Byte) As String
            ' BitConverter gives "00-FF-10" in upper case; removing the dashes leaves "00FF10".
            Return BitConverter.ToString(iBytes).Replace("-", "")
        End Function
    End Class
End Namespace
