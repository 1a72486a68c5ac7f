' Stand-in for the maker's assembly Sydadex.DB.SqlServer (not served by any registry): the members of
' MSSqlServer that Sydadex.Anag calls, doing their work through System.Data.SqlClient.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace Sydadex.DB.SqlServer

    Public Class MSSqlServer

        ''' <summary>Command timeouts given to OpenDBConn, kept for the calls that take none.</summary>
        Private Shared ReadOnly _CommandTimeouts As New ConditionalWeakTable(Of SqlConnection, Object)

        Public Enum ReturnValueType
            None
            ReturnStatus
            ExecResult
        End Enum

        ''' <summary>Connection settings: Server is "host,port" or a host name.</summary>
        Public Class DBParams
            Public Property Server As String
            Public Property Database As String
            Public Property User As String
            Public Property Password As String

            Public Sub New(Server As String, Database As String, User As String, Password As String)
                Me.Server = Server
                Me.Database = Database
                Me.User = User
                Me.Password = Password
            End Sub

            Public Function ConnectionString(Optional ConnectTimeout As Integer = 15) As String
                Dim CSB As New SqlConnectionStringBuilder With {
                    .DataSource = Server, .InitialCatalog = Database, .UserID = User, .Password = Password,
                    .ConnectTimeout = ConnectTimeout, .Encrypt = False}
                Return CSB.ConnectionString
            End Function
        End Class

        ''' <summary>A stored procedure call: its parameters by name and value, and the names of the
        ''' time-stamp and ID parameters whose values come back from the procedure.</summary>
        Public Class SqlDBStoredProc
            Public ReadOnly Name As String
            Public ReadOnly TimeStampFieldName As String
            Public ReadOnly IDFieldName As String
            Public ParamNames As String()
            Public ParamValues As Object()
            Public IDFieldValue As Object
            Public TimeStampFieldValue As Object

            Public Sub New(Name As String, Optional TimeStampFieldName As String = Nothing, Optional IDFieldName As String = Nothing)
                Me.Name = Name
                Me.TimeStampFieldName = TimeStampFieldName
                Me.IDFieldName = IDFieldName
            End Sub
        End Class

        Public Function OpenDBConn(DBParams As DBParams, CommandTimeout As Integer, Optional ConnectTimeout As Integer = 15) As SqlConnection
            Dim Conn As New SqlConnection(DBParams.ConnectionString(ConnectTimeout))
            Conn.Open()
            _CommandTimeouts.AddOrUpdate(Conn, CommandTimeout)
            Return Conn
        End Function

        Private Shared Function NewCommand(SQL As String, DBConn As SqlConnection, Optional CommandTimeout As Integer = -1) As SqlCommand
            Dim Cmd As New SqlCommand(SQL, DBConn)
            Dim Kept As Object = Nothing
            If CommandTimeout >= 0 Then
                Cmd.CommandTimeout = CommandTimeout
            ElseIf _CommandTimeouts.TryGetValue(DBConn, Kept) Then
                Cmd.CommandTimeout = CInt(Kept)
            End If
            Return Cmd
        End Function

        Public Function ExecuteReader(SQL As String, DBConn As SqlConnection, Behavior As CommandBehavior, Optional CommandTimeout As Integer = -1) As SqlDataReader
            Return NewCommand(SQL, DBConn, CommandTimeout).ExecuteReader(Behavior)
        End Function

        ''' <summary>The first column of the first row, or Nothing when no row comes back.</summary>
        Public Function ExecuteScalar(SQL As String, DBConn As SqlConnection) As Object
            Using Cmd As SqlCommand = NewCommand(SQL, DBConn)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The number of rows affected.</summary>
        Public Function ExecuteNonQuery(SQL As String, DBConn As SqlConnection, Optional CommandTimeout As Integer = -1) As Integer
            Using Cmd As SqlCommand = NewCommand(SQL, DBConn, CommandTimeout)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function NewCommand(SP As SqlDBStoredProc, DBConn As SqlConnection, CommandTimeout As Integer) As SqlCommand
            Dim Cmd As SqlCommand = NewCommand(SP.Name, DBConn, CommandTimeout)
            Cmd.CommandType = CommandType.StoredProcedure
            For i As Integer = 0 To If(SP.ParamNames Is Nothing, -1, SP.ParamNames.Length - 1)
                Dim Value As Object = If(SP.ParamValues(i), DBNull.Value)
                Dim P As SqlParameter
                If String.Equals(SP.ParamNames(i), SP.TimeStampFieldName, StringComparison.OrdinalIgnoreCase) Then
                    P = Cmd.Parameters.Add(SP.ParamNames(i), SqlDbType.Timestamp)
                    P.Direction = ParameterDirection.InputOutput
                ElseIf String.Equals(SP.ParamNames(i), SP.IDFieldName, StringComparison.OrdinalIgnoreCase) Then
                    P = Cmd.Parameters.Add(SP.ParamNames(i), SqlDbType.BigInt)
                    P.Direction = ParameterDirection.InputOutput
                Else
                    P = Cmd.Parameters.AddWithValue(SP.ParamNames(i), Value)
                End If
                P.Value = Value
            Next
            Cmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
            Return Cmd
        End Function

        Private Shared Sub ReadBack(SP As SqlDBStoredProc, Cmd As SqlCommand)
            If SP.TimeStampFieldName IsNot Nothing AndAlso Cmd.Parameters.Contains(SP.TimeStampFieldName) Then
                SP.TimeStampFieldValue = Cmd.Parameters(SP.TimeStampFieldName).Value
            End If
            If SP.IDFieldName IsNot Nothing AndAlso Cmd.Parameters.Contains(SP.IDFieldName) Then
                SP.IDFieldValue = Cmd.Parameters(SP.IDFieldName).Value
            End If
        End Sub

        ''' <summary>Runs the procedure; returns its return status or the rows affected, as ReturnValue asks, else 0.</summary>
        Public Function ExecStoredProcedure(SP As SqlDBStoredProc, DBConn As SqlConnection, Optional ReturnValue As ReturnValueType = ReturnValueType.None, Optional CommandTimeout As Integer = -1) As Integer
            Using Cmd As SqlCommand = NewCommand(SP, DBConn, CommandTimeout)
                Dim Rows As Integer = Cmd.ExecuteNonQuery()
                ReadBack(SP, Cmd)
                Select Case ReturnValue
                    Case ReturnValueType.ReturnStatus : Return CInt(Cmd.Parameters("@RETURN_VALUE").Value)
                    Case ReturnValueType.ExecResult : Return Rows
                    Case Else : Return 0
                End Select
            End Using
        End Function

        Private Shared Function Fill(Cmd As SqlCommand, PrimaryKey As Object, TableName As String, Optional AcceptChanges As Boolean = True) As DataTable
            Dim DT As New DataTable(If(TableName, String.Empty))
            Using DA As New SqlDataAdapter(Cmd)
                DA.AcceptChangesDuringFill = AcceptChanges
                DA.Fill(DT)
            End Using
            Dim Keys As String() = If(TryCast(PrimaryKey, String()), If(PrimaryKey Is Nothing, Nothing, {PrimaryKey.ToString}))
            If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                DT.PrimaryKey = Keys.Select(Function(K) DT.Columns(K)).ToArray
            End If
            Return DT
        End Function

        ''' <summary>The rows of a query, with PrimaryKey (one column name or an array of names) set on the table.</summary>
        Public Function GetDataTable(SQL As String, DBConn As SqlConnection, PrimaryKey As Object, Optional CommandTimeout As Integer = -1, Optional TableName As String = Nothing) As DataTable
            Using Cmd As SqlCommand = NewCommand(SQL, DBConn, CommandTimeout)
                Return Fill(Cmd, PrimaryKey, TableName)
            End Using
        End Function

        ''' <summary>The first result set of a stored procedure.</summary>
        Public Function GetDataTable(SP As SqlDBStoredProc, DBConn As SqlConnection, PrimaryKey As Object, CommandTimeout As Integer, AcceptChanges As Boolean, TableName As String) As DataTable
            Using Cmd As SqlCommand = NewCommand(SP, DBConn, CommandTimeout)
                Dim DT As DataTable = Fill(Cmd, PrimaryKey, TableName, AcceptChanges)
                ReadBack(SP, Cmd)
                Return DT
            End Using
        End Function

        Public Function GetHashTable(SQL As String, KeyField As String, ValueField As String, DBConn As SqlConnection) As Hashtable
            Dim HT As New Hashtable
            Using RS As SqlDataReader = ExecuteReader(SQL, DBConn, CommandBehavior.SingleResult)
                Do While RS.Read
                    HT(RS(KeyField)) = RS(ValueField)
                Loop
            End Using
            Return HT
        End Function

        ''' <summary>An empty table with the columns of a table or view.</summary>
        Public Function GetTableSchema(Name As String, DBConn As SqlConnection) As DataTable
            Return GetDataTable(String.Format("SELECT TOP 0 * FROM {0}", Name), DBConn, Nothing, -1, Name)
        End Function

    End Class

End Namespace
