' Runs a series of per-entity sync jobs, each through a wrapper that builds a new worker for that
' entity. The wrapper hands the worker the manager's progress bar, progress label and error log,
' then calls its RunProcess with the manager's FAcDBConnection and MySyncTriggerMethod. Afterwards
' it reads the worker's error log back, so the next wrapper starts from the log built so far. Each
' wrapper returns True once RunProcess returns and False if any step throws. The wrappers never
' call one another, so the caller alone decides which entities run and in what order.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.Text
Imports System.Web
Imports DevExpress.Data.Browsing.Design.SqlDataSourceDesigning
Imports DevExpress.DirectX.Common.Direct2D
Imports DevExpress.RichEdit.Export.Html
Imports DevExpress.Data.Linq.StringsHelpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit.Fields.CodeParser
Imports ValbeRo.SmartSyncBase
Imports Newtonsoft.Json

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Passed unchanged as the second RunProcess argument in every wrapper. A wrapper reads it when
    ''' it runs, not earlier, so it must be set before the first DoSync_ call; changing it between
    ''' calls affects only the later ones.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum
    ''' <summary>
    ''' Lent to each worker by reference. The same control serves every entity, so whatever state
    ''' one worker leaves on it is what the next worker starts with.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Shared with every worker in the same way as pbarMaster; the wrappers only pass it along and
    ''' never write to it themselves.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Error log threaded through every wrapper: it is given to the worker before RunProcess and
    ''' read back after it. Calling several wrappers in turn therefore builds one running log. If it
    ''' is Nothing when a wrapper starts, the worker receives Nothing.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit
    Public Property CustomScripts As String

#Region "Actual Sync Process "
    ''' <summary>
    ''' Every wrapper below follows this pattern. It returns True only when RunProcess on a new
    ''' SyncAcTerm completes without throwing. Any exception yields False, including one from
    ''' constructing the worker or setting its properties, and this method does not record the
    ''' exception.
    ''' </summary>
    Public Function DoSync_AcTerm() As Boolean
        ' Starting from False means any exit that skips the success assignment reports failure.
        DoSync_AcTerm = False
        Try
            ' A new worker per call, so nothing from an earlier run of the same entity carries
            ' over except what the three properties pass in.
            Dim m As New SyncAcTerm
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            ' Set before RunProcess so the worker adds to the log collected by earlier wrappers
            ' rather than starting its own.
            m.SyncErrorLog = SyncErrorLog

            ' Every wrapper uses the manager's FAcDBConnection, so all entities sync over the same
            ' connection object.
            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            ' The copy-back takes whatever builder the worker holds afterwards, whether the
            ' instance it was given or one it replaced. It is skipped when RunProcess throws, so a
            ' replacement builder made inside a failed run is lost. Text added to the original
            ' instance stays visible, because both sides pointed to it.
            SyncErrorLog = m.SyncErrorLog
            ' Reached only after a normal return. True says nothing about record-level problems
            ' the worker may have written to SyncErrorLog.
            DoSync_AcTerm = True
        Catch ex As Exception
            ' The exception in ex goes unused, so callers see only False and must look in
            ' SyncErrorLog or elsewhere for details.
            DoSync_AcTerm = False
        End Try
    End Function
    ''' <summary>
    ''' Same flow with SyncAcSupGroup as the worker. When this returns False, the manager's
    ''' SyncErrorLog reference is the same as before the call.
    ''' </summary>
    Public Function DoSync_AcSupGroup() As Boolean
        DoSync_AcSupGroup = False
        Try
            Dim m As New SyncAcSupGroup
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcSupGroup = True
        Catch ex As Exception
            DoSync_AcSupGroup = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcSupUDGroup. The worker is dropped when the method ends; only its error log
    ''' survives, through the copy-back.
    ''' </summary>
    Public Function DoSync_AcSupUDGroup() As Boolean
        DoSync_AcSupUDGroup = False
        Try
            Dim m As New SyncAcSupUDGroup
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcSupUDGroup = True
        Catch ex As Exception
            DoSync_AcSupUDGroup = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcCurrency. The Boolean reports only whether RunProcess threw, so a True result
    ''' can still come with new entries in SyncErrorLog.
    ''' </summary>
    Public Function DoSync_AcCurrency() As Boolean
        DoSync_AcCurrency = False
        Try
            Dim m As New SyncAcCurrency
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCurrency = True
        Catch ex As Exception
            DoSync_AcCurrency = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcSupplier. Nothing here runs the group or currency wrappers first, so if the
    ''' supplier worker needs their rows, the caller must call those wrappers beforehand.
    ''' </summary>
    Public Function DoSync_AcSupplier() As Boolean
        DoSync_AcSupplier = False
        Try
            Dim m As New SyncAcSupplier
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcSupplier = True
        Catch ex As Exception
            DoSync_AcSupplier = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcSupCompanySetting with the same handoff: progress bar, label and log go in, and
    ''' the log comes back out.
    ''' </summary>
    Public Function DoSync_AcSupCompanySetting() As Boolean
        DoSync_AcSupCompanySetting = False
        Try
            Dim m As New SyncAcSupCompanySetting
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcSupCompanySetting = True
        Catch ex As Exception
            DoSync_AcSupCompanySetting = False
        End Try
    End Function

    ''' <summary>
    ''' Drives SyncAcArea. Example: if SyncErrorLog holds two lines before the call and the worker
    ''' appends one, the manager's log holds three after a normal return.
    ''' </summary>
    Public Function DoSync_AcArea() As Boolean
        DoSync_AcArea = False
        Try
            Dim m As New SyncAcArea
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcArea = True
        Catch ex As Exception
            DoSync_AcArea = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcCusGroup. If this throws, a later wrapper such as DoSync_AcCustomer can still
    ''' be called; nothing here stops the sequence.
    ''' </summary>
    Public Function DoSync_AcCusGroup() As Boolean
        DoSync_AcCusGroup = False
        Try
            Dim m As New SyncAcCusGroup
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCusGroup = True
        Catch ex As Exception
            DoSync_AcCusGroup = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcCusUDGroup; the progress bar and label are the same objects the preceding
    ''' workers used.
    ''' </summary>
    Public Function DoSync_AcCusUDGroup() As Boolean
        DoSync_AcCusUDGroup = False
        Try
            Dim m As New SyncAcCusUDGroup
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCusUDGroup = True
        Catch ex As Exception
            DoSync_AcCusUDGroup = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcSalesmanGroup. The return value is set only in this method and is not stored on
    ''' the manager, so callers must keep it themselves if they need it.
    ''' </summary>
    Public Function DoSync_AcSalesmanGroup() As Boolean
        DoSync_AcSalesmanGroup = False
        Try
            Dim m As New SyncAcSalesmanGroup
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcSalesmanGroup = True
        Catch ex As Exception
            DoSync_AcSalesmanGroup = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcSalesman with the manager's current MySyncTriggerMethod, read at the moment
    ''' RunProcess is called.
    ''' </summary>
    Public Function DoSync_AcSalesman() As Boolean
        DoSync_AcSalesman = False
        Try
            Dim m As New SyncAcSalesman
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcSalesman = True
        Catch ex As Exception
            DoSync_AcSalesman = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcMemberEthnic. It returns False without changing the manager's SyncErrorLog
    ''' reference if the worker fails before the copy-back.
    ''' </summary>
    Public Function DoSync_AcMemberEthnic() As Boolean
        DoSync_AcMemberEthnic = False
        Try
            Dim m As New SyncAcMemberEthnic
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcMemberEthnic = True
        Catch ex As Exception
            DoSync_AcMemberEthnic = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcMemberIncome in the same shape: construct, hand over three properties, run,
    ''' read back the log.
    ''' </summary>
    Public Function DoSync_AcMemberIncome() As Boolean
        DoSync_AcMemberIncome = False
        Try
            Dim m As New SyncAcMemberIncome
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcMemberIncome = True
        Catch ex As Exception
            DoSync_AcMemberIncome = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcMemberOccupation. A second call creates another worker, so repeated calls do
    ''' not share worker state.
    ''' </summary>
    Public Function DoSync_AcMemberOccupation() As Boolean
        DoSync_AcMemberOccupation = False
        Try
            Dim m As New SyncAcMemberOccupation
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcMemberOccupation = True
        Catch ex As Exception
            DoSync_AcMemberOccupation = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcINCardPackage. The worker's result is reduced to completed or threw.
    ''' </summary>
    Public Function DoSync_AcINCardPackage() As Boolean
        DoSync_AcINCardPackage = False
        Try
            Dim m As New SyncAcINCardPackage
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcINCardPackage = True
        Catch ex As Exception
            DoSync_AcINCardPackage = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcCustomer. Any ordering against the customer group, area or salesman wrappers is
    ''' up to the caller.
    ''' </summary>
    Public Function DoSync_AcCustomer() As Boolean
        DoSync_AcCustomer = False
        Try
            Dim m As New SyncAcCustomer
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCustomer = True
        Catch ex As Exception
            DoSync_AcCustomer = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcCusShipToAddress over the same FAcDBConnection as the customer sync.
    ''' </summary>
    Public Function DoSync_AcCusShipToAddress() As Boolean
        DoSync_AcCusShipToAddress = False
        Try
            Dim m As New SyncAcCusShipToAddress
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCusShipToAddress = True
        Catch ex As Exception
            DoSync_AcCusShipToAddress = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcCusCompanySetting; the log returned here feeds the next wrapper the caller
    ''' runs.
    ''' </summary>
    Public Function DoSync_AcCusCompanySetting() As Boolean
        DoSync_AcCusCompanySetting = False
        Try
            Dim m As New SyncAcCusCompanySetting
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCusCompanySetting = True
        Catch ex As Exception
            DoSync_AcCusCompanySetting = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockBrand. It is the first of the stock-related wrappers, all built the same
    ''' way.
    ''' </summary>
    Public Function DoSync_AcStockBrand() As Boolean
        DoSync_AcStockBrand = False
        Try
            Dim m As New SyncAcStockBrand
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockBrand = True
        Catch ex As Exception
            DoSync_AcStockBrand = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockGroup. False means an exception occurred somewhere between constructing
    ''' the worker and the success assignment.
    ''' </summary>
    Public Function DoSync_AcStockGroup() As Boolean
        DoSync_AcStockGroup = False
        Try
            Dim m As New SyncAcStockGroup
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockGroup = True
        Catch ex As Exception
            DoSync_AcStockGroup = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockCategory with the shared progress controls.
    ''' </summary>
    Public Function DoSync_AcStockCategory() As Boolean
        DoSync_AcStockCategory = False
        Try
            Dim m As New SyncAcStockCategory
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockCategory = True
        Catch ex As Exception
            DoSync_AcStockCategory = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockColor. Only the error log is read back; the progress controls are shared
    ''' objects and need no copy-back.
    ''' </summary>
    Public Function DoSync_AcStockColor() As Boolean
        DoSync_AcStockColor = False
        Try
            Dim m As New SyncAcStockColor
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockColor = True
        Catch ex As Exception
            DoSync_AcStockColor = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockSize.
    ''' </summary>
    Public Function DoSync_AcStockSize() As Boolean
        DoSync_AcStockSize = False
        Try
            Dim m As New SyncAcStockSize
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockSize = True
        Catch ex As Exception
            DoSync_AcStockSize = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockUDGroup1. This wrapper and the next two differ only in the worker type
    ''' they create.
    ''' </summary>
    Public Function DoSync_AcStockUDGroup1() As Boolean
        DoSync_AcStockUDGroup1 = False
        Try
            Dim m As New SyncAcStockUDGroup1
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockUDGroup1 = True
        Catch ex As Exception
            DoSync_AcStockUDGroup1 = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockUDGroup2.
    ''' </summary>
    Public Function DoSync_AcStockUDGroup2() As Boolean
        DoSync_AcStockUDGroup2 = False
        Try
            Dim m As New SyncAcStockUDGroup2
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockUDGroup2 = True
        Catch ex As Exception
            DoSync_AcStockUDGroup2 = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockUDGroup3.
    ''' </summary>
    Public Function DoSync_AcStockUDGroup3() As Boolean
        DoSync_AcStockUDGroup3 = False
        Try
            Dim m As New SyncAcStockUDGroup3
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockUDGroup3 = True
        Catch ex As Exception
            DoSync_AcStockUDGroup3 = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockUOM. An exception from RunProcess ends the method at the Catch, so the log
    ''' is not read back.
    ''' </summary>
    Public Function DoSync_AcStockUOM() As Boolean
        DoSync_AcStockUOM = False
        Try
            Dim m As New SyncAcStockUOM
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockUOM = True
        Catch ex As Exception
            DoSync_AcStockUOM = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockGLPosting over the manager's connection and trigger method.
    ''' </summary>
    Public Function DoSync_AcStockGLPosting() As Boolean
        DoSync_AcStockGLPosting = False
        Try
            Dim m As New SyncAcStockGLPosting
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockGLPosting = True
        Catch ex As Exception
            DoSync_AcStockGLPosting = False
        End Try
    End Function

    ''' <summary>
    ''' Drives SyncAcStockCompany. As with the other wrappers, True does not mean the worker logged
    ''' no errors.
    ''' </summary>
    Public Function DoSync_AcStockCompany() As Boolean
        DoSync_AcStockCompany = False
        Try
            Dim m As New SyncAcStockCompany
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockCompany = True
        Catch ex As Exception
            DoSync_AcStockCompany = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockBarcode.
    ''' </summary>
    Public Function DoSync_AcStockBarcode() As Boolean
        DoSync_AcStockBarcode = False
        Try
            Dim m As New SyncAcStockBarcode
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockBarcode = True
        Catch ex As Exception
            DoSync_AcStockBarcode = False
        End Try
    End Function

    ''' <summary>
    ''' Drives SyncAcStockSupplierAs. Any dependence on supplier or stock rows being synced first is
    ''' left to the caller's order of calls.
    ''' </summary>
    Public Function DoSync_AcStockSupplierAs() As Boolean
        DoSync_AcStockSupplierAs = False
        Try
            Dim m As New SyncAcStockSupplierAs
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockSupplierAs = True
        Catch ex As Exception
            DoSync_AcStockSupplierAs = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcPOSPurchaseHistorySource with the same progress bar, label and log handoff.
    ''' </summary>
    Public Function DoSync_AcPOSPurchaseHistorySource() As Boolean
        DoSync_AcPOSPurchaseHistorySource = False
        Try
            Dim m As New SyncAcPOSPurchaseHistorySource
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcPOSPurchaseHistorySource = True
        Catch ex As Exception
            DoSync_AcPOSPurchaseHistorySource = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockBOM.
    ''' </summary>
    Public Function DoSync_AcStockBOM() As Boolean
        DoSync_AcStockBOM = False
        Try
            Dim m As New SyncAcStockBOM
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockBOM = True
        Catch ex As Exception
            DoSync_AcStockBOM = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcStockMatrix. Example: if a caller runs this after DoSync_AcStockBOM, any log
    ''' lines the BOM worker added are already in the builder this worker receives.
    ''' </summary>
    Public Function DoSync_AcStockMatrix() As Boolean
        DoSync_AcStockMatrix = False
        Try
            Dim m As New SyncAcStockMatrix
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockMatrix = True
        Catch ex As Exception
            DoSync_AcStockMatrix = False
        End Try
    End Function
    ''' <summary>
    ''' Drives the image worker. The type is written SyncAcStockPosImage while the method says
    ''' POSImage; Visual Basic identifiers are case-insensitive, so both spellings name the same
    ''' type.
    ''' </summary>
    Public Function DoSync_AcStockPOSImage() As Boolean
        DoSync_AcStockPOSImage = False
        Try
            Dim m As New SyncAcStockPosImage
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcStockPOSImage = True
        Catch ex As Exception
            DoSync_AcStockPOSImage = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcAccountDepartment, the first of the account-related wrappers.
    ''' </summary>
    Public Function DoSync_AcAccountDepartment() As Boolean
        DoSync_AcAccountDepartment = False
        Try
            Dim m As New SyncAcAccountDepartment
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcAccountDepartment = True
        Catch ex As Exception
            DoSync_AcAccountDepartment = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcAccountJob.
    ''' </summary>
    Public Function DoSync_AcAccountJob() As Boolean
        DoSync_AcAccountJob = False
        Try
            Dim m As New SyncAcAccountJob
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcAccountJob = True
        Catch ex As Exception
            DoSync_AcAccountJob = False
        End Try
    End Function

    ''' <summary>
    ''' Drives SyncAcAccountChart. It returns False on any exception, with ex unused, like every
    ''' other wrapper.
    ''' </summary>
    Public Function DoSync_AcAccountChart() As Boolean
        DoSync_AcAccountChart = False
        Try
            Dim m As New SyncAcAccountChart
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcAccountChart = True
        Catch ex As Exception
            DoSync_AcAccountChart = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcAccountFixedAssetLink.
    ''' </summary>
    Public Function DoSync_AcAccountFixedAssetLink() As Boolean
        DoSync_AcAccountFixedAssetLink = False
        Try
            Dim m As New SyncAcAccountFixedAssetLink
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcAccountFixedAssetLink = True
        Catch ex As Exception
            DoSync_AcAccountFixedAssetLink = False
        End Try
    End Function
    ''' <summary>
    ''' Drives SyncAcAccountStockLink. If the caller runs it after the stock and chart wrappers,
    ''' their log lines are already in the builder it receives.
    ''' </summary>
    Public Function DoSync_AcAccountStockLink() As Boolean
        DoSync_AcAccountStockLink = False
        Try
            Dim m As New SyncAcAccountStockLink
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcAccountStockLink = True
        Catch ex As Exception
            DoSync_AcAccountStockLink = False
        End Try
    End Function

    ''' <summary>
    ''' The method name has an underscore before AccountOnly, but the worker it creates,
    ''' SyncAcCompanySystemSettingAccountOnly, has none. The handoff and the return value work as in
    ''' every other wrapper.
    ''' </summary>
    Public Function DoSync_AcCompanySystemSetting_AccountOnly() As Boolean
        DoSync_AcCompanySystemSetting_AccountOnly = False
        Try
            Dim m As New SyncAcCompanySystemSettingAccountOnly
            m.pbarMaster = pbarMaster
            m.lblProgress = lblProgress
            m.SyncErrorLog = SyncErrorLog

            m.RunProcess(FAcDBConnection, MySyncTriggerMethod)

            SyncErrorLog = m.SyncErrorLog
            DoSync_AcCompanySystemSetting_AccountOnly = True
        Catch ex As Exception
            DoSync_AcCompanySystemSetting_AccountOnly = False
        End Try
    End Function

#End Region

End Class
