''' <summary>Amounts in words, and the decoding of values that the suite stores encrypted.</summary>
Public Module amtINwords
    ''' <summary>
    ''' Decrypts a stored value: hex pairs, each byte XOR-ed with the next character code of key
    ''' (cycling), read as UTF-8. Nothing, DBNull, "" or a value that is not such hex give "".
    ''' </summary>
    Public Function fndecript(ByVal value As Object, ByVal key As String) As String
        Dim s As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value).Trim())
        If s = "" OrElse s.Length Mod 2 <> 0 OrElse key = "" Then Return ""
        Dim bytes(s.Length \ 2 - 1) As Byte
        For i = 0 To bytes.Length - 1
            If Not Byte.TryParse(s.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber, Nothing, bytes(i)) Then Return ""
            bytes(i) = bytes(i) Xor CByte(AscW(key(i Mod key.Length)) And &HFF)
        Next
        Return Text.Encoding.UTF8.GetString(bytes)
    End Function

    Private ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
        "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
    Private ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}

    ''' <summary>
    ''' The amount in English words as written on a return, in the Indian scale:
    ''' "1234567.5" gives "Rupees Twelve Lakh Thirty Four Thousand Five Hundred Sixty Seven and Fifty Paise Only".
    ''' Nothing, "" or a value that is not a number give "".
    ''' </summary>
    Public Function SpellNumber(ByVal amount As String) As String
        Dim value As Decimal
        If amount Is Nothing OrElse Not Decimal.TryParse(amount.Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value) Then Return ""
        value = Math.Round(Math.Abs(value), 2, MidpointRounding.AwayFromZero)
        Dim rupees As Long = CLng(Math.Truncate(value))
        Dim paise As Integer = CInt((value - rupees) * 100)
        Dim words As String = If(rupees = 0, "Zero", Spell(rupees))
        If paise > 0 Then words &= " and " & Spell(paise) & " Paise"
        Return "Rupees " & words & " Only"
    End Function

    Private Function Spell(ByVal n As Long) As String
        Dim parts As New List(Of String)
        If n >= 10000000 Then parts.Add(Spell(n \ 10000000) & " Crore") : n = n Mod 10000000
        If n >= 100000 Then parts.Add(Spell(n \ 100000) & " Lakh") : n = n Mod 100000
        If n >= 1000 Then parts.Add(Spell(n \ 1000) & " Thousand") : n = n Mod 1000
        If n >= 100 Then parts.Add(Ones(CInt(n \ 100)) & " Hundred") : n = n Mod 100
        If n >= 20 Then parts.Add(Trim(Tens(CInt(n \ 10)) & " " & Ones(CInt(n Mod 10)))) : n = 0
        If n > 0 Then parts.Add(Ones(CInt(n)))
        Return String.Join(" ", parts)
    End Function
End Module
