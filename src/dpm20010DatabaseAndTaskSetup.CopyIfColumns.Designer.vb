Partial Class dpm20010DatabaseAndTaskSetup
    Inherits ValbeRo.smartScreenBase

    Friend WithEvents DataColumn60 As DataColumn
    Friend WithEvents DataColumn61 As DataColumn
    Friend WithEvents DataColumn62 As DataColumn
    Friend WithEvents DataColumn63 As DataColumn
    Friend WithEvents DataColumn64 As DataColumn
    Friend WithEvents DataColumn65 As DataColumn
    Friend WithEvents DataColumn66 As DataColumn
    Friend WithEvents DataColumn67 As DataColumn
    Friend WithEvents DataColumn68 As DataColumn
    Friend WithEvents DataColumn69 As DataColumn
    Friend WithEvents DataColumn70 As DataColumn
    Friend WithEvents colCopyIfNewStockCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockReferenceCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockCostingMethod As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice3 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice4 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice5 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockReferenceCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCostingMethod As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice3 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice4 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice5 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockIsActive As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockAlertLevel As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockReorderLevel As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeGLDistribution As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCommissionSetting As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockExtraRemark As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockISBN As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockNotes As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockBrand As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockGroup As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCategory As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockColor As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockSize As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockUDGroup1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockUDGroup2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockUDGroup3 As DevExpress.XtraGrid.Columns.GridColumn
End Class
