' Binds AnagBase to the view viewInfoCtrlIncasso_AliquotaIVAFattScontrino, passing the view name
' for both name arguments along with the IDInfoCtrlIncasso and Aliquota columns.
Imports Sydadex.DB.SqlServer

Public Class InfoCtrlIncassi_AliquotaIVAFattScontrino
  Inherits AnagBase

#Region "Costanti"
  Private Const COL_IDINFOCTRLINCASSO As String = "IDInfoCtrlIncasso"
  Private Const COL_ALIQUOTA As String = "Aliquota"
#End Region

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "viewInfoCtrlIncasso_AliquotaIVAFattScontrino", "viewInfoCtrlIncasso_AliquotaIVAFattScontrino",
               New String() {COL_IDINFOCTRLINCASSO, COL_ALIQUOTA})
  End Sub
End Class
