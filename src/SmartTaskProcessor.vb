Imports DevExpress.XtraRichEdit.Import.Doc
Imports DevExpress.XtraSpreadsheet
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports MailBee.Mime
Imports Atp.Ftp.Parameters
Imports Atp.Ftp
Imports Atp.FileSystem
Imports System.Threading
Imports MailBee
Imports System.Data.OleDb
Imports Lazop.Api.Response
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Formatting

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because this field is declared WithEvents, VB wraps it in a property. Each assignment
    ''' detaches any Handles-bound methods from the old instance and attaches them to the new one,
    ''' and assigning Nothing detaches them. Friend access lets any code in the same assembly reach
    ''' it, not only the other parts of this partial class.
    ''' </summary>
    Friend WithEvents DataColumn40 As System.Data.DataColumn
    ''' <summary>
    ''' Declaring the field creates no object. It stays Nothing until the initialization code
    ''' assigns it, so reading any of its properties before then throws a NullReferenceException.
    ''' </summary>
    Friend WithEvents colTaskDescription As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents DataColumn39 As DataColumn
    ''' <summary>
    ''' A DataColumn can belong to only one DataTable at a time. Adding the same instance to a
    ''' second table's Columns collection throws an ArgumentException, so each of these fields must
    ''' be added to exactly one table.
    ''' </summary>
    Friend WithEvents DataColumn41 As DataColumn
    Friend WithEvents DataColumn42 As DataColumn
    Friend WithEvents DataColumn43 As DataColumn
    Friend WithEvents colAcDBConnectionName As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colDBInstanceName As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colDBDatabaseName As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents DataColumn44 As DataColumn
    Friend WithEvents DataColumn45 As DataColumn
    Friend WithEvents DataColumn46 As DataColumn
    Friend WithEvents DataColumn47 As DataColumn
    Friend WithEvents DataColumn48 As DataColumn
    Friend WithEvents DataColumn49 As DataColumn
    Friend WithEvents DataColumn50 As DataColumn
    Friend WithEvents DataColumn51 As DataColumn
    Friend WithEvents DataColumn52 As DataColumn
    Friend WithEvents DataColumn53 As DataColumn
    Friend WithEvents DataColumn54 As DataColumn
    Friend WithEvents DataColumn55 As DataColumn
    Friend WithEvents DataColumn56 As DataColumn
    Friend WithEvents DataColumn57 As DataColumn
    Friend WithEvents DataColumn58 As DataColumn
    Friend WithEvents DataColumn59 As DataColumn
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
    Friend WithEvents DataColumn71 As DataColumn
    Friend WithEvents DataColumn72 As DataColumn
    Friend WithEvents DataColumn73 As DataColumn
    Friend WithEvents DataColumn74 As DataColumn
    Friend WithEvents DataColumn75 As DataColumn
    Friend WithEvents DataColumn76 As DataColumn
    Friend WithEvents DataColumn77 As DataColumn
    Friend WithEvents DataColumn78 As DataColumn
    Friend WithEvents DataColumn79 As DataColumn
    Friend WithEvents DataColumn80 As DataColumn
    Friend WithEvents DataColumn81 As DataColumn
    Friend WithEvents DataColumn82 As DataColumn
    Friend WithEvents DataColumn83 As DataColumn
    Friend WithEvents DataColumn84 As DataColumn
    Friend WithEvents DataColumn85 As DataColumn
    Friend WithEvents DataColumn86 As DataColumn
    Friend WithEvents DataColumn87 As DataColumn
    Friend WithEvents DataColumn88 As DataColumn
    Friend WithEvents DataColumn89 As DataColumn
    Friend WithEvents DataColumn90 As DataColumn
    Friend WithEvents DataColumn91 As DataColumn
    Friend WithEvents DataColumn92 As DataColumn
    Friend WithEvents DataColumn93 As DataColumn
    Friend WithEvents DataColumn94 As DataColumn
    Friend WithEvents DataColumn95 As DataColumn
    ''' <summary>
    ''' A WinForms control may only be touched from the thread that created it. Code on a worker
    ''' thread that changes this label's text must marshal through Invoke or BeginInvoke, or it can
    ''' raise an InvalidOperationException for cross-thread access.
    ''' </summary>
    Friend WithEvents lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' A ProgressBarControl value outside its Minimum and Maximum is clamped to that range, so the
    ''' bar stops at either end instead of raising an error.
    ''' </summary>
    Friend WithEvents pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' The table holds no rows until something fills or adds them. Its columns appear in the order
    ''' of the Add calls on its Columns collection, not the order in which the fields below are
    ''' declared (96, 98, 99, 97).
    ''' </summary>
    Friend WithEvents dtTaskVersionCompatible As DataTable
    Friend WithEvents DataColumn96 As DataColumn
    Friend WithEvents DataColumn98 As DataColumn
    Friend WithEvents DataColumn99 As DataColumn
    Friend WithEvents DataColumn97 As DataColumn
    ''' <summary>
    ''' A grid column shows nothing in a view until it is added to that view's Columns collection,
    ''' and it stays hidden while its Visible property is False.
    ''' </summary>
    Friend WithEvents colExecuteTimeOption As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colAcClientSocketSubCompID As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colAcDBConnectionID As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colBranchAcCompanyID As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeGLDistribution As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockAlertLevel As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCommissionSetting As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockExtraRemark As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockIsActive As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockISBN As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice3 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice4 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockPrice5 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockReorderLevel As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice3 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice4 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockPrice5 As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' The cell shows whatever text the bound row holds. Changing the displayed column has no
    ''' effect on the underlying row value unless the cell is edited.
    ''' </summary>
    Friend WithEvents colParentDBConnectionString As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colParentDBDatabaseName As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colParentDBInstanceName As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' These columns, like the earlier numbered ones, are separate objects from the grid columns
    ''' above. Renaming a DataColumn's ColumnName does not update any grid column that finds its
    ''' data through a matching name.
    ''' </summary>
    Friend WithEvents DataColumn100 As DataColumn
    Friend WithEvents DataColumn101 As DataColumn
    Friend WithEvents DataColumn102 As DataColumn
    Friend WithEvents DataColumn103 As DataColumn
    Friend WithEvents DataColumn104 As DataColumn
    Friend WithEvents DataColumn105 As DataColumn
    Friend WithEvents DataColumn106 As DataColumn
    Friend WithEvents DataColumn107 As DataColumn
    Friend WithEvents colCopyIfChangeStockNotes As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockReferenceCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfNewStockReferenceCost As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents DataColumn108 As DataColumn
    Friend WithEvents DataColumn109 As DataColumn
    Friend WithEvents DataColumn110 As DataColumn
    Friend WithEvents DataColumn111 As DataColumn
    Friend WithEvents DataColumn112 As DataColumn
    Friend WithEvents DataColumn113 As DataColumn
    Friend WithEvents DataColumn114 As DataColumn
    Friend WithEvents DataColumn115 As DataColumn
    Friend WithEvents DataColumn116 As DataColumn
    Friend WithEvents DataColumn117 As DataColumn
    Friend WithEvents DataColumn118 As DataColumn
    Friend WithEvents DataColumn119 As DataColumn
    Friend WithEvents DataColumn120 As DataColumn
    Friend WithEvents DataColumn121 As DataColumn
    Friend WithEvents DataColumn122 As DataColumn
    Friend WithEvents DataColumn123 As DataColumn
    Friend WithEvents DataColumn124 As DataColumn
    Friend WithEvents DataColumn125 As DataColumn
    Friend WithEvents colCopyIfNewStockCostingMethod As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCostingMethod As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockBrand As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockGroup As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockCategory As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockColor As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockSize As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockUDGroup1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockUDGroup2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCopyIfChangeStockUDGroup3 As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' Each of these check editors is a shared template, like the one for processed rows. Editing a
    ''' single item affects every cell assigned to it.
    ''' </summary>
    Friend WithEvents chkCopyIfChangeGLDistribution As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    ''' <summary>
    ''' A repository item only affects cells once it is assigned as a column's ColumnEdit and
    ''' registered in the grid's RepositoryItems. Until then, changing its properties has no visible
    ''' effect.
    ''' </summary>
    Friend WithEvents chkCopyIfChangeStockAlertLevel As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCommissionSetting As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockExtraRemark As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockIsActive As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockISBN As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice4 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice5 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockReorderLevel As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice4 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice5 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockNotes As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockReferenceCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockReferenceCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockCostingMethod As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCostingMethod As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockBrand As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockGroup As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCategory As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockColor As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockSize As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents DataColumn130 As DataColumn
    Friend WithEvents DataColumn131 As DataColumn
    Friend WithEvents DataColumn132 As DataColumn
    Friend WithEvents DataColumn133 As DataColumn
    ''' <summary>
    ''' A single-line cell clips long text when it is displayed. Only the shown text is cut, and the
    ''' stored value in the row stays whole.
    ''' </summary>
    Friend WithEvents colCustomizeCustomerInsertScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCustomizeCustomerSelectScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colIsEnableCustomizeCustomerInsertScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colIsEnableCustomizeCustomerSelectScript As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' A DataColumn's DataType can only be changed while the owning table holds no data. After rows
    ''' are filled, setting it throws an ArgumentException.
    ''' </summary>
    Friend WithEvents DataColumn126 As DataColumn
    Friend WithEvents DataColumn127 As DataColumn
    Friend WithEvents DataColumn128 As DataColumn
    Friend WithEvents DataColumn129 As DataColumn

    ''' <summary>
    ''' Each use of these constants is compiled in as the literal string. When a name is used to
    ''' look up a DataSet table, a name with no exact match falls back to a case-insensitive search.
    ''' That search throws if two tables differ only in case, so these names must stay distinct even
    ''' when case is ignored.
    ''' </summary>
    Private Const FTableDBConnection As String = "AcDBConnection"
    ''' <summary>
    ''' Table lookup by name compares whole names, not prefixes. A lookup by this value never
    ''' returns the table named by FTableFixTime, even though that name starts with it.
    ''' </summary>
    Private Const FTableTask As String = "AcTask"
    Private Const FTableFixTime As String = "AcTaskFixTime"
    Private Const FTableTaskQueue As String = "TaskQueue"
    ''' <summary>
    ''' A DataTable's TableName must equal one of these values for a lookup by constant to find it.
    ''' Renaming a table means changing both the constant and that TableName together.
    ''' </summary>
    Private Const FTableTaskVersionCompatible As String = "TaskVersionCompatible"

    ''' <summary>
    ''' This stays Nothing until a table is assigned. Reading Rows or Columns before that throws.
    ''' </summary>
    Private FDBConnectionList As DataTable
    ''' <summary>
    ''' This and the connection string start as Nothing, not as an empty string.
    ''' String.IsNullOrEmpty treats both cases as blank.
    ''' </summary>
    Private FAcDBConnectionID As String
    ''' <summary>
    ''' In VB, comparing a String with the = operator treats Nothing and an empty string as equal,
    ''' so a check such as FAcDBConnectionID = "" is True while the field is still Nothing. A
    ''' SqlConnection built from a Nothing connection string has an empty ConnectionString, and
    ''' calling Open on it throws an InvalidOperationException.
    ''' </summary>
    Private FDBConnectionString As String
End Class
