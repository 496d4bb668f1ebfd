Imports System.Data.SqlClient
Imports ToolsFun

Namespace Global.DB.SystemData.DAT

    Public Class SysDataDT

        ''' <summary>
        ''' The sysMenu row's fields by column name (PK_MnuNo, mnuMode, ...; names compared without
        ''' case), an empty list when there is no such row.
        ''' </summary>
        Public Shared Function GetMenuModeDT(ByVal menuID As String) As SortedList
            Dim cmd As New SqlCommand("SELECT * FROM sysMenu WHERE PK_MnuNo=@MnuNo", MsDbFun.NewConn())
            cmd.Parameters.AddWithValue("@MnuNo", menuID)
            Dim dt As DataTable = MsDbFun.GetDbTable(cmd)
            Dim list As New SortedList(StringComparer.OrdinalIgnoreCase)
            If dt.Rows.Count > 0 Then
                For Each col As DataColumn In dt.Columns
                    list(col.ColumnName) = dt.Rows(0)(col)
                Next
            End If
            Return list
        End Function

    End Class

End Namespace
