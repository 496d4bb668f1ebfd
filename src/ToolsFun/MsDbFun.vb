Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.ToolsFun

    ''' <summary>
    ''' Database calls on the "InspectDB" connection string. A connection that comes in closed is
    ''' opened for the call and closed again; one that comes in open (perhaps inside a transaction)
    ''' is used as it is and left open.
    ''' </summary>
    Public Class MsDbFun

        ''' <summary>
        ''' Gives a new, unopened connection on each call, and the caller owns it; Run opens and
        ''' closes it around a single query, so work that needs one open connection or a transaction
        ''' must open it first.
        ''' </summary>
        Public Shared Function NewConn() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("InspectDB").ConnectionString)
        End Function

        Public Shared Sub CloseConn(ByVal conn As SqlConnection)
            ' Dispose also closes an open connection, so this works in either state; Nothing is
            ' ignored.
            If conn IsNot Nothing Then conn.Dispose()
        End Sub

        ''' <summary>First column of the first row; Nothing when there is none or it is NULL.</summary>
        Public Shared Function GetDbVal(ByVal sql As String, Optional ByVal parameters As IDataParameterCollection = Nothing, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal tran As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As Object
            ' Goes through RunText, which makes and disposes its own connection when conn is
            ' Nothing.
            Return RunText(sql, parameters, conn, tran, timeout, AddressOf Scalar)
        End Function

        Public Shared Function GetDbVal(ByVal cmd As SqlCommand, Optional ByVal parameters As IDataParameterCollection = Nothing, Optional ByVal tran As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As Object
            ' Uses cmd.Connection as it stands. The parameters added to cmd stay there after the
            ' call, and SqlClient won't add a SqlParameter to a second command while it is still
            ' in this one.
            Return Run(cmd, parameters, tran, timeout, AddressOf Scalar)
        End Function

        Public Shared Function GetDbTable(ByVal sql As String, Optional ByVal parameters As IDataParameterCollection = Nothing, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal tran As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As DataTable
            Return RunText(sql, parameters, conn, tran, timeout, AddressOf Table)
        End Function

        Public Shared Function GetDbTable(ByVal cmd As SqlCommand, Optional ByVal parameters As IDataParameterCollection = Nothing, Optional ByVal tran As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As DataTable
            Return Run(cmd, parameters, tran, timeout, AddressOf Table)
        End Function

        Private Shared Function Scalar(ByVal cmd As SqlCommand) As Object
            Dim value As Object = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when there is no row and DBNull for a NULL value; both
            ' come back as Nothing, so callers can't tell them apart.
            If TypeOf value Is DBNull Then Return Nothing
            Return value
        End Function

        Private Shared Function Table(ByVal cmd As SqlCommand) As DataTable
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(cmd)
                ' Run has already opened the connection, so Fill runs on it and leaves it open;
                ' closing it stays with Run.
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ' Without a connection the text runs on a new one, which is disposed afterwards.
        Private Shared Function RunText(Of T)(ByVal sql As String, ByVal parameters As IDataParameterCollection, ByVal conn As SqlConnection, ByVal tran As SqlTransaction, ByVal timeout As Integer, ByVal work As Func(Of SqlCommand, T)) As T
            ' Set only when this call makes the connection, so a connection passed in by the
            ' caller is never disposed here.
            Dim ownConn As SqlConnection = Nothing
            If conn Is Nothing Then
                ownConn = NewConn()
                conn = ownConn
            End If
            Using cmd As New SqlCommand(sql, conn)
                Try
                    Return Run(cmd, parameters, tran, timeout, work)
                Finally
                    ' The parameters may be handed to another command afterwards.
                    cmd.Parameters.Clear()
                    If ownConn IsNot Nothing Then ownConn.Dispose()
                End Try
            End Using
        End Function

        Private Shared Function Run(Of T)(ByVal cmd As SqlCommand, ByVal parameters As IDataParameterCollection, ByVal tran As SqlTransaction, ByVal timeout As Integer, ByVal work As Func(Of SqlCommand, T)) As T
            If parameters IsNot Nothing Then
                ' Every element must be a SqlParameter, or the loop's cast throws
                ' InvalidCastException.
                For Each p As SqlParameter In parameters
                    cmd.Parameters.Add(p)
                Next
            End If
            ' SqlClient requires the transaction to belong to cmd's connection and throws when the
            ' command runs otherwise.
            If tran IsNot Nothing Then cmd.Transaction = tran
            ' The default -1 keeps the command's own timeout; 0 means no limit in SqlClient.
            If timeout >= 0 Then cmd.CommandTimeout = timeout
            ' Checked before opening so that the Finally below closes only what this call opened,
            ' even when work throws.
            Dim opened As Boolean = cmd.Connection.State = ConnectionState.Closed
            If opened Then cmd.Connection.Open()
            Try
                Return work(cmd)
            Finally
                If opened Then cmd.Connection.Close()
            End Try
        End Function

    End Class

End Namespace
