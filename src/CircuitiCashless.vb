' Declares the CircuitoCashless table and view, their ID and Codice fields, and passes them to the
' base class, which provides all data access for these items.
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient

Public Class CircuitiCashless
	Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Constants"

    Private Const TBNAME_DATA_MAIN As String = "CircuitoCashless"
    Private Const VIEW_NAME_DATA_MAIN As String = "CircuitoCashless"
    Private Const VIEW_ID_FIELD_NAME As String = "IDCircuitoCashless"
    Private Const VIEW_COD_FIELD_NAME As String = "Codice"

#End Region

#Region "New"

    Public Sub New(ByVal DBParams As DBParams)
        ' Besides the ID field, this class also passes the Codice field name to the base
        ' constructor.
        MyBase.New(DBParams, TBNAME_DATA_MAIN, VIEW_NAME_DATA_MAIN, VIEW_ID_FIELD_NAME, VIEW_COD_FIELD_NAME, {"IDCircuitoCashless"})
    End Sub

#End Region

End Class
