Imports System.Globalization

''' <summary>
''' How StrToDate reads its text. ZH_TW, the Taiwan (ROC) reading, is the default one: a year
''' below 1000 is a ROC year (Gregorian - 1911) and the text must hold a whole date.
''' </summary>
Public Enum Caccount
    ZH_TW = 0
End Enum

''' <summary>
''' Date text of the pages (ROC dates such as "113/06/30", "113/6/1" or "1130630") to and from the
''' Gregorian "yyyy/MM/dd" text that goes to SQL Server. A year of four digits (1000 or more) is
''' taken as Gregorian, so "2024/6/30" is accepted as well.
''' </summary>
Public NotInheritable Class WebDateFun

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The Gregorian "yyyy/MM/dd" text of dateText, or Nothing when it is empty or not a date
    ''' (callers test the result with "&lt;&gt; Nothing" or append "" to it). dayFill says what a
    ''' text without a day means: 0 (Caccount.ZH_TW) - not a date; 1 - the first day of the month
    ''' (or 1 January when only a year is given), used for the start of a range; 31 - the last day
    ''' of the month (or 31 December), used for the end of a range.
    ''' </summary>
    Public Shared Function StrToDate(ByVal dateText As String, Optional ByVal dayFill As Integer = 0) As String
        Dim d As Date
        If Not TryParseDate(dateText, dayFill, d) Then Return Nothing
        Return d.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' StrToDate as an SQL expression to splice into SQL text: the quoted date ('2024/06/30') or
    ''' NULL when the text is empty or not a date.
    ''' </summary>
    Public Shared Function StrToDateSQL(ByVal dateText As String, Optional ByVal dayFill As Integer = 0) As String
        Dim s As String = StrToDate(dateText, dayFill)
        If s Is Nothing Then Return "NULL"
        Return "'" & s & "'"
    End Function

    ''' <summary>
    ''' The ROC year of dateText (the first date of a "start,end" pair); without a readable date,
    ''' the working year: the session's Default_Year when the user is signed in, else the current
    ''' year. dayFill as in StrToDate.
    ''' </summary>
    Public Shared Function GetWorkCYear(Optional ByVal dateText As String = Nothing, Optional ByVal dayFill As Integer = 0) As Integer
        Dim d As Date
        If dateText IsNot Nothing AndAlso TryParseDate(dateText.Split(","c)(0), dayFill, d) Then Return d.Year - 1911
        Dim ctx As HttpContext = HttpContext.Current
        If ctx IsNot Nothing AndAlso ctx.Session IsNot Nothing Then
            Dim y As Integer
            If Integer.TryParse(ctx.Session("Default_Year") & "", y) AndAlso y > 0 Then Return y
        End If
        Return Date.Today.Year - 1911
    End Function

    ''' <summary>
    ''' Reads "y/m/d", "y/m" or "y" (separators / - . ; a time after a blank is ignored) or digits
    ''' only: yyyyMMdd (8), yyyMMdd (7), yyMMdd (6), yyyMM (5), yyyy or a ROC year (4 or fewer).
    ''' </summary>
    Private Shared Function TryParseDate(ByVal text As String, ByVal dayFill As Integer, ByRef result As Date) As Boolean
        text = (text & "").Trim()
        If text.IndexOf(" "c) > 0 Then text = text.Substring(0, text.IndexOf(" "c))
        If text = "" Then Return False
        Dim parts() As String = text.Split("/"c, "-"c, "."c)
        If parts.Length = 1 Then
            Select Case text.Length
                Case 8 : parts = New String() {text.Substring(0, 4), text.Substring(4, 2), text.Substring(6, 2)}
                Case 7 : parts = New String() {text.Substring(0, 3), text.Substring(3, 2), text.Substring(5, 2)}
                Case 6 : parts = New String() {text.Substring(0, 2), text.Substring(2, 2), text.Substring(4, 2)}
                Case 5 : parts = New String() {text.Substring(0, 3), text.Substring(3, 2)}
            End Select
        End If
        If parts.Length > 3 Then Return False
        Dim n(2) As Integer
        For i As Integer = 0 To parts.Length - 1
            If parts(i) = "" OrElse Not Integer.TryParse(parts(i), NumberStyles.None, CultureInfo.InvariantCulture, n(i)) Then Return False
        Next
        Dim year As Integer = If(n(0) >= 1000, n(0), n(0) + 1911)
        If n(0) < 1 OrElse year > 9999 Then Return False
        Dim month As Integer = n(1), day As Integer = n(2)
        If parts.Length < 3 Then
            If dayFill <> 1 AndAlso dayFill <> 31 Then Return False
            If parts.Length = 1 Then month = If(dayFill = 1, 1, 12)
        End If
        If month < 1 OrElse month > 12 Then Return False
        If parts.Length < 3 Then day = If(dayFill = 1, 1, Date.DaysInMonth(year, month))
        If day < 1 OrElse day > Date.DaysInMonth(year, month) Then Return False
        result = New Date(year, month, day)
        Return True
    End Function

End Class
