Imports System.Globalization

Namespace Global.DB.Base.BIZ

    Public Class BaseBiz

        ''' <summary>
        ''' The Republic of China date "yyy/MM/dd" of a Western date: "2024/5/1" gives "113/05/01".
        ''' Also reads the text of a Date; "" when the text is no date (an empty grid cell).
        ''' </summary>
        Public Shared Function WDateToCDate(ByVal westernDate As String) As String
            Dim d As Date
            If Not ToolsFun.WebDateFun.TryParse(westernDate, 1, d) Then Return ""
            Return (d.Year - 1911).ToString("000") & d.ToString("/MM/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The number in Chinese numerals: 113 gives 一百一十三, 105 gives 一百零五, 12 gives 十二.</summary>
        Public Shared Function WNumToCNum(ByVal number As Integer) As String
            Const digits As String = "零一二三四五六七八九"
            Dim units As String() = {"", "十", "百", "千"}
            If number = 0 Then Return "零"
            Dim s As String = number.ToString()
            Dim result As String = ""
            Dim zero As Boolean = False
            For i As Integer = 0 To s.Length - 1
                Dim n As Integer = AscW(s(i)) - AscW("0"c)
                If n = 0 Then
                    zero = True
                Else
                    If zero Then result &= "零"
                    zero = False
                    result &= digits(n) & units(s.Length - 1 - i)
                End If
            Next
            If result.StartsWith("一十") Then result = result.Substring(1)
            Return result
        End Function

    End Class

End Namespace
