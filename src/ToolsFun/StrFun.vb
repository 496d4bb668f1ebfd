Namespace Global.ToolsFun

    Public Class StrFun

        ''' <summary>
        ''' The whole number at the start of the text after any spaces, 0 when there is none:
        ''' "112:04" gives 112, "&lt;=4" and " = 1" give 0.
        ''' </summary>
        Public Shared Function atoi(ByVal text As String) As Integer
            If text Is Nothing Then Return 0
            Dim s As String = text.TrimStart()
            Dim sign As Integer = 1
            Dim i As Integer = 0
            If s.Length > 0 AndAlso (s(0) = "-"c OrElse s(0) = "+"c) Then
                If s(0) = "-"c Then sign = -1
                i = 1
            End If
            Dim n As Integer = 0
            While i < s.Length AndAlso s(i) >= "0"c AndAlso s(i) <= "9"c
                n = n * 10 + AscW(s(i)) - AscW("0"c)
                i += 1
            End While
            Return sign * n
        End Function

    End Class

End Namespace
