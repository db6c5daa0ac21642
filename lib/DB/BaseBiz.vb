Imports System.Globalization

Namespace Base.BIZ

    ''' <summary>
    ''' Date and number text for the ROC (Minguo) calendar, where the year is the Gregorian year
    ''' minus 1911.
    ''' </summary>
    Public NotInheritable Class BaseBiz

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Western date text (or a date value) to ROC text "yyy/MM/dd" with a three-digit year,
        ''' e.g. "2010/5/1" gives "099/05/01" and "2024/2/29" gives "113/02/29". Text whose year
        ''' is already below 1912 is taken as ROC and only padded. Empty or unreadable input
        ''' gives "".
        ''' </summary>
        Public Shared Function WDateToCDate(ByVal westernDate As String) As String
            Dim d As Date
            Dim rocYear As Integer
            If Not DateText.TryRead(westernDate, d, rocYear) Then Return ""
            Return rocYear.ToString("000") & "/" & d.Month.ToString("00") & "/" & d.Day.ToString("00")
        End Function

        ''' <summary>
        ''' A number in Chinese numerals, as the report headings spell the ROC year:
        ''' 113 gives "一百一十三", 101 gives "一百零一", 100 gives "一百", 10 gives "十".
        ''' </summary>
        Public Shared Function WNumToCNum(ByVal n As Integer) As String
            Dim digits As String = "零一二三四五六七八九"
            Dim units() As String = {"", "十", "百", "千"}
            If n = 0 Then Return "零"
            If n < 0 Then Return "負" & WNumToCNum(-n)
            If n >= 10000 Then
                Dim low As Integer = n Mod 10000
                Dim rest As String = WNumToCNum(n \ 10000) & "萬"
                If low = 0 Then Return rest
                Return rest & If(low < 1000, "零", "") & WNumToCNum(low)
            End If
            Dim s As String = ""
            Dim zeroPending As Boolean = False
            For pos As Integer = 3 To 0 Step -1
                Dim digit As Integer = (n \ CInt(10 ^ pos)) Mod 10
                If digit = 0 Then
                    If s <> "" Then zeroPending = True
                Else
                    If zeroPending Then s &= "零" : zeroPending = False
                    ' A leading ten is read "十", not "一十" (10 to 19 alone).
                    If Not (pos = 1 AndAlso digit = 1 AndAlso s = "") Then s &= digits(digit)
                    s &= units(pos)
                End If
            Next
            Return s
        End Function

    End Class

End Namespace

''' <summary>
''' Reads date text in the forms this system uses: ROC "113/5/1" or "113.05.01", Western
''' "2024/5/1" or "2024-05-01", or the text of a date value.
''' </summary>
Friend Module DateText

    ''' <summary>True when the text holds a date; d is the Western date and rocYear its ROC year.</summary>
    Friend Function TryRead(ByVal text As String, ByRef d As Date, ByRef rocYear As Integer) As Boolean
        text = Trim(text & "")
        If text = "" Then Return False
        Dim parts() As String = text.Split(" "c, "T"c)(0).Split("/"c, "-"c, "."c)
        Try
            If parts.Length = 3 AndAlso IsNumeric(parts(0)) AndAlso IsNumeric(parts(1)) AndAlso IsNumeric(parts(2)) _
                AndAlso parts(2).Length <= 2 Then
                ' Year first: 1 to 3 digits is an ROC year, 4 a Western one.
                Dim y As Integer = CInt(parts(0))
                d = New Date(If(parts(0).Length <= 3, y + 1911, y), CInt(parts(1)), CInt(parts(2)))
            ElseIf Not Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, d) _
                AndAlso Not Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return False
            End If
        Catch ex As ArgumentOutOfRangeException
            Return False
        End Try
        rocYear = d.Year - 1911
        Return rocYear > 0
    End Function

    ''' <summary>A date value, or ROC or Western date text, as "yyyy/MM/dd" (Western); "" when unreadable.</summary>
    Friend Function ToWestern(ByVal value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        Dim d As Date
        Dim rocYear As Integer
        If Not TryRead(value & "", d, rocYear) Then Return ""
        Return d.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function

End Module
