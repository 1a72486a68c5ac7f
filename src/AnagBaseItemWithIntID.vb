Imports System.Data.SqlClient
Imports Sydadex.[Shared]

''' <summary>
''' Integer-ID counterpart of the Int64 class, with the same paging and an optional TopN row limit
''' in GetItemIDs.
''' </summary>
Public MustInherit Class AnagBaseItemWithIntID
    Inherits AnagBase
    Protected ReadOnly _TableField_ID As String

    Public Overridable Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional TopN As Integer = 0) As ObjectModel.Collection(Of Integer)
        ' A TopN of 0 or less adds no TOP clause; TopN 10 gives "SELECT TOP 10" followed by the ID
        ' column.
        Dim Qry As String = String.Format("SELECT {0}{1} FROM {2}", If(TopN > 0, String.Format("TOP {0} ", TopN), String.Empty), _TableField_ID, _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            Qry &= " ORDER BY " & Sort
        End If
        Dim L As New ObjectModel.Collection(Of Integer)
        Using RS As SqlDataReader = _MSSqlServer.ExecuteReader(Qry, _DBConn, CommandBehavior.SingleResult, 360)
            Do While RS.Read
                ' CInt fails on a NULL ID and on values outside the Integer range.
                L.Add(CInt(RS(_TableField_ID)))
            Loop
        End Using
        Return L
    End Function

    Public Overridable Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As ObjectModel.Collection(Of Integer)
        ' The ROW_NUMBER window needs an ordering, so it defaults to the ID column.
        If String.IsNullOrEmpty(Sort) Then Sort = _TableField_ID
        Dim Qry As String = String.Format("SELECT {0}, ROW_NUMBER() OVER (ORDER BY {1}) AS RowNum FROM {2}", _TableField_ID, Sort, _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= " WHERE " & Filter
        End If
        ' Pages are 1-based. For example, page 2 with 25 rows per page gives rows 26 to 50.
        Dim MinRow As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim MaxRow As Integer = MinRow + MaxPageRows - 1
        ' Numbering happens inside the CTE after the Filter is applied, and the outer query keeps
        ' only the page's range, in RowNum order.
        Qry = String.Format("WITH tmp AS ({0}) SELECT {1} FROM tmp WHERE RowNum BETWEEN {2} AND {3} ORDER BY RowNum", Qry, _TableField_ID, MinRow, MaxRow)
        Log.WriteLog(Log.LevelType.Debug, , String.Format("GetPageIDs: '{0}'", Qry))
        Dim L As New ObjectModel.Collection(Of Integer)
        Using RS As SqlDataReader = _MSSqlServer.ExecuteReader(Qry, _DBConn, CommandBehavior.SingleResult, 360)
            Do While RS.Read
                L.Add(CInt(RS(_TableField_ID)))
            Loop
        End Using
        Return L
    End Function

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, ListPrimaryKey As String())
        MyBase.New(DBParams, TableName, ViewName, ListPrimaryKey)
        _TableField_ID = TableField_ID
        _ListPrimaryKey = ListPrimaryKey
    End Sub
End Class
