''' <summary>
''' Runs one SQL Server command per call against a fixed connection string, opening and disposing a
''' fresh connection each time so no connection is held between calls. CreateCommand builds a
''' plain-text command with a 120-second timeout and attaches the caller's parameters in the order
''' given. ExecuteNonQuery returns the affected row count reported by the driver. ExecuteScalar maps
''' both an empty result and a database NULL to Nothing, and QueryString builds on it, returning
''' Nothing in those cases and otherwise casting the value to String.
''' </summary>
Friend NotInheritable Class DAL

    Friend ReadOnly ConnectionString As String

#Region "Constructors"

    Friend Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

#End Region

#Region "Methods"

    Friend Function ExecuteNonQuery(sql As String, ParamArray args() As SqlClient.SqlParameter) As Integer

        Dim affectedRows As Integer = 0

        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            Using cmd As SqlClient.SqlCommand = CreateCommand(con, sql, args)
                affectedRows = cmd.ExecuteNonQuery()
            End Using

            con.Close()
        End Using

        Return affectedRows
    End Function

    Friend Function ExecuteScalar(sql As String, ParamArray args() As SqlClient.SqlParameter) As Object

        Dim val As Object = Nothing

        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            Using cmd As SqlClient.SqlCommand = CreateCommand(con, sql, args)
                val = cmd.ExecuteScalar()
            End Using

            con.Close()
        End Using

        If val Is Nothing OrElse Convert.IsDBNull(val) Then
            Return Nothing
        End If

        Return val
    End Function

    Friend Function QueryString(sql As String, ParamArray args() As SqlClient.SqlParameter) As String

        Dim val As Object = ExecuteScalar(sql, args)

        If val Is Nothing Then
            Return Nothing
        End If

        Return CType(val, String)
    End Function

    Private Function CreateCommand(con As SqlClient.SqlConnection, sql As String, ParamArray args() As SqlClient.SqlParameter) As SqlClient.SqlCommand

        Dim cmd As New SqlClient.SqlCommand(sql, con) With {
            .CommandTimeout = 120,
            .CommandType = CommandType.Text
        }

        If args IsNot Nothing Then
            For Each arg In args
                cmd.Parameters.Add(arg)
            Next
        End If

        Return cmd
    End Function

#End Region

End Class
