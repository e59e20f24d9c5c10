' Loads the WhatsApp API store settings from the first active row of AcWhatsAppStore. Its columns
' are copied into properties, and the stored client password is decrypted into ClientSecret.
Imports SmartAccLibrary
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Public Class WhatsAppSuduSettings
    Public Property IsSettingsFound As Boolean
    Public Property StoreId As String
    Public Property StoreDesc As String
    Public Property companyId As String
    Public Property ClientId As String
    Public Property ClientSecret As String
    Public Property BaseUrl As String
    Public Property WhatsAppRegisterEndPoint As String
    Public Property WhatsAppAuthEndPoint As String
    Public Property WhatsAppSendMsgEndPoint As String

    Public Sub New(paramMyConnection As SqlConnection)
        Dim dt As DataTable

        ' When no active row exists, IsSettingsFound stays False and every other property stays
        ' Nothing.
        Me.IsSettingsFound = False

        Dim oSqlCmd As New SymeTra("SELECT * FROM AcWhatsAppStore WHERE IsActive = 'Y'")
        dt = oSqlCmd.ExecuteDataTable(paramMyConnection)
        Dim oSmartAccSecurity As New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey(), SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV())

        ' The query has no ORDER BY, so when several rows are active, which one is used is not
        ' defined.
        If dt.Rows.Count > 0 Then
            With dt.Rows(0)

                Me.StoreId = .Item("AcWhatsAppStoreID")
                Me.StoreDesc = .Item("AcWhatsAppStoreDesc")
                Me.companyId = .Item("AcCompanyID")
                Me.ClientId = .Item("ClientId")
                Me.BaseUrl = .Item("BaseUrl")
                Me.WhatsAppRegisterEndPoint = .Item("WhatsAppRegisterEndPoint")
                Me.WhatsAppAuthEndPoint = .Item("WhatsAppAuthEndPoint")
                Me.WhatsAppSendMsgEndPoint = .Item("WhatsAppSendMsgEndPoint")

                ' Only the password column is decrypted, using the library's fixed triple DES key
                ' and IV. The other columns are used as stored.
                Dim sDecryptedStr = oSmartAccSecurity.Decrypt(.Item("ClientPassword").ToString)

                Me.ClientSecret = sDecryptedStr

                Me.IsSettingsFound = True
            End With
        End If
    End Sub


End Class
