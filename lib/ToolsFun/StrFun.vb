''' <summary>String helpers.</summary>
Public NotInheritable Class StrFun

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The whole number at the start of value, C atoi style: leading blanks and one sign are
    ''' allowed, reading stops at the first non-digit, and 0 comes back when there is no digit.
    ''' "113:04" gives 113, " = 1" gives 0; a number is read from its text. Values beyond the
    ''' Integer range are clamped to it.
    ''' </summary>
    Public Shared Function atoi(ByVal value As Object) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0
        Dim s As String = CStr(value).TrimStart()
        Dim i As Integer = 0
        Dim negative As Boolean = False
        If s.Length > 0 AndAlso (s(0) = "-"c OrElse s(0) = "+"c) Then
            negative = s(0) = "-"c
            i = 1
        End If
        Dim n As Long = 0
        While i < s.Length AndAlso s(i) >= "0"c AndAlso s(i) <= "9"c
            If n <= Integer.MaxValue Then n = n * 10 + AscW(s(i)) - AscW("0"c)
            i += 1
        End While
        If negative Then n = -n
        Return CInt(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, n)))
    End Function

End Class
