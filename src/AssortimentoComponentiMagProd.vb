' Holds one SQL Server connection, opened in the constructor, and runs two stored procedures on
' it: uspGetAssortimentoCompMagProd, whose rows come back as a DataTable, and
' uspSaveCompMagProdDiffInv, which saves one component's quantity. Both methods reuse _DBConn, so
' they work only between construction and Dispose, which closes and releases that connection. Each
' call builds a fresh MSSqlServer helper and passes parameter names and values as parallel arrays.
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class AssortimentoComponentiMagProd : Implements IDisposable

#Region "Private members"
    Private _DBConn As SqlClient.SqlConnection = Nothing
#End Region

#Region "Methods"
    Public Function ItemList(ByVal IDMagProd As Integer) As DataTable
        Dim sp As New SqlDBStoredProc("uspGetAssortimentoCompMagProd", _
                                      Nothing, _
                                      Nothing)
        ' Eseguo la uspGetAssortimentoCompMagProd
        sp.ParamNames = {"@IDMagProd"}
        ' The values line up with ParamNames by index, so IDMagProd fills @IDMagProd.
        sp.ParamValues = {IDMagProd}
        ItemList = New MSSqlServer().GetDataTable(sp, _DBConn, Nothing, Nothing, True, Nothing)
    End Function

    Public Sub SaveDiffInv(ByVal IDCompDistintaBase As Integer, ByVal IDMagProd As Integer, ByVal IDUnitaMisura As Integer, ByVal Data As Date, ByVal QtaDiffInv As Decimal)
        ' A zero difference writes nothing. QtaDiffInv 0 returns without touching the database,
        ' while -2.5 or 3 runs the procedure with all five values.
        If QtaDiffInv <> 0 Then
            Dim sp As New SqlDBStoredProc("uspSaveCompMagProdDiffInv", _
                                          Nothing, _
                                          Nothing)

            ' Eseguo la uspSaveCompMagProdDiffInv
            sp.ParamNames = New String() {"@IDCompDistintaBase", _
                                           "@IDMagProd", _
                                           "@IDUnitaMisura", _
                                           "@Data", _
                                           "@QtaDiffInv"}
            sp.ParamValues = New Object() {IDCompDistintaBase, _
                                            IDMagProd, _
                                            IDUnitaMisura, _
                                            Data, _
                                            QtaDiffInv}
            Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' Open DB connection
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue turns a second Dispose into a no-op. After the first call _DBConn is
        ' Nothing, so ItemList and SaveDiffInv no longer have a connection to use.
        If Not Me.disposedValue Then
            If disposing Then
                ' Close runs only on an open connection, and Dispose follows in either case.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                End If
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
