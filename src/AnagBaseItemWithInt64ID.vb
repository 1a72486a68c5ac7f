Imports System.Text
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.[Shared]

''' <summary>
''' Adds an Int64 ID column to AnagBase and lists or pages item IDs read from the view.
''' </summary>
Public MustInherit Class AnagBaseItemWithInt64ID
    Inherits AnagBase
    ''' <summary>
    ''' Each row's value is read back by this name, so it must match the column name the query
    ''' returns.
    ''' </summary>
    Protected ReadOnly _TableField_ID As String

    Public Overridable Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As ObjectModel.Collection(Of Long)
        Dim Qry As New StringBuilder(String.Format("Select {0} FROM {1}", _TableField_ID, _ViewName))
        If Not String.IsNullOrEmpty(Filter) Then
            Qry.Append(String.Format(" WHERE {0}", Filter))
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            Qry.Append(String.Format(" ORDER BY {0}", Sort))
        End If
        Dim L As New ObjectModel.Collection(Of Long)
        Using RS As SqlDataReader = _MSSqlServer.ExecuteReader(Qry.ToString, _DBConn, CommandBehavior.SingleResult, 360)
            Do While RS.Read
                ' CLng converts each value, so a NULL ID raises an InvalidCastException.
                L.Add(CLng(RS(_TableField_ID)))
            Loop
        End Using
        Return L
    End Function

    Public Overridable Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As ObjectModel.Collection(Of Long)
        ' ROW_NUMBER requires an ORDER BY, so the ID column is used when no Sort is given.
        If String.IsNullOrEmpty(Sort) Then Sort = _TableField_ID
        ' Sort here only orders the row numbering. The Filter is appended to this inner SELECT, so
        ' rows are numbered after filtering.
        Dim Qry As New StringBuilder(String.Format("SELECT {0}, ROW_NUMBER() OVER (ORDER BY {1}) AS RowNum FROM {2}", _TableField_ID, Sort, _ViewName)) With {.Capacity = 1000}
        If Not String.IsNullOrEmpty(Filter) Then
            Qry.Append(String.Format(" WHERE {0}", Filter))
        End If
        ' Pages start at 1. For example, page 3 with 20 rows per page gives MinRow 41 and MaxRow
        ' 60. Page 0 gives -19 to 0, which no row number matches, so the result is empty.
        Dim MinRow As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim MaxRow As Integer = MinRow + MaxPageRows - 1
        ' RowNum cannot be filtered in the SELECT that defines it, hence the CTE wrapper; ORDER BY
        ' RowNum returns the IDs in Sort order.
        Qry = New StringBuilder(String.Format("With tmp As ({0}) Select {1} FROM tmp WHERE RowNum BETWEEN {2} And {3} ORDER BY RowNum", Qry, _TableField_ID, MinRow, MaxRow))
        Log.WriteLog(Log.LevelType.Debug, , String.Format("GetPageIDs: '{0}'", Qry))
        Dim L As New ObjectModel.Collection(Of Long)
        Using RS As SqlDataReader = _MSSqlServer.ExecuteReader(Qry.ToString, _DBConn, CommandBehavior.SingleResult, 360)
            Do While RS.Read
                L.Add(CLng(RS(_TableField_ID)))
            Loop
        End Using
        Return L
    End Function

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, ListPrimaryKey As String())
        MyBase.New(DBParams, TableName, ViewName, ListPrimaryKey)
        _TableField_ID = TableField_ID
        ' Assigns the same value the base constructor already stored.
        _ListPrimaryKey = ListPrimaryKey
    End Sub
End Class
