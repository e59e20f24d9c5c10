Imports System.Data.SqlClient
Imports System.Text.Encoding
Imports System.Web

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Imports SmartAccLibrary

Partial Public Class SmartSyncManager


End Class
