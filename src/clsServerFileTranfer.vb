Public Class clsServerFileTranfer
    Public Property ConnectString As String = ""
    Public Property IdMay As String = ""

    ''' <summary>Bytes of a file of the database server's machine, from offset on: length of them, or all the rest when length is negative; Nothing when it can't be read.</summary>
    Public Function GetFile(sPath As String, offset As Long, length As Long) As Byte()
        Try
            Dim sConn = New SqlConnectionStringBuilder(ConnectString) With {.WorkstationID = IdMay}.ConnectionString
            Using conn As New SqlConnection(sConn), cmd As New SqlCommand("Select BulkColumn From OpenRowset(Bulk N'" & sPath.Replace("'", "''") & "', Single_Blob) As f", conn)
                conn.Open()
                Dim buff As Byte() = cmd.ExecuteScalar()
                If length < 0 Then length = buff.Length - offset
                Dim kq(CInt(length) - 1) As Byte
                Array.Copy(buff, offset, kq, 0, length)
                Return kq
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
