' Part of the SQL Server stand-in (see Program.vb): the SQLite store. Each database is one SQLite
' file "<name>.sqlite" (name in lower case) in the data folder. Beside the project's tables each file
' holds __tsql_modules (stored procedures and functions, kept as their T-SQL text) and
' __tsql_properties (extended properties). Each connection gets temporary views that stand in for
' the sys.* and INFORMATION_SCHEMA.* catalog views.

Public Class Store
    Public ReadOnly Folder As String
    Private ReadOnly Gate As New Object

    ''' <summary>The store of this process (SQLite functions reach it through here).</summary>
    Public Shared Instance As Store

    Public Sub New(ByVal folder As String)
        Me.Folder = Path.GetFullPath(folder)
        Directory.CreateDirectory(Me.Folder)
        If Not Exists("master") Then Create("master")
        Instance = Me
    End Sub

    Public Function FileOf(ByVal database As String) As String
        Dim name = database.Trim().ToLowerInvariant()
        If name = "" OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.StartsWith(".") Then
            Throw New SqlError(911, "Database '" & database & "' does not exist. Make sure that the name is entered correctly.")
        End If
        Return Path.Combine(Folder, name & ".sqlite")
    End Function

    Public Function Exists(ByVal database As String) As Boolean
        Try
            Return File.Exists(FileOf(database))
        Catch ex As SqlError
            Return False
        End Try
    End Function

    Public Function Names() As List(Of String)
        Return Directory.GetFiles(Folder, "*.sqlite").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToList()
    End Function

    Public Sub Create(ByVal database As String)
        SyncLock Gate
            If Exists(database) Then Throw New SqlError(1801, "Database '" & database & "' already exists. Choose a different database name.")
            Using c = OpenFile(FileOf(database))
            End Using
        End SyncLock
    End Sub

    Public Sub Drop(ByVal database As String)
        SyncLock Gate
            ' SQL Server refuses to drop master or a database in use, while this stub checks only
            ' that the file exists before deleting it.
            If Not Exists(database) Then Throw New SqlError(3701, "Cannot drop the database '" & database & "', because it does not exist or you do not have permission.")
            SqliteConnection.ClearAllPools()
            For Each f In {"", "-wal", "-shm", "-journal"}
                If File.Exists(FileOf(database) & f) Then File.Delete(FileOf(database) & f)
            Next
        End SyncLock
    End Sub

    ''' <summary>Opens a database for a session, with the catalog views in place.</summary>
    Public Function Open(ByVal database As String) As SqliteConnection
        If Not Exists(database) Then Throw New SqlError(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
        Dim c = OpenFile(FileOf(database))
        Run(c, CatalogViews.Replace("$DB$", database.Replace("'", "''")))
        RefreshDatabases(c)
        Return c
    End Function

    ''' <summary>Fills the connection's sys.databases with the databases in the folder.</summary>
    Public Sub RefreshDatabases(ByVal c As SqliteConnection)
        Dim sql As New StringBuilder("CREATE TEMP TABLE IF NOT EXISTS ""sys.databases"" (database_id INTEGER, name TEXT COLLATE NOCASE); DELETE FROM ""sys.databases"";")
        Dim n = 0
        For Each name In Names()
            n += 1
            ' Databases are numbered from 1 in name order on each refresh, whereas SQL Server
            ' gives each database a fixed database_id, with master as 1.
            sql.Append("INSERT INTO ""sys.databases"" VALUES (" & n & ", '" & name.Replace("'", "''") & "');")
        Next
        Run(c, sql.ToString())
    End Sub

    Private Function OpenFile(ByVal file As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & file & ";Version=3;Pooling=False;Journal Mode=WAL")
        c.Open()
        Run(c, "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000;" &
               "CREATE TABLE IF NOT EXISTS __tsql_modules (name TEXT PRIMARY KEY COLLATE NOCASE, type TEXT, definition TEXT);" &
               "CREATE TABLE IF NOT EXISTS __tsql_properties (objname TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, value TEXT, PRIMARY KEY (objname, name));")
        Return c
    End Function

    Public Shared Sub Run(ByVal c As SqliteConnection, ByVal sql As String)
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The catalog views carry only a few of SQL Server's columns, put every object in schema 1
    ''' named dbo, and take object ids from SQLite rowids, so the same object can have different ids
    ''' than on SQL Server.
    ''' </summary>
    Private Const CatalogViews As String =
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.objects"" AS " &
        " SELECT m.rowid AS object_id, m.name AS name, 1 AS schema_id, CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS type," &
        "  CASE m.type WHEN 'table' THEN 'USER_TABLE' ELSE 'VIEW' END AS type_desc, 0 AS parent_object_id" &
        "  FROM main.sqlite_master m WHERE m.type IN ('table', 'view') AND m.name NOT LIKE '\_\_tsql%' ESCAPE '\' AND m.name NOT LIKE 'sqlite%'" &
        " UNION ALL SELECT 1000000 + rowid, name, 1, type, CASE type WHEN 'P' THEN 'SQL_STORED_PROCEDURE' WHEN 'TR' THEN 'SQL_TRIGGER' ELSE 'SQL_SCALAR_FUNCTION' END, 0" &
        "  FROM main.__tsql_modules;" &
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.tables"" AS SELECT * FROM ""sys.objects"" WHERE type = 'U';" &
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.views"" AS SELECT * FROM ""sys.objects"" WHERE type = 'V';" &
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.procedures"" AS SELECT * FROM ""sys.objects"" WHERE type = 'P';" &
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.schemas"" AS SELECT 1 AS schema_id, 'dbo' AS name;" &
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.columns"" AS SELECT o.object_id AS object_id, c.name AS name, c.cid + 1 AS column_id," &
        "  CASE WHEN c.""notnull"" THEN 0 ELSE 1 END AS is_nullable FROM ""sys.objects"" o JOIN pragma_table_info(o.name) c WHERE o.type IN ('U', 'V');" &
        "CREATE TEMP VIEW IF NOT EXISTS ""sys.extended_properties"" AS SELECT 1 AS class, o.object_id AS major_id, 0 AS minor_id, p.name AS name, p.value AS value" &
        "  FROM main.__tsql_properties p JOIN ""sys.objects"" o ON o.name = p.objname;" &
        "CREATE TEMP VIEW IF NOT EXISTS ""INFORMATION_SCHEMA.tables"" AS SELECT '$DB$' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME," &
        "  CASE type WHEN 'U' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM ""sys.objects"" WHERE type IN ('U', 'V');" &
        "CREATE TEMP VIEW IF NOT EXISTS ""INFORMATION_SCHEMA.columns"" AS SELECT '$DB$' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, o.name AS TABLE_NAME," &
        "  c.name AS COLUMN_NAME, c.cid + 1 AS ORDINAL_POSITION, c.dflt_value AS COLUMN_DEFAULT, CASE WHEN c.""notnull"" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE," &
        "  lower(CASE WHEN c.type LIKE 'TSQL\_%' ESCAPE '\' THEN substr(c.type, 6) WHEN c.type = 'INTEGER' THEN 'int' ELSE c.type END) AS DATA_TYPE" &
        "  FROM ""sys.objects"" o JOIN pragma_table_info(o.name) c WHERE o.type IN ('U', 'V');" &
        "CREATE TEMP VIEW IF NOT EXISTS ""INFORMATION_SCHEMA.routines"" AS SELECT '$DB$' AS ROUTINE_CATALOG, 'dbo' AS ROUTINE_SCHEMA, name AS ROUTINE_NAME," &
        "  CASE type WHEN 'P' THEN 'PROCEDURE' ELSE 'FUNCTION' END AS ROUTINE_TYPE, definition AS ROUTINE_DEFINITION FROM main.__tsql_modules WHERE type IN ('P', 'FN');"
End Class
