' Wraps one SqlCommand set up for stored procedures, so callers add typed parameters and run a
' procedure into a DataTable. Each AddSQLParameter overload maps its .NET type to one SQL type and
' passes the name to ParamAdded, which tracks whether @AuthTicket or @AuthUserID was given. Exec
' resolves a connection string, adds the @Retval return parameter, fills the table and closes the
' connection. Retval then reads the procedure's return code. The command and its parameters stay
' on the instance between Exec calls.
Imports System.Data
Imports System.Data.SqlClient

Public Class StoredProcEx

	Public ConnectionString As String = ""
	Public SQLCommand As SqlCommand = Nothing

	Private _hasUserID As Boolean = False
	Private _hasTicket As Boolean = False

	Public Sub New()
		SQLCommand = New SqlCommand
		SQLCommand.CommandType = System.Data.CommandType.StoredProcedure
	End Sub

	Public Sub New(ByVal ConnString As String)
		ConnectionString = ConnString
		SQLCommand = New SqlCommand
		SQLCommand.CommandType = System.Data.CommandType.StoredProcedure
	End Sub

	Public Sub New(ByVal ConnString As String, ByVal UserID As Integer)
		ConnectionString = ConnString
		SQLCommand = New SqlCommand
		SQLCommand.CommandType = System.Data.CommandType.StoredProcedure
		' The Integer argument selects the Int overload, and the name sets the HasUserID flag
		' through ParamAdded.
		AddSQLParameter("@AuthUserID", UserID)
	End Sub

	Private _hasRetval As Boolean = False
	Public Sub AddRetval()
		' The flag keeps a single @Retval parameter on the command even though Exec calls this on
		' every run.
		If _hasRetval Then Return
		_hasRetval = True
		AddSQLParameter("@Retval", 0, ParameterDirection.ReturnValue)
	End Sub

	Public ReadOnly Property Retval() As Integer
		Get
			Dim retCode As Integer
			Try
				' Meaningful after Exec has filled; if no such parameter exists, the exception is
				' swallowed and 0 is returned.
				retCode = SQLCommand.Parameters("@Retval").Value
			Catch ex As Exception
			End Try
			Return retCode
		End Get
	End Property

	' Execute the command
	' SQLCommand.CommandText is set to @StoredProcName

	Public Function Exec(ByVal StoredProcName As String, Optional ByVal ConnString As String = "") As DataTable
		Dim connStr As String = ConnectionString
		If ConnString <> "" Then connStr = ConnString
		' Resolution order is the argument, then the ConnectionString field, then the NetSetting
		' value.
		If connStr = "" Then connStr = NetSetting("ConnectionString")

		' If we haven't specified a connection string then we have a problem
		If connStr = "" Then Dim ex As New Exception("Invalid connection information!") : Unexpected(ex) : Throw ex

		' Add the connect timeout (30 seconds should be enough!

		If InStr(LCase(connStr), "connect timeout") < 1 Then connStr = connStr & ";Connect Timeout=30"
		' E.g. "Server=x" becomes "Server=x;Connect Timeout=30", while a string that already names
		' a timeout, in any letter case, is left unchanged.
		Dim dbConn As New SqlClient.SqlConnection(connStr)

		SQLCommand.CommandText = StoredProcName
		SQLCommand.Connection = dbConn

		' Always add the return value parameter
		Try
			Me.AddRetval()		' Adding this twice won't hurt
		Catch
		End Try

		Dim dt As New DataTable
		Try
			dbConn.Open()
			Dim oDA As New SqlDataAdapter(SQLCommand)
			' Fill runs the procedure and closes its reader, after which the return value
			' parameter holds the procedure's result.
			oDA.Fill(dt)
			dbConn.Close()
			dbConn = Nothing
		Catch ex As Exception
			Dim errorMessage As String = "Stored procedure failed: " + StoredProcName + "'. " + ex.Message
			If dbConn IsNot Nothing Then dbConn.Close()
			Throw ex		' We don't call the global error handler here.  We just pass the buck.
		End Try
		Return dt
	End Function

	' Any cleanup we might need
	Public Sub Close()
	End Sub

	' Simple user management
	Public ReadOnly Property HasUserID() As Boolean
		Get
			Return _hasUserID
		End Get
	End Property

	' Simple user management
	Public ReadOnly Property HasTicket() As Boolean
		Get
			Return _hasTicket
		End Get
	End Property

	Private Sub ParamAdded(ByVal ParamName As String)
		' Names are compared case-insensitively, so @AuthUserID and @authuserid both set the flag.
		If LCase(ParamName) = "@authticket" Then _hasTicket = True
		If LCase(ParamName) = "@authuserid" Then _hasUserID = True
	End Sub

	' =================================================================================
	' Parameter Addition Routines
	' =================================================================================
	Public Function AddSQLParameter(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal MaxLen As Integer = 0, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As SqlParameter

		' Trim leading and trailing spaces
		ParamValue = Trim(ParamValue)

		If MaxLen > 0 Then
			' E.g. "  abcdef " with MaxLen 3 is trimmed to "abcdef" and sent as "abc"; with MaxLen
			' 0 the size becomes the trimmed length, 6.
			ParamValue = Left(ParamValue, MaxLen)
		Else
			MaxLen = Len(ParamValue)	' Just so that we don't get a limit violation.  Most db will set this anyway
		End If

		Dim dbParm As New SqlParameter(ParamName, SqlDbType.VarChar, MaxLen)
		dbParm.Direction = Direction
		dbParm.Value = ParamValue
		SQLCommand.Parameters.Add(dbParm)
		Me.ParamAdded(ParamName)

		Return dbParm
	End Function

	Public Function AddSQLParameter(ByVal ParamName As String, ByVal ParamValue As Int64, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As SqlParameter
		Dim dbParm As New SqlParameter(ParamName, SqlDbType.BigInt)
		dbParm.Direction = Direction
		dbParm.Value = ParamValue
		SQLCommand.Parameters.Add(dbParm)
		Me.ParamAdded(ParamName)
		Return dbParm
	End Function

	Public Function AddSQLParameter(ByVal ParamName As String, ByVal ParamValue As Integer, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As SqlParameter
		Dim dbParm As New SqlParameter(ParamName, SqlDbType.Int)
		dbParm.Direction = Direction
		' A return value parameter gets no input value; AddRetval reaches this overload through
		' its Integer literal 0.
		If Direction <> ParameterDirection.ReturnValue Then dbParm.Value = ParamValue
		SQLCommand.Parameters.Add(dbParm)
		Me.ParamAdded(ParamName)
		Return dbParm
	End Function

	Public Function AddSQLParameter(ByVal ParamName As String, ByVal ParamValue As Double, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As SqlParameter
		' Double values are sent as SQL real, a four-byte floating type.
		Dim dbParm As New SqlParameter(ParamName, SqlDbType.Real)
		dbParm.Direction = Direction
		dbParm.Value = ParamValue
		SQLCommand.Parameters.Add(dbParm)
		Me.ParamAdded(ParamName)
		Return dbParm
	End Function

	Public Function AddSQLParameter(ByVal ParamName As String, ByVal ParamValue As Boolean, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As SqlParameter
		Dim dbParm As New SqlParameter(ParamName, SqlDbType.Bit)
		dbParm.Direction = Direction
		dbParm.Value = ParamValue
		SQLCommand.Parameters.Add(dbParm)
		Me.ParamAdded(ParamName)
		Return dbParm
	End Function

	Public Function AddSQLParameter(ByVal ParamName As String, ByVal ParamValue() As Byte, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As SqlParameter
		Dim dbParm As New SqlParameter(ParamName, SqlDbType.Image)
		dbParm.Direction = Direction
		dbParm.Value = ParamValue		' For the blobs
		SQLCommand.Parameters.Add(dbParm)
		Me.ParamAdded(ParamName)
		Return dbParm
	End Function
End Class
