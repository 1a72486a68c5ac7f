Imports System.Data.SqlClient

''' <summary>
''' Adds an integer code column; code checks and lookups query _TableName, not the view.
''' </summary>
Public MustInherit Class AnagBaseItemWithInt64IDAndIntCode
    Inherits AnagBaseItemWithInt64ID

    Protected ReadOnly _TableField_Codice As String

    Protected Function CheckUniqueItemCod(Codice As Integer, ItemID As Long) As Boolean
        ' If either column name is unset, the check is skipped and the code counts as unique.
        If String.IsNullOrEmpty(_TableField_ID) OrElse String.IsNullOrEmpty(_TableField_Codice) Then Return True
        ' An ItemID of -1 means a new item, so every row with the code counts. Otherwise the item
        ' itself is excluded so it can keep its own code. For example, code 7 and ID 12 add " AND"
        ' plus the ID column "<> 12".
        Dim Qry As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2}{3}", _TableName, _TableField_Codice, Codice, If(ItemID = -1, String.Empty, String.Format(" AND {0} <> {1}", _TableField_ID, ItemID)))
        Return CInt(_MSSqlServer.ExecuteScalar(Qry, _DBConn)) = 0
    End Function

    Public Function GetItemID(Codice As Integer) As Long
        If String.IsNullOrEmpty(_TableField_Codice) Then Return -1
        Dim Res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _TableField_ID, _TableName, _TableField_Codice, Codice), _DBConn)
        ' A missing row gives -1.
        Return If(Res Is Nothing, -1, CLng(Res))
    End Function

    Public Overridable Function GetItemCode(ID As Long) As Integer
        If String.IsNullOrEmpty(_TableField_Codice) Then Return -1
        Dim Res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", _TableField_Codice, _TableName, _TableField_ID, ID), _DBConn)
        ' Returns -1 both when no row matches and when the code is NULL.
        Return If(Res Is Nothing OrElse IsDBNull(Res), -1, CInt(Res))
    End Function

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, TableField_Codice As String, ListPrimaryKey As String())
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, ListPrimaryKey)
        _TableField_Codice = TableField_Codice
    End Sub
End Class
