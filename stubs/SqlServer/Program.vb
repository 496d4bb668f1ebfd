' A stand-in for Microsoft SQL Server that serves only the T-SQL this project sends: a TDS 7.4 listener on
' loopback for System.Data.SqlClient that rewrites each statement and runs it on PostgreSQL.
' Settings: SQLSERVER_PORT (default 14330), SQLSERVER_PG (Npgsql connection string).
' "--load file..." runs SQL files (SQL Server DDL and INSERTs) through the same rewrite and exits.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim pg = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), "Host=127.0.0.1;Port=5432;Database=inspect;Username=inspect;Password=inspect")
        If args.Length > 0 AndAlso args(0) = "--load" Then
            Try
                Using c As New NpgsqlConnection(pg)
                    c.Open()
                    Helpers(c)
                    For Each f In args.Skip(1)
                        For Each s In Rewrite.Statements(File.ReadAllText(f), Nothing)
                            Using cmd As New NpgsqlCommand(s, c) : cmd.ExecuteNonQuery() : End Using
                        Next
                        Console.WriteLine("loaded " & f)
                    Next
                End Using
                Return 0
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Return 1
            End Try
        End If
        Try
            Using c As New NpgsqlConnection(pg) : c.Open() : Helpers(c) : End Using
        Catch ex As Exception
            Console.Error.WriteLine("helper objects not made: " & ex.Message)
        End Try
        Dim port = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330"))
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = l.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client, pg).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Sub Helpers(c As NpgsqlConnection)
        For Each s In Rewrite.HelperSql()
            Using cmd As New NpgsqlCommand(s, c) : cmd.ExecuteNonQuery() : End Using
        Next
    End Sub
End Module
