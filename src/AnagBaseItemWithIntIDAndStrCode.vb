Imports System.Data.SqlClient

''' <summary>
''' Adds a string code column to integer IDs. ItemCodExist goes through Count and so reads the view,
''' while the other lookups use _TableName.
''' </summary>
Public MustInherit Class AnagBaseItemWithIntIDAndStrCode
    Inherits AnagBaseItemWithIntID

    Protected ReadOnly _TableField_Codice As String

    Public Function ItemCodExist(Codice As String) As Boolean
        ' The code is trimmed and its quotes are doubled before it goes into the filter. A Nothing
        ' code raises NullReferenceException at Trim.
        Return Count(String.Format("{0} = '{1}'", _TableField_Codice, Codice.Trim.Replace("'", "''"))) > 0
    End Function

    Protected Function CheckUniqueItemCod(Codice As String, ItemID As Integer) As Boolean
        If String.IsNullOrEmpty(_TableField_ID) OrElse String.IsNullOrEmpty(_TableField_Codice) Then Return True
        ' The ID exclusion comes before the code condition, giving the same rule as the other
        ' classes: -1 counts every row with the code, and any other ID leaves that row out.
        Dim Qry As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1}{2} = '{3}'", _TableName, If(ItemID = -1, String.Empty, String.Format("{0} <> {1} AND ", _TableField_ID, ItemID)), _TableField_Codice, Codice.Trim.Replace("'", "''"))
        Return CInt(_MSSqlServer.ExecuteScalar(Qry, _DBConn)) = 0
    End Function

    Public Function GetItemID(Codice As String) As Integer
        ' An empty code returns -1 without a query, and the code is quoted but not trimmed.
        If String.IsNullOrEmpty(_TableField_Codice) OrElse String.IsNullOrEmpty(Codice) Then Return -1
        Dim Res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", _TableField_ID, _TableName, _TableField_Codice, Codice.Replace("'", "''")), _DBConn)
        Return If(Res Is Nothing, -1, CInt(Res))
    End Function

    Public Overridable Function GetItemCode(ID As Integer) As String
        If String.IsNullOrEmpty(_TableField_Codice) Then Return String.Empty
        Dim Res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", _TableField_Codice, _TableName, _TableField_ID, ID), _DBConn)
        ' Returns the trimmed code, or an empty string for a missing row or a NULL value.
        Return If(Res Is Nothing OrElse IsDBNull(Res), String.Empty, Res.ToString.Trim)
    End Function

    Public Function GetItemCodes(Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional TopN As Integer = 0, Optional Distinct As Boolean = False) As ObjectModel.Collection(Of String)
        If String.IsNullOrEmpty(_TableField_Codice) Then Return New ObjectModel.Collection(Of String)
        ' DISTINCT runs in SQL ahead of TOP, so TopN counts distinct codes; for example " DISTINCT
        ' TOP 10" followed by the code column. With DISTINCT, SQL Server lets Sort name only the
        ' selected code column.
        Dim Qry As String = String.Format("SELECT{0}{1} {2} FROM {3}", If(Distinct, " DISTINCT", String.Empty), If(TopN > 0, String.Format(" TOP {0}", TopN), String.Empty), _TableField_Codice, _TableName)
        If Not String.IsNullOrEmpty(Filter) Then
            Qry &= " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            Qry &= " ORDER BY " & Sort
        End If
        Dim L As New ObjectModel.Collection(Of String)
        Using RS As SqlDataReader = _MSSqlServer.ExecuteReader(Qry, _DBConn, CommandBehavior.SingleResult, 360)
            Do While RS.Read
                ' A NULL code becomes an empty string.
                L.Add(RS(_TableField_Codice).ToString)
            Loop
        End Using
        Return L
    End Function

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, TableField_Codice As String, ListPrimaryKey As String())
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, ListPrimaryKey)
        _TableField_Codice = TableField_Codice
    End Sub
End Class
