Namespace Global.ToolsFun

    ''' <summary>
    ''' An ArrayList of parameters that can also find, read, replace and remove entries by
    ''' ParameterName, ignoring case, so it can be passed to MsDbFun as an IDataParameterCollection.
    ''' </summary>
    Public Class DbClass

        ''' <summary>A list of parameters that MsDbFun puts on its command.</summary>
        Public Class ParameterCollection
            Inherits ArrayList
            Implements IDataParameterCollection

            Default Public Overloads Property Item(ByVal parameterName As String) As Object Implements IDataParameterCollection.Item
                Get
                    ' An unknown name gives index -1, and ArrayList's indexer then throws
                    ' ArgumentOutOfRangeException instead of returning Nothing.
                    Return MyBase.Item(IndexOf(parameterName))
                End Get
                Set(ByVal value As Object)
                    ' Replaces the stored parameter object itself, not its Value.
                    MyBase.Item(IndexOf(parameterName)) = value
                End Set
            End Property

            Public Overloads Function Contains(ByVal parameterName As String) As Boolean Implements IDataParameterCollection.Contains
                Return IndexOf(parameterName) >= 0
            End Function

            Public Overloads Function IndexOf(ByVal parameterName As String) As Integer Implements IDataParameterCollection.IndexOf
                For i As Integer = 0 To Count - 1
                    ' Each entry is cast to IDataParameter, so any other object in the list makes
                    ' name lookups throw; with duplicate names the first one wins.
                    If String.Equals(CType(MyBase.Item(i), IDataParameter).ParameterName, parameterName, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
                Return -1
            End Function

            Public Overloads Sub RemoveAt(ByVal parameterName As String) Implements IDataParameterCollection.RemoveAt
                RemoveAt(IndexOf(parameterName))
            End Sub
        End Class

    End Class

End Namespace
