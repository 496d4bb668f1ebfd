Imports System.Data.SqlClient
Imports ToolsFun

Namespace Global.DB.LSBAct.DAT

    Public Class BaseCodeDT

        ''' <summary>
        ''' The plans of codPlanCode in the code version of the year (of dateText's year, or this
        ''' working year, when 0) as Code ("115:5101", version, joinCodeFlag and plan code) and
        ''' Name. dateText keeps the plans valid on that date; levelStr filters the level as
        ''' GetLastPlanCodeSQL reads it (a number is a minimum level, other text is an operator and
        ''' value such as "&lt;=4"). getFlag 2 also admits a plan through a child plan that passes.
        ''' Arguments 1, 3, 4 and 8 keep their positions; no caller gives them a meaning.
        ''' </summary>
        Public Shared Function GetDepPlanDT(Optional ByVal arg1 As Object = Nothing, Optional ByVal year As Integer = 0, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal dateText As String = Nothing, Optional ByVal levelStr As String = Nothing, Optional ByVal joinCodeFlag As String = ":", Optional ByVal flag As Boolean = False, Optional ByVal getFlag As Integer = 1) As DataTable
            If year = 0 Then year = WebDateFun.GetWorkCYear(dateText, 0)
            Dim cmd As New SqlCommand()
            cmd.Connection = MsDbFun.NewConn()
            cmd.Parameters.AddWithValue("@Year", year)
            cmd.Parameters.AddWithValue("@Prefix", year & joinCodeFlag)
            Dim sql As String = "SELECT @Prefix + A.plnPlanCode AS Code, A.plnPlanCode + ' ' + A.plnPlanName AS Name FROM codPlanCode A" & _
                                " WHERE A.codCodeVer=@Year AND (" & ValidWhere(cmd, "A", "pln", dateText, levelStr)
            If getFlag = 2 Then
                sql &= " OR EXISTS (SELECT 1 FROM codPlanCode B WHERE B.codCodeVer=A.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%' AND " & _
                       ValidWhere(cmd, "B", "pln", dateText, levelStr) & ")"
            End If
            cmd.CommandText = sql & ") ORDER BY A.plnPlanCode"
            Return MsDbFun.GetDbTable(cmd)
        End Function

        ''' <summary>
        ''' SELECT selectField FROM codOutlayCode A, in the code version of the year (0 for every
        ''' version), valid on dateText, at levelStr's level, with the caller's filter text (which
        ''' starts with " And "). Arguments 3, 4, 5, 8, 9 and 10 keep their positions: the callers
        ''' write the select list and the filter themselves.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(Optional ByVal selectField As String = Nothing, Optional ByVal year As Integer = 0, Optional ByVal arg3 As Object = Nothing, Optional ByVal planCode As String = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal dateText As String = Nothing, Optional ByVal levelStr As String = Nothing, Optional ByVal joinCodeFlag As String = ":", Optional ByVal flag As Boolean = False, Optional ByVal arg10 As Object = Nothing, Optional ByVal filter As String = Nothing) As DataTable
            Dim cmd As New SqlCommand()
            cmd.Connection = MsDbFun.NewConn()
            Dim sql As String = "SELECT " & selectField & " FROM codOutlayCode A WHERE " & ValidWhere(cmd, "A", "oul", dateText, levelStr)
            If year <> 0 Then
                sql &= " AND A.codCodeVer=@Year"
                cmd.Parameters.AddWithValue("@Year", year)
            End If
            cmd.CommandText = sql & filter & " ORDER BY 1"
            Return MsDbFun.GetDbTable(cmd)
        End Function

        ' The date and level conditions on the code table alias t (column prefix p); their
        ' parameters are added to cmd once.
        Private Shared Function ValidWhere(ByVal cmd As SqlCommand, ByVal t As String, ByVal p As String, ByVal dateText As String, ByVal levelStr As String) As String
            Dim where As String = "1=1"
            Dim day As String = WebDateFun.StrToDate(dateText, 1)
            If day IsNot Nothing Then
                where &= String.Format(" AND ({0}.{1}CreateDate IS NULL OR {0}.{1}CreateDate<=@Date) AND ({0}.{1}StopFlag IS NULL OR {0}.{1}StopFlag<>'Y' OR {0}.{1}StopDate>@Date)", t, p)
                If Not cmd.Parameters.Contains("@Date") Then cmd.Parameters.Add("@Date", SqlDbType.DateTime).Value = CDate(day)
            End If
            If levelStr <> "" Then
                If StrFun.atoi(levelStr) <> 0 Then
                    where &= String.Format(" AND {0}.{1}Level>=@Level", t, p)
                    If Not cmd.Parameters.Contains("@Level") Then cmd.Parameters.AddWithValue("@Level", StrFun.atoi(levelStr))
                Else
                    where &= String.Format(" AND {0}.{1}Level {2}", t, p, levelStr)
                End If
            End If
            Return where
        End Function

    End Class

End Namespace
