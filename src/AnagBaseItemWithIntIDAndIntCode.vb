Imports System.Data.SqlClient

''' <summary>
''' Adds an integer code column to integer IDs. Lookups and the uniqueness check use _TableName,
''' while GetItemCodes reads the view.
''' </summary>
Public MustInherit Class AnagBaseItemWithIntIDAndIntCode
    Inherits AnagBaseItemWithIntID

    Protected ReadOnly _TableField_Codice As String

    Protected Function CheckUniqueItemCod(Codice As Integer, ItemID As Integer) As Boolean
        If String.IsNullOrEmpty(_TableField_ID) OrElse String.IsNullOrEmpty(_TableField_Codice) Then Return True
        ' With ItemID -1, every row carrying the code is counted. Otherwise the row with that ID
        ' is left out, so re-saving an item with its own code still passes.
        Dim Qry As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2}{3}", _TableName, _TableField_Codice, Codice, If(ItemID = -1, String.Empty, String.Format(" AND {0} <> {1}", _TableField_ID, ItemID)))
        Return CInt(_MSSqlServer.ExecuteScalar(Qry, _DBConn)) = 0
    End Function

    Public Function GetItemID(Codice As Integer) As Integer
        If String.IsNullOrEmpty(_TableField_Codice) Then Return -1
        Dim Res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _TableField_ID, _TableName, _TableField_Codice, Codice), _DBConn)
        ' Returns -1 when the query finds no row.
        Return If(Res Is Nothing, -1, CInt(Res))
    End Function

    Public Overridable Function GetItemCode(ID As Integer) As Integer
        If String.IsNullOrEmpty(_TableField_Codice) Then Return -1
        Dim Res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", _TableField_Codice, _TableName, _TableField_ID, ID), _DBConn)
        ' Returns -1 for a missing row and for a NULL code alike.
        Return If(Res Is Nothing OrElse IsDBNull(Res), -1, CInt(Res))
    End Function

    Public Function GetItemCodes(Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional SortFields As String() = Nothing, Optional TopN As Integer = 0, Optional Distinct As Boolean = False) As ObjectModel.Collection(Of Integer)
        If String.IsNullOrEmpty(_TableField_Codice) Then Return New ObjectModel.Collection(Of Integer)
        ' SortFields are selected ahead of the code column, and the code column is added only when
        ' it is not already in the list. For example, {"Name"} with code column Code gives "Name,
        ' Code", while {"Code","Name"} stays as is. Only the code column is read back.
        Dim FieldList As String = If(SortFields Is Nothing OrElse SortFields.Length = 0, _TableField_Codice, String.Format("{0}{1}", String.Join(", ", SortFields), If(Array.IndexOf(SortFields, _TableField_Codice) = -1, String.Format(", {0}", _TableField_Codice), String.Empty)))
        ' TopN is applied by SQL before the Distinct step below, so Distinct can return fewer than
        ' TopN values.
        Dim Qry As String = String.Format("SELECT{0} {1} FROM {2}", If(TopN > 0, String.Format(" TOP {0}", TopN), String.Empty), FieldList, _ViewName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            Qry &= " ORDER BY " & Sort
        End If
        Dim L As New ObjectModel.Collection(Of Integer)
        Dim Val As Integer
        Using RS As SqlDataReader = _MSSqlServer.ExecuteReader(Qry, _DBConn, CommandBehavior.SingleResult, 360)
            Do While RS.Read
                Val = CInt(RS(_TableField_Codice))
                ' Duplicates are removed in memory, keeping the first occurrence in read order.
                ' Each IndexOf scans the list, so the cost grows with the square of the row count.
                If Distinct Then
                    If L.IndexOf(Val) = -1 Then L.Add(Val)
                Else
                    L.Add(Val)
                End If
            Loop
        End Using
        Return L
    End Function

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, TableField_Codice As String, ListPrimaryKey As String())
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, ListPrimaryKey)
        _TableField_Codice = TableField_Codice
    End Sub
End Class
