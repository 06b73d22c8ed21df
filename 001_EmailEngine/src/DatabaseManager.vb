Imports System.Data.SqlClient

''' <summary>
''' Keeps one SqlDataAdapter whose select command owns the single connection that all queries,
''' stored-procedure calls, bulk copies and transactions share. The constructors pass the server,
''' database and credentials to Login, which builds the connection string; the query methods then
''' call SetupSelectCommand, which rebuilds the adapter if it is missing, clears the last call's
''' parameters, opens or reopens the connection with a ten-second wait, switches to the stored
''' database, attaches any open transaction and sets the command text. Because every call reuses
''' that one select command, calls on an instance must not overlap. Dispose closes the commands'
''' connections and clears their pool.
''' </summary>
Public Class DatabaseManager
	Implements IDisposable

#Region " Members "
	''' <summary>
	''' Set by Dispose(Boolean); once it is True the accessors return Nothing and SetupSelectCommand
	''' and Connect return False without touching the adapter.
	''' </summary>
	Private _Disposed As Boolean
	''' <summary>
	''' Built by Login and Nothing until a non-empty server name is given; later calls rebuild it
	''' lazily from the stored fields.
	''' </summary>
	Private _SQLData As SqlDataAdapter
	Private _SQLServer As String
	Private _SQLDB As String
	Private _SQLUser As String
	''' <summary>
	''' The credentials are kept so that a lazy Login can rebuild the adapter with the same login.
	''' </summary>
	Private _SQLPW As String
	''' <summary>
	''' Cached by ServerVersion, so the server is asked only while this is still empty.
	''' </summary>
	Private _Version As String
	''' <summary>
	''' Set by BeginTransaction, attached to each command by SetupSelectCommand and passed to bulk
	''' copy; commit and rollback reset it to Nothing.
	''' </summary>
	Private _Transaction As SqlTransaction
#End Region

#Region " Constructors "
	''' <summary>
	''' With an empty or missing server name no adapter is built, and the lazy rebuild checks also
	''' require a server, so every later call returns Nothing or False or does nothing.
	''' </summary>
	Public Sub New(ByVal ServerName As String, ByVal Database As String)
		If Not String.IsNullOrEmpty(ServerName) Then
			Login(ServerName, Database, "", "")
		End If
	End Sub

	''' <summary>
	''' An empty UserName falls through to the built-in login choice in Login.
	''' </summary>
	Public Sub New(ByVal ServerName As String, ByVal Database As String, ByVal UserName As String, ByVal Password As String)
		If Not String.IsNullOrEmpty(ServerName) Then
			Login(ServerName, Database, UserName, Password)
		End If
	End Sub

	''' <summary>
	''' The database is not put into the connection string; SetupSelectCommand applies it afterwards
	''' with ChangeDatabase.
	''' </summary>
	Private Sub Login(ByVal ServerName As String, ByVal Database As String, ByVal UserName As String, ByVal Password As String)
		Dim authentication As String

		_SQLServer = ServerName
		_SQLUser = UserName
		_SQLPW = Password
		_SQLDB = Database

		' Credentials given by the caller are used as they are; without them the built-in login applies.
		If Not String.IsNullOrEmpty(UserName) Then
		ElseIf Environment.UserDomainName.Equals("quaravik", StringComparison.OrdinalIgnoreCase) Then
			' When the current user's domain matches the name tested above, user and password are
			' cleared, which selects integrated Windows security below.
			_SQLUser = ""
			_SQLPW = ""
		Else
			' These values overwrite the fields, so a later lazy Login passes them back in as a
			' non-empty UserName and keeps them.
			_SQLUser = "APP_DB_USER"
			_SQLPW = "APP_DB_PASSWORD"
		End If


		' Example: user "u" and password "p" give "User ID=u;Password=p", while an empty user
		' gives "Integrated Security=SSPI".
		authentication = IIf(String.IsNullOrEmpty(_SQLUser), _
		 "Integrated Security=SSPI", _
		 String.Format("User ID={0};Password={1}", _SQLUser, _SQLPW))

		' Example: server "srv" with integrated security gives "Data Source=srv;Persist Security
		' Info=True;Integrated Security=SSPI"; the select text starts empty and each call sets its
		' own.
		_SQLData = New SqlDataAdapter("", String.Format("Data Source={0};Persist Security Info=True;{1}", _SQLServer, authentication))
		' This adapter constructor creates only the select command, so for the other three
		' SetupCommand returns at its null check.
		SetupCommand(_SQLData.DeleteCommand)
		SetupCommand(_SQLData.InsertCommand)
		SetupCommand(_SQLData.SelectCommand)
		SetupCommand(_SQLData.UpdateCommand)

	End Sub
	Private Sub SetupCommand(ByVal cmd As SqlCommand)
		If cmd Is Nothing Then Exit Sub
		cmd.CommandText = ""
		' In SqlCommand a timeout of 0 means commands wait without a time limit.
		cmd.CommandTimeout = 0
		cmd.CommandType = CommandType.Text
	End Sub
#End Region

#Region " Properties "
	Public ReadOnly Property Server() As String
		Get
			Return _SQLServer
		End Get
	End Property
	''' <summary>
	''' Each command accessor rebuilds the adapter if it is missing and the server is known, and
	''' returns Nothing after disposal or when no server was given.
	''' </summary>
	Public ReadOnly Property DeleteCommand() As SqlCommand
		Get
			If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
				Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
			End If
			If _Disposed OrElse _SQLData Is Nothing Then
				Return Nothing
			Else
				Return _SQLData.DeleteCommand
			End If
		End Get
	End Property
	Public ReadOnly Property InsertCommand() As SqlCommand
		Get
			If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
				Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
			End If
			If _Disposed OrElse _SQLData Is Nothing Then
				Return Nothing
			Else
				Return _SQLData.InsertCommand
			End If
		End Get
	End Property
	Public ReadOnly Property SelectCommand() As SqlCommand
		Get
			If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
				Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
			End If
			If _Disposed OrElse _SQLData Is Nothing Then
				Return Nothing
			Else
				Return _SQLData.SelectCommand
			End If
		End Get
	End Property
	Public ReadOnly Property UpdateCommand() As SqlCommand
		Get
			If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
				Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
			End If
			If _Disposed OrElse _SQLData Is Nothing Then
				Return Nothing
			Else
				Return _SQLData.UpdateCommand
			End If
		End Get
	End Property

	Public ReadOnly Property ServerVersion() As String
		Get
			If String.IsNullOrEmpty(_Version) Then
				' ExecuteScalar returns an Object that is stored as a String; if nothing comes
				' back, the field stays empty and the next read asks the server again.
				_Version = ExecuteScalar("SELECT SERVERPROPERTY('productversion')")
			End If
			Return _Version
		End Get
	End Property

#End Region

#Region " Methods "
	''' <summary>
	''' Passing reset True forces a close and reopen, so the new database takes effect at once;
	''' errors propagate to the caller.
	''' </summary>
	Public Sub ChangeDatabase(ByVal db As String)
		_SQLDB = db
		SetupSelectCommand("", True, True)
	End Sub


	''' <summary>
	''' The rows go over the shared connection and inside any open transaction; with no column
	''' mappings, SqlBulkCopy matches columns by position.
	''' </summary>
	Public Sub BulkInsert(ByVal dt As DataTable, ByVal table As String)
		Dim bcp As SqlBulkCopy
		If Not SetupSelectCommand("", True, False) Then Exit Sub
		bcp = New SqlBulkCopy(_SQLData.SelectCommand.Connection, SqlBulkCopyOptions.Default, _Transaction)
		Try
			bcp.DestinationTableName = table
			bcp.WriteToServer(dt)
		Finally
			bcp.Close()
		End Try
	End Sub

	''' <summary>
	''' The text runs as given; with the default empty string an empty command is executed.
	''' </summary>
	Public Sub ExecuteNonQuery(Optional ByVal cmd As String = "")
		If Not SetupSelectCommand(cmd, True) Then Exit Sub
		_SQLData.SelectCommand.ExecuteNonQuery()
	End Sub
	''' <summary>
	''' Each String argument has its quotes doubled before formatting, and the ByRef call writes the
	''' result back into the array element. Example: "n='{0}'" with "O'Neil" becomes "n='O''Neil'";
	''' other types are formatted unchanged.
	''' </summary>
	Public Sub ExecuteNonQuery(ByVal cmd As String, ByVal ParamArray args() As Object)
		Dim i As Integer
		For i = 0 To args.Length - 1
			If TypeOf args(i) Is String Then
				AddDelimeters(args(i))
			End If
		Next
		If Not SetupSelectCommand(String.Format(cmd, args), True) Then Exit Sub
		_SQLData.SelectCommand.ExecuteNonQuery()
	End Sub
	Public Sub ExecuteNonQueryParams(ByVal cmd As String, ByVal ParamArray args() As Object)
		If (args.Length And 1) = 0 Then
			If Not SetupSelectCommand(String.Format(cmd, args), True) Then Exit Sub
			For i As Integer = 0 To args.Length - 1 Step 2
				_SQLData.SelectCommand.Parameters.AddWithValue(args(i), args(i + 1))
			Next
			_SQLData.SelectCommand.ExecuteNonQuery()
		End If
	End Sub

	''' <summary>
	''' The adapter fills the table through its select command.
	''' </summary>
	Public Sub ExecuteFill(ByVal dt As DataTable, Optional ByVal cmd As String = "")
		If Not SetupSelectCommand(cmd, True) Then Exit Sub
		_SQLData.Fill(dt)
	End Sub
	Public Sub ExecuteFill(ByVal dt As DataTable, ByVal cmd As String, ByVal ParamArray args() As Object)
		Dim i As Integer
		For i = 0 To args.Length - 1
			If TypeOf args(i) Is String Then
				AddDelimeters(args(i))
			End If
		Next
		If Not SetupSelectCommand(String.Format(cmd, args), True) Then Exit Sub
		_SQLData.Fill(dt)
	End Sub
	''' <summary>
	''' Same name/value pairing as ExecuteNonQueryParams; the text also passes through String.Format
	''' with the same arguments.
	''' </summary>
	Public Sub ExecuteFillParams(ByVal dt As DataTable, ByVal cmd As String, ByVal ParamArray args() As Object)
		If (args.Length And 1) = 0 Then
			If Not SetupSelectCommand(String.Format(cmd, args), True) Then Exit Sub
			For i As Integer = 0 To args.Length - 1 Step 2
				_SQLData.SelectCommand.Parameters.AddWithValue(args(i), args(i + 1))
			Next
			_SQLData.Fill(dt)
		End If
	End Sub

	Public Sub ExecuteFill(ByVal ds As DataSet, Optional ByVal cmd As String = "")
		If Not SetupSelectCommand(cmd, True) Then Exit Sub
		_SQLData.Fill(ds)
	End Sub
	Public Sub ExecuteFill(ByVal ds As DataSet, ByVal cmd As String, ByVal ParamArray args() As Object)
		Dim i As Integer
		For i = 0 To args.Length - 1
			If TypeOf args(i) Is String Then
				AddDelimeters(args(i))
			End If
		Next
		If Not SetupSelectCommand(String.Format(cmd, args), True) Then Exit Sub
		_SQLData.Fill(ds)
	End Sub
	Public Sub ExecuteFillParams(ByVal ds As DataSet, ByVal cmd As String, ByVal ParamArray args() As Object)
		If (args.Length And 1) = 0 Then
			If Not SetupSelectCommand(String.Format(cmd, args), True) Then Exit Sub
			For i As Integer = 0 To args.Length - 1 Step 2
				_SQLData.SelectCommand.Parameters.AddWithValue(args(i), args(i + 1))
			Next
			_SQLData.Fill(ds)
		End If
	End Sub

	''' <summary>
	''' Returns the first column of the first row, or Nothing when setup reports False.
	''' </summary>
	Public Function ExecuteScalar(Optional ByVal cmd As String = "") As Object
		If Not SetupSelectCommand(cmd, True) Then Return Nothing
		Return _SQLData.SelectCommand.ExecuteScalar()
	End Function
	Public Function ExecuteScalar(ByVal cmd As String, ByVal ParamArray args() As Object) As Object
		Dim i As Integer
		For i = 0 To args.Length - 1
			If TypeOf args(i) Is String Then
				AddDelimeters(args(i))
			End If
		Next
		If Not SetupSelectCommand(String.Format(cmd, args), True) Then Return Nothing
		Return _SQLData.SelectCommand.ExecuteScalar()
	End Function
	Public Function ExecuteScalarParams(ByVal cmd As String, ByVal ParamArray args() As Object) As Object
		' OrElse skips connecting when the pair count is odd, and the method returns Nothing.
		If (args.Length And 1) <> 0 OrElse Not SetupSelectCommand(String.Format(cmd, args), True) Then Return Nothing
		For i As Integer = 0 To args.Length - 1 Step 2
			_SQLData.SelectCommand.Parameters.AddWithValue(args(i), args(i + 1))
		Next
		Return _SQLData.SelectCommand.ExecuteScalar()
	End Function

	Public Sub ExecuteSPFill(ByVal dt As DataTable, ByVal spName As String, ByVal ParamArray args() As Object)
		If (args.Length And 1) = 0 Then
			If Not SetupSelectCommand(spName, True) Then Exit Sub
			' The command type is set after setup because SetupSelectCommand resets it to Text,
			' and the next call resets it again.
			_SQLData.SelectCommand.CommandType = CommandType.StoredProcedure
			Dim i As Integer
			For i = 0 To args.Length - 1 Step 2
				' Names are converted with CStr. Example: ("usp_x", "@id", 3) calls usp_x with @id
				' = 3.
				_SQLData.SelectCommand.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
			Next
			_SQLData.Fill(dt)
		End If
	End Sub
	Public Sub ExecuteSPFill(ByVal ds As DataSet, ByVal spName As String, ByVal ParamArray args() As Object)
		If (args.Length And 1) = 0 Then
			If Not SetupSelectCommand(spName, True) Then Exit Sub
			_SQLData.SelectCommand.CommandType = CommandType.StoredProcedure
			Dim i As Integer
			For i = 0 To args.Length - 1 Step 2
				_SQLData.SelectCommand.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
			Next
			_SQLData.Fill(ds)
		End If
	End Sub
	Public Function ExecuteSPScalar(ByVal spName As String, ByVal ParamArray args() As Object) As Object
		If (args.Length And 1) <> 0 OrElse Not SetupSelectCommand(spName, True) Then Return Nothing
		_SQLData.SelectCommand.CommandType = CommandType.StoredProcedure
		Dim i As Integer
		For i = 0 To args.Length - 1 Step 2
			_SQLData.SelectCommand.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
		Next
		Return _SQLData.SelectCommand.ExecuteScalar()
	End Function
	Public Sub ExecuteSPNonQuery(ByVal spName As String, ByVal ParamArray args() As Object)
		If (args.Length And 1) = 0 Then
			If Not SetupSelectCommand(spName, True) Then Exit Sub
			_SQLData.SelectCommand.CommandType = CommandType.StoredProcedure
			Dim i As Integer
			For i = 0 To args.Length - 1 Step 2
				_SQLData.SelectCommand.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
			Next
			_SQLData.SelectCommand.ExecuteNonQuery()
		End If
	End Sub
	''' <summary>
	''' Each key becomes a parameter name and its value the parameter's value.
	''' </summary>
	Public Sub ExecuteSPNonQuery(ByVal spName As String, ByVal members As Hashtable)
		If Not SetupSelectCommand(spName, True) Then Exit Sub
		_SQLData.SelectCommand.CommandType = CommandType.StoredProcedure
		Dim k As String
		Dim v As Object
		For Each k In members.Keys
			v = members(k)
			If v Is Nothing Then
				' A key mapped to Nothing is sent as SQL NULL through DBNull.Value.
				v = DBNull.Value
			End If
			_SQLData.SelectCommand.Parameters.AddWithValue(k, v)
		Next
		_SQLData.SelectCommand.ExecuteNonQuery()
	End Sub

	''' <summary>
	''' Only the lazy rebuild happens here; no database switch or transaction is applied, and the
	''' adapter's own delete, insert and update commands do the work.
	''' </summary>
	Public Sub UpdateData(ByVal dt As DataTable)
		If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
			Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
		End If
		If _SQLData IsNot Nothing Then
			_SQLData.Update(dt)
		End If
	End Sub
	Public Sub UpdateData(ByVal ds As DataSet)
		If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
			Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
		End If
		If _SQLData IsNot Nothing Then
			_SQLData.Update(ds)
		End If
	End Sub
	''' <summary>
	''' Because SetupSelectCommand attaches _Transaction to the command, every later call on this
	''' instance runs inside this transaction until it is committed or rolled back.
	''' </summary>
	Public Sub BeginTransaction()
		If Not SetupSelectCommand("", True) Then Exit Sub
		_Transaction = _SQLData.SelectCommand.Connection.BeginTransaction()
	End Sub
	Public Sub CommitTransaction()
		' BeginTransaction must come first; clearing the field afterwards makes later commands run
		' outside any transaction.
		_Transaction.Commit()
		_Transaction = Nothing
	End Sub
	Public Sub RollbackTransaction()
		_Transaction.Rollback()
		_Transaction = Nothing
	End Sub
	Public Sub ResetConnection()
		' Closes and reopens the connection and reselects the stored database; failures propagate.
		SetupSelectCommand("", True, True)
	End Sub
	Private Sub AddDelimeters(ByRef value As String)
		' Each single quote is doubled, so O'Neil becomes O''Neil.
		value = value.Replace("'", "''")
	End Sub

	''' <summary>
	''' Returns True when the select command is ready to run cmd. It returns False when disposed or
	''' when no server is known, or after a failure if rethrow is False; the class's callers pass
	''' rethrow True, so for them failures surface as exceptions.
	''' </summary>
	Private Function SetupSelectCommand(ByVal cmd As String, Optional ByVal rethrow As Boolean = False, Optional ByVal reset As Boolean = False) As Boolean
		Dim ar As IAsyncResult
		Dim async As ConnectDelegate
		Try
			If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
				Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
			End If
			If _Disposed OrElse _SQLData Is Nothing Then Return False

			' Clears the previous call's parameters and restores the timeout and the Text type
			' that the stored-procedure methods change.
			_SQLData.SelectCommand.Parameters.Clear()
			_SQLData.SelectCommand.CommandTimeout = 0
			_SQLData.SelectCommand.CommandType = CommandType.Text

			Try
				If _SQLData.SelectCommand.Connection.State = ConnectionState.Closed OrElse _
				_SQLData.SelectCommand.Connection.State = ConnectionState.Broken Then
					' The open runs through BeginInvoke with a wait of at most 10000 ms.
					' ConnectToServer swallows its errors, so the close and open below repeat it
					' on this thread to raise any real failure.
					async = New ConnectDelegate(AddressOf ConnectToServer)
					ar = async.BeginInvoke(Nothing, Nothing)
					If Not ar.AsyncWaitHandle.WaitOne(10000, False) Then
						' The background attempt may still be running when this exception is
						' thrown.
						Throw New TimeoutException(String.Format("Could not connect to SQL Server ({0}) within 10 seconds.", _SQLServer))
					End If
					async.EndInvoke(ar)
					_SQLData.SelectCommand.Connection.Close()
					_SQLData.SelectCommand.Connection.Open()
					If Not String.IsNullOrEmpty(_SQLDB) Then _SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				ElseIf reset Then
					' Reached only when reset is True and the connection is already open; it
					' forces a fresh session for ChangeDatabase and ResetConnection.
					_SQLData.SelectCommand.Connection.Close()
					_SQLData.SelectCommand.Connection.Open()
					If Not String.IsNullOrEmpty(_SQLDB) Then _SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				End If
				' Also covers an open connection sitting on another database. Example: _SQLDB
				' "Mail" while the connection is on "master" leads to ChangeDatabase("Mail"), and
				' the comparison ignores case.
				If Not String.IsNullOrEmpty(_SQLDB) AndAlso Not _SQLData.SelectCommand.Connection.Database.Equals(_SQLDB, StringComparison.InvariantCultureIgnoreCase) Then
					_SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				End If
			Catch ex As Exception
				' The connection to the database failed. Open it again then change databases.
				If ex.Message.StartsWith("A transport-level error has occurred when sending", StringComparison.InvariantCultureIgnoreCase) Then
					_SQLData.SelectCommand.Connection.Close()
					_SQLData.SelectCommand.Connection.Open()
					_SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				Else
					' Any error other than the transport-level one goes to the outer handler.
					Throw ex
				End If
			End Try
			' Nothing here means the command runs outside any transaction.
			_SQLData.SelectCommand.Transaction = _Transaction
			_SQLData.SelectCommand.CommandText = cmd
			Return True
		Catch ex As Exception
			' When rethrow is False the error is dropped and the method returns False.
			If rethrow Then Throw ex
		End Try
		Return False
	End Function

	''' <summary>
	''' Takes the same steps as SetupSelectCommand but reports failure as False: a timed-out wait, a
	''' connection that is not Open after the background attempt, or any exception. It attaches no
	''' transaction and leaves the command text empty.
	''' </summary>
	Public Function Connect() As Boolean
		Dim ar As IAsyncResult
		Dim async As ConnectDelegate
		Try
			If _SQLData Is Nothing AndAlso Not String.IsNullOrEmpty(_SQLServer) Then
				Login(_SQLServer, _SQLDB, _SQLUser, _SQLPW)
			End If
			If _Disposed OrElse _SQLData Is Nothing Then Return False

			_SQLData.SelectCommand.Parameters.Clear()
			_SQLData.SelectCommand.CommandTimeout = 0
			_SQLData.SelectCommand.CommandType = CommandType.Text

			Try
				If _SQLData.SelectCommand.Connection.State = ConnectionState.Closed OrElse _
				_SQLData.SelectCommand.Connection.State = ConnectionState.Broken Then
					async = New ConnectDelegate(AddressOf ConnectToServer)
					ar = async.BeginInvoke(Nothing, Nothing)
					If Not ar.AsyncWaitHandle.WaitOne(10000, False) Then
						Return False
					End If
					async.EndInvoke(ar)
					If _SQLData.SelectCommand.Connection.State <> ConnectionState.Open Then Return False
					If Not String.IsNullOrEmpty(_SQLDB) Then _SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				End If
				If Not String.IsNullOrEmpty(_SQLDB) AndAlso Not _SQLData.SelectCommand.Connection.Database.Equals(_SQLDB, StringComparison.InvariantCultureIgnoreCase) Then
					_SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				End If
			Catch ex As Exception
				' The connection to the database failed. Open it again then change databases.
				If ex.Message.StartsWith("A transport-level error has occurred when sending", StringComparison.InvariantCultureIgnoreCase) Then
					_SQLData.SelectCommand.Connection.Close()
					_SQLData.SelectCommand.Connection.Open()
					_SQLData.SelectCommand.Connection.ChangeDatabase(_SQLDB)
				Else
					Throw ex
				End If
			End Try
			_SQLData.SelectCommand.CommandText = ""
			Return True
		Catch
		End Try
		Return False
	End Function

	''' <summary>
	''' Runs on the BeginInvoke thread; its errors are swallowed, so callers learn the outcome only
	''' from the connection state or from a second open.
	''' </summary>
	Private Sub ConnectToServer()
		Try
			_SQLData.SelectCommand.Connection.Close()
			_SQLData.SelectCommand.Connection.Open()
		Catch
		End Try
	End Sub
#End Region

	''' <summary>
	''' Commands and adapter are released only on the first call with disposing True; the flag is
	''' set in every case, so the accessors return Nothing afterwards.
	''' </summary>
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		If Not _Disposed Then
			If disposing Then
				If _SQLData IsNot Nothing Then
					DisposeCommand(_SQLData.DeleteCommand)
					DisposeCommand(_SQLData.InsertCommand)
					DisposeCommand(_SQLData.SelectCommand)
					DisposeCommand(_SQLData.UpdateCommand)
					_SQLData.Dispose()
				End If
			End If
		End If
		_Disposed = True
	End Sub
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
	''' <summary>
	''' ClearPool drops pooled connections for this connection string before the close; errors
	''' during either step are ignored so the command is still disposed.
	''' </summary>
	Private Sub DisposeCommand(ByVal cmd As SqlCommand)
		If cmd Is Nothing Then Exit Sub
		If cmd.Connection IsNot Nothing Then
			Try
				SqlConnection.ClearPool(cmd.Connection)
				cmd.Connection.Close()
			Catch
			End Try
		End If
		cmd.Dispose()
	End Sub
	''' <summary>
	''' Lets the connection open run through BeginInvoke so the caller can bound the wait.
	''' </summary>
	Private Delegate Sub ConnectDelegate()
	Private Delegate Function ConnectAsyncDelegate(ByVal Command As String, ByVal db As String) As Boolean
End Class
