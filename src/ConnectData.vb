''' <summary>
''' Keeps SQL Server login details and runs SQL with them. Each call opens a short-lived connection
''' that GetSqlConn builds from the current property values, so a changed property takes effect on
''' the next call. CheckConnect probes Server and can switch it to Server2 for all later calls.
''' Queries return DataTables, and CNDLServer sends a DataTable's changes back through commands
''' built from a select.
''' </summary>
Public Class ConnectData
    Public Property Server As String
    Public Property DataSource As String
    Public Property UserID As String
    Public Property Password As String
    Public Property Server2 As String = ""

    Public Sub New(Server As String, DataSource As String, UserID As String, Password As String)
        Me.Server = Server
        Me.DataSource = DataSource
        Me.UserID = UserID
        Me.Password = Password
    End Sub

    Public Function GetSqlConn() As String
        ' Server becomes the builder's DataSource, and the DataSource property becomes the
        ' database (InitialCatalog); the names cross here.
        Return New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = DataSource, .UserID = UserID, .Password = Password}.ConnectionString
    End Function

    ''' <summary>True when Server answers; else Server2, when set, is tried and stands in Server's place.</summary>
    Public Function CheckConnect() As Boolean
        If MoKetNoi() Then Return True
        If String.IsNullOrEmpty(Server2) Then Return False
        Server = Server2
        Return MoKetNoi()
    End Function

    Private Function MoKetNoi() As Boolean
        Try
            Using conn As New SqlConnection(GetSqlConn())
                conn.Open()
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, such as a bad login or an unreachable host, counts as no connection and
            ' is not rethrown.
            Return False
        End Try
    End Function

    Public Sub ThucThiSQL(sql As String)
        Using conn As New SqlConnection(GetSqlConn()), cmd As New SqlCommand(sql, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function LayBangDL(sql As String) As DataTable
        Return LayBang(New SqlCommand(sql))
    End Function

    Public Function StoredToDatatable(TenThuTuc As String) As DataTable
        Return LayBang(New SqlCommand(TenThuTuc) With {.CommandType = CommandType.StoredProcedure})
    End Function

    Private Function LayBang(cmd As SqlCommand) As DataTable
        Dim dt As New DataTable
        Using conn As New SqlConnection(GetSqlConn()), da As New SqlDataAdapter(cmd)
            ' The connection is still closed when Fill runs, so the adapter opens it and closes it
            ' again itself.
            cmd.Connection = conn
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>Saves the added and changed rows of dt to the table of selectSql.</summary>
    Public Sub CNDLServer(dt As DataTable, selectSql As String)
        ' SqlCommandBuilder derives the insert and update commands from selectSql, so that select
        ' must name a single table, and updates need a key column in it.
        Using da As New SqlDataAdapter(selectSql, GetSqlConn()), cb As New SqlCommandBuilder(da)
            da.Update(dt)
        End Using
    End Sub
End Class
