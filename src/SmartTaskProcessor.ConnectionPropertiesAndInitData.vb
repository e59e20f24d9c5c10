' Initializes the task processor from the locally stored master dataset, either for one connection
' or for every active connection. For each selected connection row it builds the task queue. When
' any active task of that connection is a Sync task, it also gets database and minimum API
' versions from InitCompatibleVersion and records a failure row in dsTaskQueue if the versions
' don't fit. The connection ID and connection string live in fields that only DoInitData sets
' before reading data. Version limits are compared as strings, so the format of each value decides
' the outcome.
Imports DevExpress.Spreadsheet
Imports DevExpress.Spreadsheet.Charts
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports SmartAccLibrary
Imports DevExpress.XtraSpreadsheet.Model
Imports Atp.Ftp
Imports Atp.FileSystem
Imports SmartEInvoiceRestClient
Imports DevExpress.XtraSpreadsheet.Internal.History

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' Reads and writes the FAcDBConnectionID field directly. DoInitData overwrites the same field
    ''' with its argument, so a value set here before calling DoInitData does not survive the call.
    ''' </summary>
    Property AcDBConnectionID As String
        Get
            Return FAcDBConnectionID
        End Get
        Set(value As String)
            FAcDBConnectionID = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps FDBConnectionString the same way; DoInitData also overwrites it.
    ''' </summary>
    Property DBConnectionString As String
        Get
            Return FDBConnectionString
        End Get
        Set(value As String)
            FDBConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Stores both arguments, reloads the dataset file, then handles only connection rows whose
    ''' AcDBConnectionID equals the given ID. The version-compatible table is not cleared here, so
    ''' new rows are appended to whatever it already holds.
    ''' </summary>
    Public Sub DoInitData(paramAcDBConnectionID As String, paramDBConnectionString As String)
        FAcDBConnectionID = paramAcDBConnectionID
        FDBConnectionString = paramDBConnectionString

        Try
            ' IgnoreSchema loads data into dsMaster's existing tables and skips any inline schema.
            ' On failure the error is shown and processing continues with whatever dsMaster
            ' already contains.
            dsMaster.ReadXml(SmartClientEmbeddedDB.Instance.DatasetFile, Data.XmlReadMode.IgnoreSchema)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Read Properties", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' The ID is placed inside single quotes in the filter expression. If no row matches,
        ' Select returns an empty array and nothing further happens.
        For Each viwRow As DataRow In dsMaster.Tables(FTableDBConnection).Select(String.Format("AcDBConnectionID = '{0}'", FAcDBConnectionID))
            DoBuildTaskQueue(viwRow)

            ' Only current rows of this connection's tasks flagged IsActiveTask = 'Y' are scanned.
            Dim viwDataTask As New DataView(dsMaster.Tables(FTableTask), String.Format("AcDBConnectionID='{0}' AND IsActiveTask = 'Y'",
                                                                        viwRow("AcDBConnectionID").ToString), "", DataViewRowState.CurrentRows)
            'For each connection, check whether any sync task is active
            Dim isAnySyncTaskActive As Boolean = False
            For Each viwTaskRowView As DataRowView In viwDataTask
                Dim acTaskID As String = viwTaskRowView("AcTaskID").ToString
                Dim taskType As String = viwTaskRowView("TaskType").ToString
                Dim taskDescription As String = viwTaskRowView("TaskDescription").ToString
                ' StartsWith without a comparison argument is case-sensitive and culture-aware.
                ' The first match ends the scan, because one Sync task is enough to require the
                ' version check.
                If taskType.StartsWith("Sync") Then
                    isAnySyncTaskActive = True
                    Exit For
                End If
            Next
            'If any of the sync task active, then need to check GalsaRo and Parent GalsaRo version
            If isAnySyncTaskActive Then
                '*** GalsaRo Database Version Checking ***
                '* Need to make sure GalsaRo database version is compatible with the GalsaRo Process Manager Program *
                '**************************************************************************
                Dim paramDBVersion As String = String.Empty
                Dim paramMinimumAPIVersion As String = String.Empty
                Dim paramParentDBVersion As String = String.Empty
                Dim paramParentMinimumAPIVersion As String = String.Empty
                Dim paramIsParentFailed As Boolean = False
                ' The five variables are passed for InitCompatibleVersion to fill. Any it leaves
                ' untouched keep their empty or False starting values, and the checks below judge
                ' those values as they are.
                InitCompatibleVersion(viwRow, paramDBVersion, paramMinimumAPIVersion, paramParentDBVersion, paramParentMinimumAPIVersion, paramIsParentFailed)

                Dim paramIsCompatible As Boolean = True
                Dim paramErrorMessage As String = String.Empty
                ' These are string comparisons, not numeric ones. For example, "2026.3 Build 0000"
                ' is greater than "2026.2 Build 0004" because '3' sorts after '2' at the sixth
                ' character. An empty minimum API version is never greater, so it passes this
                ' test.
                If paramMinimumAPIVersion > "2026.2 Build 0004" Then
                    paramIsCompatible = False
                    paramErrorMessage = String.Format("GalsaRo Process Manager version is not compatible with Subsidiary Company GalsaRo. Please upgrade GalsaRo Process Manager program to {0} or above.", paramMinimumAPIVersion)
                End If
                ' An empty DB version sorts before "2021.1 Build 0000" and therefore counts as
                ' incompatible. Each later failing check overwrites paramErrorMessage, so only the
                ' text of the last failure is stored.
                If paramDBVersion < "2021.1 Build 0000" Then
                    paramIsCompatible = False
                    paramErrorMessage = String.Format("Subsidiary Company GalsaRo version is not compatible with GalsaRo Process Manager Program. Please upgrade GalsaRo to {0} or above.", "2021.1 Build 0000")
                End If

                ' When the parent connection failed, the parent failure message below replaces any
                ' earlier one, so this parent API check is skipped in that case.
                If Not paramIsParentFailed Then
                    If paramParentMinimumAPIVersion > "2026.2 Build 0004" Then
                        paramIsCompatible = False
                        paramErrorMessage = String.Format("GalsaRo Process Manager version is not compatible with Parent Company GalsaRo. Please upgrade GalsaRo Process Manager program to {0} or above.", paramParentMinimumAPIVersion)
                    End If
                End If
                ' A parent failure always marks the connection incompatible and overrides every
                ' earlier message. Otherwise, an empty parent DB version fails the minimum-version
                ' test in the Else branch.
                If paramIsParentFailed Then
                    paramIsCompatible = False
                    paramErrorMessage = "Failed to establish the connection to Parent Company GalsaRo database after 3 attempts. The connection is not successful. Please restart your server."
                Else
                    If paramParentDBVersion < "2021.1 Build 0000" Then
                        paramIsCompatible = False
                        paramErrorMessage = String.Format("Parent Company GalsaRo version is not compatible with GalsaRo Process Manager Program. Please upgrade GalsaRo to {0} or above.", "2021.1 Build 0000")
                    End If
                End If
                ' Only incompatible connections get a row, and IsVersionCompatible is always 'N'.
                ' A connection with no row therefore either had no active Sync task or passed
                ' every check.
                If Not paramIsCompatible Then
                    Dim viwTaskVersionCompatibleRow As DataRow = dsTaskQueue.Tables(FTableTaskVersionCompatible).NewRow
                    viwTaskVersionCompatibleRow("AcDBConnectionID") = viwRow("AcDBConnectionID").ToString
                    viwTaskVersionCompatibleRow("IsVersionCompatible") = "N"
                    viwTaskVersionCompatibleRow("Message") = paramErrorMessage
                    dsTaskQueue.Tables(FTableTaskVersionCompatible).Rows.Add(viwTaskVersionCompatibleRow)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Follows the same per-connection flow as DoInitData, but covers every connection with
    ''' IsActive='Y' and leaves the connection ID and connection string fields unchanged.
    ''' </summary>
    Public Sub DoInitDataForAllConnection()
        Try
            dsMaster.ReadXml(SmartClientEmbeddedDB.Instance.DatasetFile, Data.XmlReadMode.IgnoreSchema)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Read Properties", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' The table is cleared so that it reflects only this pass. The clear runs even when the
        ' dataset read above failed.
        dsTaskQueue.Tables(FTableTaskVersionCompatible).Clear()

        ' Selection here uses the IsActive flag, whereas DoInitData selects by ID regardless of
        ' that flag.
        For Each viwRow As DataRow In dsMaster.Tables(FTableDBConnection).Select("IsActive='Y'")

            DoBuildTaskQueue(viwRow)

            Dim viwDataTask As New DataView(dsMaster.Tables(FTableTask), String.Format("AcDBConnectionID='{0}' AND IsActiveTask = 'Y'",
                                                                        viwRow("AcDBConnectionID").ToString), "", DataViewRowState.CurrentRows)
            'For each connection, check whether any sync task is active
            Dim isAnySyncTaskActive As Boolean = False
            For Each viwTaskRowView As DataRowView In viwDataTask
                Dim acTaskID As String = viwTaskRowView("AcTaskID").ToString
                Dim taskType As String = viwTaskRowView("TaskType").ToString
                Dim taskDescription As String = viwTaskRowView("TaskDescription").ToString
                If taskType.StartsWith("Sync") Then
                    isAnySyncTaskActive = True
                    Exit For
                End If
            Next
            'If any of the sync task active, then need to check GalsaRo and Parent GalsaRo version
            If isAnySyncTaskActive Then
                '*** GalsaRo Database Version Checking ***
                '* Need to make sure GalsaRo database version is compatible with the GalsaRo Process Manager Program *
                '**************************************************************************
                Dim paramDBVersion As String = String.Empty
                Dim paramMinimumAPIVersion As String = String.Empty
                Dim paramParentDBVersion As String = String.Empty
                Dim paramParentMinimumAPIVersion As String = String.Empty
                Dim paramIsParentFailed As Boolean = False
                ' The same version checks and the same message precedence as in DoInitData apply
                ' from here to the end of the loop.
                InitCompatibleVersion(viwRow, paramDBVersion, paramMinimumAPIVersion, paramParentDBVersion, paramParentMinimumAPIVersion, paramIsParentFailed)

                Dim paramIsCompatible As Boolean = True
                Dim paramErrorMessage As String = String.Empty
                If paramMinimumAPIVersion > "2026.2 Build 0004" Then
                    paramIsCompatible = False
                    paramErrorMessage = String.Format("GalsaRo Process Manager version is not compatible with Subsidiary Company GalsaRo. Please upgrade GalsaRo Process Manager program to {0} or above.", paramMinimumAPIVersion)
                End If
                If paramDBVersion < "2021.1 Build 0000" Then
                    paramIsCompatible = False
                    paramErrorMessage = String.Format("Subsidiary Company GalsaRo version is not compatible with GalsaRo Process Manager Program. Please upgrade GalsaRo to {0} or above.", "2021.1 Build 0000")
                End If
                If Not paramIsParentFailed Then
                    If paramParentMinimumAPIVersion > "2026.2 Build 0004" Then
                        paramIsCompatible = False
                        paramErrorMessage = String.Format("GalsaRo Process Manager version is not compatible with Parent Company GalsaRo. Please upgrade GalsaRo Process Manager program to {0} or above.", paramParentMinimumAPIVersion)
                    End If
                End If
                If paramIsParentFailed Then
                    paramIsCompatible = False
                    paramErrorMessage = "Failed to establish the connection to Parent Company GalsaRo database after 3 attempts. The connection is not successful. Please restart your server."
                Else
                    If paramParentDBVersion < "2021.1 Build 0000" Then
                        paramIsCompatible = False
                        paramErrorMessage = String.Format("Parent Company GalsaRo version is not compatible with GalsaRo Process Manager Program. Please upgrade GalsaRo to {0} or above.", "2021.1 Build 0000")
                    End If
                End If
                ' Rows accumulate across all active connections in this pass, at most one per
                ' incompatible connection.
                If Not paramIsCompatible Then
                    Dim viwTaskVersionCompatibleRow As DataRow = dsTaskQueue.Tables(FTableTaskVersionCompatible).NewRow
                    viwTaskVersionCompatibleRow("AcDBConnectionID") = viwRow("AcDBConnectionID").ToString
                    viwTaskVersionCompatibleRow("IsVersionCompatible") = "N"
                    viwTaskVersionCompatibleRow("Message") = paramErrorMessage
                    dsTaskQueue.Tables(FTableTaskVersionCompatible).Rows.Add(viwTaskVersionCompatibleRow)
                End If
            End If

        Next
    End Sub
End Class
