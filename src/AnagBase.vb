Imports Sydadex.[Shared]

''' <summary>
''' Abstract base that holds one open SQL Server connection per instance and builds SELECT
''' statements against a view. Subclasses pass in the table, view and key column names through the
''' constructor. Callers must dispose an instance to close its connection.
''' </summary>
Public MustInherit Class AnagBase
    Implements IDisposable

#Region "Declarations"
    ''' <summary>
    ''' Used as the default DataTable name in ItemList; subclasses run their code and ID lookups
    ''' against this table rather than the view.
    ''' </summary>
    Protected ReadOnly _TableName As String
    ''' <summary>
    ''' Every query built in this class reads from this view: the list, the hashtable, the count,
    ''' the page count and the schema.
    ''' </summary>
    Protected ReadOnly _ViewName As String
    ''' <summary>
    ''' Default primary key for ItemList when the caller passes none; it is not ReadOnly so subclass
    ''' constructors can assign it again.
    ''' </summary>
    Protected _ListPrimaryKey As String()
    Protected ReadOnly _MSSqlServer As New DB.SqlServer.MSSqlServer
    Protected _DBParams As DB.SqlServer.MSSqlServer.DBParams
    ''' <summary>
    ''' Opened once in the constructor and shared by every query of the instance; only Dispose
    ''' closes it.
    ''' </summary>
    Protected _DBConn As Data.SqlClient.SqlConnection = Nothing
#End Region

    Public Function ItemListSchema() As DataTable
        ' Describes the view's columns, which can differ from the table's columns.
        Return _MSSqlServer.GetTableSchema(_ViewName, _DBConn)
    End Function

    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing,
                             Optional PrimaryKey() As String = Nothing, Optional DataTableName As String = Nothing) As DataTable
        ' Fields are joined with commas, and Nothing or an empty array selects every column; for
        ' example {"ID","Name"} gives "SELECT ID,Name FROM" followed by the view name.
        Dim Qry As String = String.Format("SELECT {0} FROM {1}", If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)), _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            ' Filter and Sort are pasted in as raw SQL text, so they must already be valid SQL
            ' expressions.
            Qry &= String.Format(" WHERE {0}", Filter)
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            Qry &= String.Format(" ORDER BY {0}", Sort)
        End If
        ' A PrimaryKey passed by the caller replaces _ListPrimaryKey, and a Nothing DataTableName
        ' falls back to _TableName.
        Return _MSSqlServer.GetDataTable(Qry, _DBConn, If(PrimaryKey.IsNullOrEmpty(), _ListPrimaryKey, PrimaryKey), 360, If(DataTableName, _TableName))
    End Function

    Public Function HTItemList(Key_TableFieldName As String, Value_TableFieldName As String, Optional Filter As String = Nothing) As Hashtable
        Dim Qry As String = String.Format("SELECT {0}, {1} FROM {2}", Key_TableFieldName, Value_TableFieldName, _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= String.Format(" WHERE {0}", Filter)
        End If
        ' Both column names go into the select list and are also passed on as the names used to
        ' build the key/value pairs.
        Return _MSSqlServer.GetHashTable(Qry, Key_TableFieldName, Value_TableFieldName, _DBConn)
    End Function

    Public Overridable Function Count(Optional Filter As String = Nothing) As Integer
        Dim Qry As String = String.Format("SELECT COUNT(*) FROM {0}", _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= String.Format(" WHERE {0}", Filter)
        End If
        ' COUNT(*) always yields one row, so the scalar is never missing here.
        Return CInt(_MSSqlServer.ExecuteScalar(Qry, _DBConn))
    End Function

    Public Overridable Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer
        Dim PageCount As Integer = 0
        Dim Qry As String = String.Format("SELECT COUNT(*) FROM {0}", _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= String.Format(" WHERE {0}", Filter)
        End If
        Log.WriteLog(Log.LevelType.Debug, , String.Format("GetPageCount: '{0}'", Qry))
        Dim RowCount As Integer = CInt(_MSSqlServer.ExecuteScalar(Qry, _DBConn))
        If RowCount > 0 Then
            ' This is ceiling division. For example, 45 rows at 20 per page gives 2 with remainder
            ' 5, so 3 pages; 40 rows gives exactly 2. Zero rows returns 0 without dividing, while
            ' rows with a MaxPageRows of 0 raise DivideByZeroException.
            PageCount = RowCount \ MaxPageRows
            If RowCount Mod MaxPageRows <> 0 Then PageCount += 1
            If PageCount = 0 AndAlso RowCount <> 0 Then PageCount = 1
        End If
        Return PageCount
    End Function

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, ViewName As String, ListPrimaryKey As String())
        _DBParams = DBParams
        ' The connection is opened eagerly, so if opening fails the constructor throws and no
        ' instance exists.
        _DBConn = _MSSqlServer.OpenDBConn(_DBParams, _DefCommandTimeout, 120)
        _TableName = TableName
        _ViewName = ViewName
        _ListPrimaryKey = ListPrimaryKey
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Only the managed path (disposing True) closes and disposes the connection; disposedValue
    ''' makes any later call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    If _DBConn.State = ConnectionState.Open Then
                        _DBConn.Close()
                    End If
                    _DBConn.Dispose()
                End If
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

End Class
