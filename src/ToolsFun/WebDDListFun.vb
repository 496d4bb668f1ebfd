Imports System.Web.UI.WebControls

Namespace Global.ToolsFun

    Public Class WebDDListFun

        ''' <summary>
        ''' Replaces the list's items with the table's rows: value from the first column (Code), text
        ''' from the second (Name). With firstText, an item of that text and value "" comes first.
        ''' The fourth to sixth arguments change nothing (no caller's use gives them a meaning).
        ''' </summary>
        Public Shared Sub SetItems(ByVal list As DropDownList, ByVal table As DataTable, Optional ByVal firstText As String = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal flag As Boolean = False)
            list.Items.Clear()
            If firstText IsNot Nothing Then AddItem(list.Items, "", firstText)
            For Each row As DataRow In table.Rows
                AddItem(list.Items, row(0), row(1))
            Next
        End Sub

        Public Shared Sub AddItem(ByVal items As ListItemCollection, ByVal value As Object, ByVal text As Object)
            items.Add(New ListItem(text & "", value & ""))
        End Sub

        ''' <summary>The index of the item with that value, -1 when there is none.</summary>
        Public Shared Function FindIdx(ByVal items As ListItemCollection, ByVal value As String) As Integer
            Return items.IndexOf(items.FindByValue(value))
        End Function

    End Class

End Namespace
