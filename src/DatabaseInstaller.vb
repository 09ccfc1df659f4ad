''' <summary>
''' The application's SQL Server database: the server and database it lives in, the account the
''' application connects with (CS, its connection string) and the account that runs the database
''' work (DBX).
''' </summary>
Public NotInheritable Class DatabaseInstaller
    Inherits InstallerBase

    ' Read from the working directory, like the application archive.
    Private Const SCRIPT_FILE As String = "VeldemexPlatform.sql"

    Private _database As String
    ' Recorded only after the database is created, so rollback never drops one it did not create.
    Private _created As Boolean

    Public Property Server As String

    Public Property Database As String
        Get
            Return _database
        End Get
        Set(value As String)
            _database = value
            OnPropertyChanged(NameOf(Database))
        End Set
    End Property

    Public Property CS_Username As String
    Public Property CS_Password As String
    Public Property DBX_Username As String
    Public Property DBX_Password As String

    Friend Sub New(setup As Setup)
        MyBase.New(setup)
    End Sub

    ''' <summary>
    ''' The instances that answer on the network, as "server" or "server\instance".
    ''' </summary>
    Friend Shared Function GetServerNames() As List(Of String)
        Dim names As New List(Of String)
        For Each row As DataRow In SqlDataSourceEnumerator.Instance.GetDataSources().Rows
            Dim instance As String = row("InstanceName").ToString()
            names.Add(If(String.IsNullOrEmpty(instance), row("ServerName").ToString(), $"{row("ServerName")}\{instance}"))
        Next
        Return names
    End Function

    Friend Function GetConnectionString() As String
        Return BuildConnectionString(Database, CS_Username, CS_Password)
    End Function

    ''' <summary>
    ''' The DBX account's way into database on the server.
    ''' </summary>
    Friend Function GetDAL(database As String) As DAL
        Return New DAL(BuildConnectionString(database, DBX_Username, DBX_Password))
    End Function

    Private Function BuildConnectionString(database As String, username As String, password As String) As String
        Return New SqlConnectionStringBuilder With {
            .DataSource = If(Server, String.Empty),
            .InitialCatalog = If(database, String.Empty),
            .UserID = If(username, String.Empty),
            .Password = If(password, String.Empty)
        }.ConnectionString
    End Function

    ''' <summary>
    ''' Creates the database, runs the script in it, and gives the CS account a login when it has
    ''' none and a db_owner user in the new database.
    ''' </summary>
    Friend Sub Install()
        AppendInfo("Creating database ...")
        ' An identifier cannot be a parameter, so the server quotes the name in dynamic SQL.
        GetDAL("master").ExecuteNonQuery(
            "DECLARE @sql nvarchar(max) = N'CREATE DATABASE ' + QUOTENAME(@name); EXEC (@sql);",
            New SqlParameter("@name", Database))
        _created = True

        RunScript()

        AppendInfo("Granting database access ...")
        GetDAL("master").ExecuteNonQuery(
            "IF SUSER_ID(@login) IS NULL BEGIN " &
            "DECLARE @sql nvarchar(max) = N'CREATE LOGIN ' + QUOTENAME(@login) + " &
            "N' WITH PASSWORD = N''' + REPLACE(@password, N'''', N'''''') + N''''; EXEC (@sql); END",
            New SqlParameter("@login", CS_Username),
            New SqlParameter("@password", CS_Password))
        GetDAL(Database).ExecuteNonQuery(
            "IF NOT EXISTS (SELECT * FROM sys.database_principals WHERE sid = SUSER_SID(@login)) BEGIN " &
            "DECLARE @sql nvarchar(max) = N'CREATE USER ' + QUOTENAME(@login) + N' FOR LOGIN ' + QUOTENAME(@login) + " &
            "N'; ALTER ROLE db_owner ADD MEMBER ' + QUOTENAME(@login); EXEC (@sql); END",
            New SqlParameter("@login", CS_Username))
    End Sub

    Friend Sub InstallRollback()
        If _created Then
            AppendInfo("Dropping database ...")
            ' Pooled connections to the new database would keep it in use.
            GetDAL("master").ExecuteNonQuery(
                "DECLARE @sql nvarchar(max) = N'ALTER DATABASE ' + QUOTENAME(@name) + " &
                "N' SET SINGLE_USER WITH ROLLBACK IMMEDIATE; DROP DATABASE ' + QUOTENAME(@name); EXEC (@sql);",
                New SqlParameter("@name", Database))
        End If
    End Sub

    Friend Sub Upgrade()
        RunScript()
    End Sub

    Private Sub RunScript()
        AppendInfo("Running database script ...")
        GetDAL(Database).ExecuteNonQuery(IO.File.ReadAllText(SCRIPT_FILE))
    End Sub

    Friend Sub AddInstallSettings(grid As Grid)
        grid.Add("Database")
        grid.Add(GetString("DatabaseHost"), Server)
        grid.Add(GetString("Database"), Database)
        grid.Add(GetString("CS_Username"), CS_Username)
        grid.Add(GetString("DBX_Username"), DBX_Username)
    End Sub

    Friend Sub AddUpgradeSettings(grid As Grid)
        grid.Add("Database")
        grid.Add(GetString("DatabaseHost"), Server)
        grid.Add(GetString("Database"), Database)
        grid.Add(GetString("DBX_Username"), DBX_Username)
    End Sub

    Friend Function ValidateDatabaseSettings() As Boolean

        If String.IsNullOrWhiteSpace(Server) Then
            ShowError($"{GetString("DatabaseHost")} is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(Database) Then
            ShowError($"{GetString("Database")} is required.")
            Return False
        End If

        Return True
    End Function

    Friend Function ValidateConnectSettings() As Boolean

        If String.IsNullOrWhiteSpace(CS_Username) Then
            ShowError($"{GetString("CS_Username")} is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(CS_Password) Then
            ShowError($"{GetString("CS_Password")} is required.")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The DBX account must reach the server. On install the database must not exist yet, on
    ''' upgrade it must.
    ''' </summary>
    Friend Function ValidateExecuteSettings() As Boolean

        If String.IsNullOrWhiteSpace(DBX_Username) Then
            ShowError($"{GetString("DBX_Username")} is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(DBX_Password) Then
            ShowError($"{GetString("DBX_Password")} is required.")
            Return False
        End If

        Dim exists As Boolean
        Try
            exists = GetDAL("master").ExecuteScalar("SELECT DB_ID(@name)", New SqlParameter("@name", Database)) IsNot Nothing
        Catch ex As Exception
            ShowError(ex.Message)
            Return False
        End Try

        If Setup.Install AndAlso exists Then
            ShowError($"{GetString("Database")} already exists.")
            Return False
        End If

        If Not Setup.Install AndAlso Not exists Then
            ShowError($"{GetString("Database")} does not exist.")
            Return False
        End If

        Return True
    End Function

End Class
