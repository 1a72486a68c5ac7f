' Binds the AnagBase behaviour to the ImpExcelAnagInfo table and declares the TipoAnag codes None,
' ArtForn and DocMag.
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer

Public Class ImpExcelAnagInfo
	Inherits AnagBase

#Region "Enumerations"

	Public Enum TipoAnag As Short
		None
		ArtForn
		DocMag
	End Enum

#End Region

	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

		MyBase.New(DBParams, "ImpExcelAnagInfo", "ImpExcelAnagInfo", Nothing)
	End Sub

End Class
