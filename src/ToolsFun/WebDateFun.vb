Imports System.Globalization

Namespace Global.ToolsFun

    Public Class WebDateFun

        ''' <summary>
        ''' The Western date "yyyy/MM/dd" of a date typed on the Republic of China calendar
        ''' ("113/05/01" gives "2024/05/01", "113/02" with defaultDay 31 gives "2024/02/29") or in the
        ''' Western calendar, including the text of a Date in the current culture. A day past the end
        ''' of the month gives the month's last day. Nothing for empty or unreadable text.
        ''' </summary>
        Public Shared Function StrToDate(ByVal dateText As String, Optional ByVal defaultDay As Integer = 1) As String
            Dim d As Date
            If Not TryParse(dateText, defaultDay, d) Then Return Nothing
            Return d.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The Republic of China year of the date; of today when the text is Nothing or unreadable.</summary>
        Public Shared Function GetWorkCYear(ByVal dateText As String, Optional ByVal flag As Integer = 0) As Integer
            Dim d As Date
            If Not TryParse(dateText, 1, d) Then d = Date.Today
            Return d.Year - 1911
        End Function

        Friend Shared Function TryParse(ByVal dateText As String, ByVal defaultDay As Integer, ByRef result As Date) As Boolean
            If dateText Is Nothing OrElse dateText.Trim() = "" Then Return False
            Dim parts As String() = dateText.Trim().Split("/"c, "-"c, "."c)
            Dim n(2) As Integer
            Dim numeric As Boolean = parts.Length = 2 OrElse (parts.Length = 3 AndAlso parts(2).Length <= 2)
            For i As Integer = 0 To parts.Length - 1
                If Not numeric Then Exit For
                numeric = Integer.TryParse(parts(i), NumberStyles.None, CultureInfo.InvariantCulture, n(i))
            Next
            ' Anything else (such as a Date's text with the year last, or with a time) is read in
            ' the current culture.
            If Not numeric Then Return Date.TryParse(dateText, result)
            If parts.Length = 2 Then n(2) = defaultDay
            If n(0) < 1000 Then n(0) += 1911
            If n(0) > 9999 OrElse n(1) < 1 OrElse n(1) > 12 OrElse n(2) < 1 Then Return False
            result = New Date(n(0), n(1), Math.Min(n(2), Date.DaysInMonth(n(0), n(1))))
            Return True
        End Function

    End Class

End Namespace
