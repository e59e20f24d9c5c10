Partial Class dpm20050SetupWizardSubComp
    Inherits ValbeRo.smartScreenBase

    Public WithEvents txtParentDBDatabaseName As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtParentDBInstanceName As DevExpress.XtraEditors.TextEdit
    Public WithEvents chkParentDBIntegratedSecurity As DevExpress.XtraEditors.CheckEdit
    Public WithEvents txtParentDBPassword As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtParentDBUserName As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtParentDBConnectionString As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtSubCompDBConnectionString As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtSubCompDBDatabaseName As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtSubCompDBInstanceName As DevExpress.XtraEditors.TextEdit
    Public WithEvents chkSubCompDBIntegratedSecurity As DevExpress.XtraEditors.CheckEdit
    Public WithEvents txtSubCompDBPassword As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtSubCompDBUserName As DevExpress.XtraEditors.TextEdit
End Class
