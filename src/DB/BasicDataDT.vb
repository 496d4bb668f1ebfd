Imports System.Data.SqlClient
Imports ToolsFun

Namespace Global.DB.BasicData.DAT

    Public Class BasicDataDT

        ''' <summary>The units of codDepartName as Code and Name. No caller fills an argument.</summary>
        Public Shared Function GetDepDT(Optional ByVal arg1 As Object = Nothing, Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal arg6 As Object = Nothing, Optional ByVal arg7 As Object = Nothing, Optional ByVal arg8 As Object = Nothing) As DataTable
            Return MsDbFun.GetDbTable("SELECT dptCode AS Code, dptName AS Name FROM codDepartName ORDER BY dptCode")
        End Function

        ''' <summary>The teams of codTeam as Code and Name; only that team when teamNo is given.</summary>
        Public Shared Function GetTeamDT(Optional ByVal arg1 As Object = Nothing, Optional ByVal teamNo As String = Nothing) As DataTable
            Dim cmd As New SqlCommand("SELECT teamNo AS Code, teamName AS Name FROM codTeam", MsDbFun.NewConn())
            If teamNo <> "" Then
                cmd.CommandText &= " WHERE teamNo=@TeamNo"
                cmd.Parameters.AddWithValue("@TeamNo", teamNo)
            End If
            cmd.CommandText &= " ORDER BY teamNo"
            Return MsDbFun.GetDbTable(cmd)
        End Function

    End Class

End Namespace
