Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

#Region "Cash Drop Controls"


#End Region

#Region "Inventory Adjustment Controls"

#End Region

#Region "Treez API"

#End Region

End Class
