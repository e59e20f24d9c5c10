Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraEditors
Imports SmartAccLibrary
Imports ValbeRo.EldeNix.DynaMod.Models
' ============================================================================
' FILE: SmartAutoReplenishManager.vb
' Summary: Auto Replenishment Manager for Process Manager
'          Purpose: Process the incoming Auto Replenishment Request and then update the result
' ============================================================================
Public Class SmartAutoReplenishManager

#Region "Properties"

    ' [Purpose] Control
    Private _pbarMaster As ProgressBarControl
    ' [Purpose] Control
    Private _lblProgress As LabelControl

    ' [Purpose] Control
    Private _mmProcessLog As MemoEdit

    ' [Purpose] Control
    Public Property pbarMaster As ProgressBarControl
        Get
            ' ProcessAutoReplenish sets Properties.Maximum and Position on this bar without
            ' checking for Nothing, so it must be assigned before a run. A Nothing bar throws
            ' while the first setup master is being prepared, outside the per-detail Try, so the
            ' outer Catch records the message and the run stops.
            Return Me._pbarMaster
        End Get
        Set(ByVal value As ProgressBarControl)
            Me._pbarMaster = value
        End Set
    End Property

    ' [Purpose] Control
    Public Property lblProgress As LabelControl
        Get
            ' ProcessAutoReplenish writes a progress text to this label for each due detail and a
            ' final completion text. It is used without a Nothing check, so, like pbarMaster, it
            ' must be assigned before ProcessAutoReplenish is called.
            Return Me._lblProgress
        End Get
        Set(ByVal value As LabelControl)
            Me._lblProgress = value
        End Set
    End Property

    ' [Purpose] Control
    Public Property mmProcessLog As MemoEdit
        Get
            ' Optional. DoAddLog checks for Nothing before it writes, so a run without a memo
            ' still works and only the log lines are lost; error text still goes to SyncErrorLog.
            Return Me._mmProcessLog
        End Get
        Set(ByVal value As MemoEdit)
            Me._mmProcessLog = value
        End Set
    End Property

    ' Sychronization by
    Private _SyncBy As String
    Public Property SyncBy As String
        Get
            Return _SyncBy
        End Get
        Set(ByVal value As String)
            _SyncBy = value
        End Set
    End Property

    ' Store all error
    Private _SyncErrorLog As System.Text.StringBuilder
    ''' <summary>
    ''' Holds the error text from every stage of a run. Some stages use AppendLine and others use
    ''' Append, so messages from Append calls run together without a separator. The constructor
    ''' creates it, and the entry points recreate it when it is Nothing, so a caller may replace it
    ''' between runs and read it afterwards.
    ''' </summary>
    Public Property SyncErrorLog As StringBuilder
        Get
            Return _SyncErrorLog
        End Get
        Set(ByVal value As StringBuilder)
            _SyncErrorLog = value
        End Set
    End Property

    Public AutoReplenishM As DataTable
    Public AutoReplenishD As DataTable
    Public StockList As DataTable
    Private FSupPurchaseOrderM As List(Of AcSupPurchaseOrderM)
    ''' <summary>
    ''' Only its DBConnectionString is read, in the constructor, to build the shared SqlConnection.
    ''' </summary>
    Private myDBConnection As AcDBConnection
    Private _IncludedPOR As Boolean
    Private _IncludedPOA As Boolean
    Private _IncludedPO As Boolean
    Private _IncludedSO As Boolean
    Private _PORType As String
    Private _POAType As String
    Private _POType As String
    Private _SOType As String
    Private _ReorderType As String
    Private _IsOrderToMaximumQuantity As Boolean
    Private _AdviseType As String

    ''' <summary>
    ''' CalculateAdviseQuantity reads IncludedPOR, PORType and the related settings from the columns
    ''' of the same names on the setup master row, not from these properties.
    ''' </summary>
    Public Property IncludedPOR As Boolean
        Get
            Return _IncludedPOR
        End Get
        Set(value As Boolean)
            _IncludedPOR = value
        End Set
    End Property

    Public Property IncludedPOA As Boolean
        Get
            Return _IncludedPOA
        End Get
        Set(value As Boolean)
            _IncludedPOA = value
        End Set
    End Property

    Public Property IncludedPO As Boolean
        Get
            Return _IncludedPO
        End Get
        Set(value As Boolean)
            _IncludedPO = value
        End Set
    End Property

    Public Property IncludedSO As Boolean
        Get
            Return _IncludedSO
        End Get
        Set(value As Boolean)
            _IncludedSO = value
        End Set
    End Property

    Public Property PORType As String
        Get
            Return _PORType
        End Get
        Set(value As String)
            _PORType = value
        End Set
    End Property

    Public Property POAType As String
        Get
            Return _POAType
        End Get
        Set(value As String)
            _POAType = value
        End Set
    End Property

    Public Property POType As String
        Get
            Return _POType
        End Get
        Set(value As String)
            _POType = value
        End Set
    End Property

    Public Property SOType As String
        Get
            Return _SOType
        End Get
        Set(value As String)
            _SOType = value
        End Set
    End Property

    Public Property ReorderType As String
        Get
            Return _ReorderType
        End Get
        Set(value As String)
            _ReorderType = value
        End Set
    End Property

    Public Property IsOrderToMaximumQuantity As Boolean
        Get
            Return _IsOrderToMaximumQuantity
        End Get
        Set(value As Boolean)
            _IsOrderToMaximumQuantity = value
        End Set
    End Property

    Public Property AdviseType As String
        Get
            Return _AdviseType
        End Get
        Set(value As String)
            _AdviseType = value
        End Set
    End Property

#End Region 'Properties

    ' CURRENT DATE AND TIME
    Private _currentDateTime As DateTime
    Public Property currentDateTime As Date
        Get
            Return _currentDateTime
        End Get
        Set(value As Date)
            _currentDateTime = value
        End Set
    End Property

    ' Used to declare current date and time

    Dim formattedDate As String
    ''' <summary>
    ''' One connection, shared by every query in the class, including those run through
    ''' SymeTra.
    ''' </summary>
    Dim myConnection As SqlConnection ' Object for SQL connection

    ''' <summary>
    ''' Set True by the DoCalculate builders once their lock token is confirmed. The DO_Create
    ''' methods read it after saving to delete the AcDocumentLockAs rows of the document series,
    ''' which includes the builder's own token.
    ''' </summary>
    Private IsLockBySaveProcess As Boolean ' Control is Auto Number Lock By Transfer module when set true
    Private DocumentAsID As String 'Holding the current document auto number did
    ''' <summary>
    ''' Cleared before each due detail is dispatched and set True by the DO_Create methods.
    ''' ProcessAutoReplenish advances NextDateScheduled only when it is True, so a detail whose
    ''' purchase order or requisition failed to save stays due and is tried again on the next run.
    ''' </summary>
    Private IsDocumentGenerated As Boolean

    ''' <summary>
    ''' Creates the shared connection but does not open it; ProcessAutoReplenish opens it and closes
    ''' it in its Finally block. SyncErrorLog is created here so that error text can be appended
    ''' even before the first run.
    ''' </summary>
    Public Sub New(paramAcDBConnection As AcDBConnection)
        myDBConnection = paramAcDBConnection
        myConnection = New SqlConnection(myDBConnection.DBConnectionString) ' Set with SQL connection
        SyncErrorLog = New StringBuilder
    End Sub

    ''' <summary>
    ''' Processes every active setup master and its active details in one pass on the shared
    ''' connection. A failure inside a detail is caught by that detail's own Try and only skips that
    ''' detail. A failure outside a detail ends the whole run: opening the connection, loading the
    ''' setup tables, building company settings, loading exclusions, or a Nothing progress control.
    ''' </summary>
    Public Sub ProcessAutoReplenish()

        ' Recreated when the caller has set it to Nothing, because every Catch below appends to
        ' it.
        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder

        ' The Finally closes the connection and logs the generated document numbers even when an
        ' exception ends the run early, so documents saved before the failure are still reported.
        Try
            ' Every query in this class, including the SymeTra calls, runs on this one
            ' connection, and it is opened only here.
            myConnection.Open()

            ' Declare data object for query
            Dim AutoReplenishM As New DataTable
            ' Loaded once for the whole run and handed unchanged to DO_PO, DO_POR and DO_POA,
            ' where it drives the category split. The query has no setup filter, so it holds the
            ' rows of every setup master, not just the one being processed.
            Dim AcAutoReplenishSetupPOCategoryAS As New DataTable

            ' Main Query
            ' [Purpose]: Fetch all of the data which has been active
            Using myAutoReplenishAdapter = New SqlDataAdapter("SELECT * FROM AcAutoReplenishSetupM WHERE IsActive = 'Y' AND AcAutoReplenishSetupMID IS NOT NULL", myConnection)
                ' Only masters with IsActive = 'Y' are processed. The IS NOT NULL condition keeps
                ' rows without a key out of the loop.
                myAutoReplenishAdapter.Fill(AutoReplenishM)
            End Using

            Using AutoReplenishSetupPOCategoryASAdapter = New SqlDataAdapter("SELECT * FROM AcAutoReplenishSetupPOCategoryAS WHERE AcAutoReplenishSetupPOCategoryASID IS NOT NULL", myConnection)
                AutoReplenishSetupPOCategoryASAdapter.Fill(AcAutoReplenishSetupPOCategoryAS)
            End Using

            ' Each active master is handled in turn. Its company settings, detail rows and
            ' exclusion list are loaded fresh, so one master's data never carries into the next.
            For Each rowMaster As DataRow In AutoReplenishM.Rows
                ' Built per master from its AcCompanyID and passed down to the DoCalculate
                ' builders. They use it for tax effectiveness at currentDateTime and for default
                ' department, job and account numbers.
                Dim myCompanySetting As New SmartCompanySystemSetting(rowMaster("AcCompanyID").ToString, myConnection)
                ' The master ID, as text, is the key for both the detail query and the PO
                ' exclusion query below.
                Dim AcAutoReplenishSetupMID As String = rowMaster("AcAutoReplenishSetupMID").ToString

                ' Current setup master only
                Dim currentAutoReplenishM As DataTable = AutoReplenishM.Clone()
                ' The DO_ methods and DoCalculate builders read setup values through Rows(0). They
                ' therefore get a one-row clone holding only this master, not the full
                ' AutoReplenishM table, whose first row would belong to the first master.
                currentAutoReplenishM.ImportRow(rowMaster)

                Dim AutoReplenishD As New DataTable
                ' Parameterised by master ID, so only this master's active details are loaded;
                ' inactive details are never checked or rescheduled.
                Using myAutoReplenishAdapter = New SqlDataAdapter("SELECT * FROM AcAutoReplenishSetupD WHERE IsActive = 'Y' AND AcAutoReplenishSetupMID = @MasterMID", myConnection)
                    myAutoReplenishAdapter.SelectCommand.Parameters.AddWithValue("@MasterMID", AcAutoReplenishSetupMID)
                    myAutoReplenishAdapter.Fill(AutoReplenishD)
                End Using

                ' Case-insensitive set of stock category IDs that are removed from the stock list
                ' before any quantity is computed. It stays empty for masters that are not PO, so
                ' nothing is removed for them.
                Dim excludedCategoryIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                ' Locate Exclude by Stock Category for PO
                If rowMaster("DocumentType").ToString() = "PO" Then
                    ' Only PO masters have a per-master exclusion list. This list drops rows
                    ' completely, while AcAutoReplenishSetupPOCategoryAS is used later only to
                    ' split the remaining rows into separate documents.
                    Dim AcAutoReplenishSetupPOExcludeCategorySQL As String = "SELECT AcStockCategoryID FROM AcAutoReplenishSetupPOExcludeCategoryAS WHERE AcAutoReplenishSetupMID = @MasterMID"

                    Using AcAutoReplenishSetupPOExcludeSQLCommand = New SqlDataAdapter(AcAutoReplenishSetupPOExcludeCategorySQL, myConnection)
                        AcAutoReplenishSetupPOExcludeSQLCommand.SelectCommand.Parameters.AddWithValue("@MasterMID", AcAutoReplenishSetupMID)
                        Dim AcAutoReplenishSetupPOExcludeCategoryASTable As New DataTable
                        AcAutoReplenishSetupPOExcludeSQLCommand.Fill(AcAutoReplenishSetupPOExcludeCategoryASTable)

                        For Each dr As DataRow In AcAutoReplenishSetupPOExcludeCategoryASTable.Rows
                            ' HashSet.Add ignores duplicates, so a category listed twice for the
                            ' same master has no extra effect.
                            excludedCategoryIDs.Add(dr("AcStockCategoryID").ToString())
                        Next dr
                    End Using
                End If

                ' Initialize Progress Bar and Label
                Dim TotalRows As Integer = AutoReplenishD.Rows.Count
                ' Counts only details that turn out to be due. With four details of which the
                ' second and fourth are due, the label shows 1/4 and then 2/4, and the bar stops
                ' short of its maximum.
                Dim RowsProcessed As Integer = 0
                ' Set per master, so the bar restarts its scale for each master's detail count.
                ' After all masters it is reset to 100.
                pbarMaster.Properties.Maximum = TotalRows

                For Each rowDetail As DataRow In AutoReplenishD.Rows

                    ' Each detail has its own Try, so one failure (a missing column, a DBNull
                    ' balance, a failed insert) is recorded and the next detail still runs. A
                    ' detail is due when currentDateTime is on or after its NextDateScheduled.
                    ' Otherwise only a log line is written and its schedule is left alone.
                    Try
                        ' Set the current day in the desired format
                        Dim currentDay As String = currentDateTime.ToString("ddd").ToUpper()

                        ' Extract start time and day code
                        Dim startingTime As Date = CDate(rowDetail("StartTime"))
                        Dim dayCode As String = rowDetail("DayCode").ToString().Trim().ToUpper()

                        ' Check if the scheduled date has been reached
                        If currentDateTime >= rowDetail("NextDateScheduled") Then ' Ensure current date has exceeded expected start date

                            ' The master's DocumentType chooses the label text, the stock
                            ' procedure and the DO_ method. A value other than PO, POR or POA
                            ' leaves the label text empty and is skipped at dispatch.
                            Dim documentType As String = rowMaster("DocumentType").ToString()
                            Dim documentTypeText As String = ""
                            Select Case documentType
                                Case "PO"
                                    documentTypeText = "Purchase Order"
                                Case "POR"
                                    documentTypeText = "Purchase Order Requisition"
                                Case "POA"
                                    documentTypeText = "Purchase Order Approval"
                            End Select

                            RowsProcessed += 1
                            ' For example, the label reads "Generating [Purchase Order] [2/5]..."
                            ' when the second due detail of a five-detail master is being
                            ' processed.
                            lblProgress.Text = $"Generating [{documentTypeText}] [{RowsProcessed.ToString()}/{TotalRows.ToString()}]..."
                            pbarMaster.Position = RowsProcessed
                            ' DoEvents lets the window repaint the label and bar before the long
                            ' synchronous database calls that follow for this detail.
                            Application.DoEvents()

                            ' Filterout Stock Category
                            Dim dtStockAll As New DataTable
                            Dim dtStockResult As New DataTable
                            Dim StockExcluded As New DataTable

                            ' Running sum of the advise quantities of the rows that are kept. Only
                            ' a total above zero leads to document generation below.
                            Dim TotalAdviseQuantity As Decimal = 0.0

                            ' Include POR, POA, and Stock data into AutoReplenish
                            Dim sql As String = ""
                            ' PO and POR use the same procedure, and POR adds @ExcludedSupplierID
                            ' = 'Y'. Every other type, POA included, uses the Level2 department
                            ' procedure. DO_Create_POA later groups rows on
                            ' Level2AcStockDepartmentID, so that procedure's result must supply
                            ' that column.
                            If documentType = "PO" Then
                                sql = "EXEC pfGetStockFastReorderBySupplier @AcSupplierID, @DocumentDate, @AcLocationID"
                            ElseIf documentType = "POR" Then
                                sql = "EXEC pfGetStockFastReorderBySupplier @AcSupplierID, @DocumentDate, @AcLocationID, @ExcludedSupplierID"
                            Else
                                sql = "EXEC pfGetFastReorderStockBySupplierAndLevel2Department @AcSupplierID, @DocumentDate, @AcLocationID"
                            End If

                            Using StockFastReorderAdapter = New SqlDataAdapter(sql, myConnection)
                                StockFastReorderAdapter.SelectCommand.CommandType = CommandType.Text
                                ' CommandTimeout is in seconds, so 600 allows each stock procedure
                                ' call up to ten minutes; the same value is used on the other
                                ' lookups in this class.
                                StockFastReorderAdapter.SelectCommand.CommandTimeout = 600
                                StockFastReorderAdapter.SelectCommand.Parameters.AddWithValue("AcSupplierID", rowMaster("AcSupplierID"))
                                ' The procedure receives currentDateTime as @DocumentDate, the
                                ' same reference time used for the due check above.
                                StockFastReorderAdapter.SelectCommand.Parameters.AddWithValue("DocumentDate", currentDateTime)
                                ' The supplier comes from the master and the location from the
                                ' detail. One master can therefore replenish several locations,
                                ' one detail row per location.
                                StockFastReorderAdapter.SelectCommand.Parameters.AddWithValue("AcLocationID", rowDetail("AcLocationID"))

                                If documentType = "POR" Then
                                    StockFastReorderAdapter.SelectCommand.Parameters.AddWithValue("@ExcludedSupplierID", "Y")
                                End If

                                ' The result must contain AcStockCategoryID, the balance and level
                                ' columns read by CalculateAdviseQuantity, and AcStockID,
                                ' AcStockUOMID, StockBarcode and StockDescription1, which the
                                ' builders copy onto the lines.
                                StockFastReorderAdapter.Fill(dtStockAll)
                            End Using

                            ' Create a new DataTable with the same structure
                            dtStockResult = dtStockAll.Clone()

                            ' Add the new "AdviseQuantity" column to the DataTable
                            dtStockResult.Columns.Add("AdviseQuantity", GetType(Decimal))

                            ' Import the data from the original DataTable into the new DataTable
                            For Each row As DataRow In dtStockAll.Rows
                                ' ImportRow copies values by column name into the clone, which
                                ' also has the extra AdviseQuantity column; that column stays
                                ' DBNull until the loop below fills it. The clone is needed
                                ' because dtStockAll, shaped by the procedure, has no such column.
                                dtStockResult.ImportRow(row)
                            Next

                            ' Field out Stock by Category

                            ' Create a list to hold rows to be removed separately, prevent iteration issue
                            Dim rowsToRemove As New List(Of DataRow)

                            For Each oRow As DataRow In dtStockResult.Rows
                                ' A DBNull category becomes an empty string here, so such a row is
                                ' dropped only if an empty ID is in the exclusion set. Excluded
                                ' rows get no advise quantity and add nothing to
                                ' TotalAdviseQuantity.
                                If excludedCategoryIDs.Contains(oRow("AcStockCategoryID").ToString()) Then
                                    rowsToRemove.Add(oRow)
                                Else
                                    oRow.BeginEdit()
                                    ' A DBNull in any balance or level column chosen by this
                                    ' master's settings makes Convert.ToDecimal throw. The
                                    ' detail's Catch then records the message and the whole detail
                                    ' is skipped for this run.
                                    Dim adviseQty As Decimal = CalculateAdviseQuantity(oRow, rowMaster)
                                    ' Stored on the row because DO_PO and the builders read
                                    ' AdviseQuantity as the ordered quantity of each line.
                                    oRow("AdviseQuantity") = adviseQty
                                    TotalAdviseQuantity += adviseQty
                                    oRow.EndEdit()

                                    ' Remove row if AdviseQuantity is 0
                                    If adviseQty = 0 Then
                                        ' Zero means no order is needed for this stock. A negative
                                        ' value would be kept here and would lower the total, but
                                        ' the DoCalculate builders take only rows whose
                                        ' AdviseQuantity is zero or more.
                                        rowsToRemove.Add(oRow)
                                    End If
                                End If
                            Next oRow

                            ' Remove rows outside the iteration
                            For Each oRow As DataRow In rowsToRemove
                                ' Delete only marks each row as Deleted, and the AcceptChanges
                                ' that follows removes the rows from the table. Without it, the
                                ' deleted rows would stay in Rows, and reading their fields in
                                ' DO_PO or the builders would throw
                                ' DeletedRowInaccessibleException.
                                oRow.Delete()
                            Next

                            ' Accept changes to apply the deletions
                            dtStockResult.AcceptChanges()

                            ' Documents are built only when the kept quantities sum above zero.
                            ' IsDocumentGenerated is cleared first, so the flag checked after the
                            ' Select Case reflects this detail only and not an earlier one.
                            If TotalAdviseQuantity > 0 Then

                                ' Determine which document generation function to call based on DocumentType
                                ' [Purpose] Business logic for creation of document.
                                IsDocumentGenerated = False

                                Select Case documentType
                                    Case "PO"
                                        ' Each DO_ method receives the one-row master clone, this
                                        ' detail, the filtered stock rows with AdviseQuantity
                                        ' filled, the master's company settings, and the shared
                                        ' category table used for splitting.
                                        DO_PO(currentAutoReplenishM, rowDetail, dtStockResult, myCompanySetting, AcAutoReplenishSetupPOCategoryAS)
                                    Case "POR"
                                        DO_POR(currentAutoReplenishM, rowDetail, dtStockResult, myCompanySetting, AcAutoReplenishSetupPOCategoryAS)
                                    Case "POA"
                                        DO_POA(currentAutoReplenishM, rowDetail, dtStockResult, myCompanySetting, AcAutoReplenishSetupPOCategoryAS)
                                    Case Else
                                        ' Reached for a DocumentType other than PO, POR or POA. No
                                        ' document is built and IsDocumentGenerated stays False,
                                        ' so the detail keeps its schedule and is checked again on
                                        ' the next run.
                                        DoAddLog("Auto-replenish skipped: 0 Document")
                                End Select

                                ' Update AcAutoReplenishSetupD > NextDateScheduled
                                If IsDocumentGenerated Then
                                    ' The schedule moves only after a save, so a detail whose
                                    ' purchase order or requisition failed to build or insert
                                    ' stays due and is retried on the next run.
                                    UpdateNextDateScheduled(rowDetail("AcAutoReplenishSetupDID").ToString(), myConnection)
                                End If
                            Else
                                ' When there is nothing to order, the detail is still moved to its
                                ' next weekly slot, so it is not re-examined on every run until
                                ' then.
                                UpdateNextDateScheduled(rowDetail("AcAutoReplenishSetupDID").ToString(), myConnection)

                                DoAddLog("Auto-replenish skipped: 0 Quantity")
                            End If
                        Else
                            ' Log when the scheduled date has not been reached
                            DoAddLog($"Auto-replenish skipped: No Matching Date (Current Date: {currentDateTime}, Schedule Date: {rowDetail("NextDateScheduled")})")
                        End If
                    Catch ex As Exception
                        ' Only ex.Message is kept; the loop then continues with the next detail of
                        ' the same master.
                        SyncErrorLog.AppendLine(ex.Message)
                    End Try
                Next rowDetail
            Next rowMaster

            ' Finalize progress
            pbarMaster.Properties.Maximum = 100
            ' Maximum goes back to 100 with Position 100, so the bar shows full whatever the last
            ' master's detail count was.
            pbarMaster.Position = 100
            lblProgress.Text = $"Process Completed"
            Application.DoEvents()

        Catch ex As Exception
            ' Reached for failures outside a detail's own Try. Processing stops at that point, and
            ' the remaining masters of this run are not handled.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The connection is closed here rather than per master, so the single connection stays
            ' open for every nested query and SymeTra call of the run.
            myConnection.Close()
            ' Written even when the run failed. It lists every number saved by this instance,
            ' separated by commas. When nothing was saved it is Nothing, and String.Format in
            ' DoAddLog turns it into an empty line.
            DoAddLog(SuccessfulGenDocumentNo)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the detail by ID through an adapter with a SqlCommandBuilder, so the changed date
    ''' can be written back with Update. A detail that is missing, inactive or has a DBNull
    ''' NextDateScheduled is left unchanged. The myConnection parameter hides the field of the same
    ''' name, and callers pass that same shared connection.
    ''' </summary>
    Private Sub UpdateNextDateScheduled(ByVal autoReplenishSetupDID As String, ByVal myConnection As SqlConnection)
        ' IsActive = 'Y' means a detail deactivated between loading and rescheduling is not moved.
        Using autoReplenishDAdapter = New SqlDataAdapter("SELECT * FROM AcAutoReplenishSetupD WHERE IsActive = 'Y' AND AcAutoReplenishSetupDID = @AcAutoReplenishSetupDID", myConnection)
            autoReplenishDAdapter.SelectCommand.Parameters.AddWithValue("@AcAutoReplenishSetupDID", autoReplenishSetupDID)

            ' Creating the builder attaches it to the adapter, which then uses its generated
            ' UPDATE. The builder can only generate that UPDATE if the selected columns include
            ' the table's primary key.
            Dim autoReplenishDCb As New SqlCommandBuilder(autoReplenishDAdapter)
            Dim autoReplenishDTable As New DataTable
            autoReplenishDAdapter.Fill(autoReplenishDTable)

            ' Rows.Count guards the case where the detail has disappeared or been deactivated
            ' since it was loaded at the start of the run.
            If autoReplenishDTable.Rows.Count > 0 AndAlso Not IsDBNull(autoReplenishDTable.Rows(0)("NextDateScheduled")) Then
                Dim nextScheduleDate As Date = CDate(autoReplenishDTable.Rows(0)("NextDateScheduled"))

                ' Advance weekly while the following week is not later than currentDateTime
                While nextScheduleDate.AddDays(7) <= currentDateTime
                    nextScheduleDate = nextScheduleDate.AddDays(7)
                End While

                ' Update the NextDateScheduled field
                autoReplenishDTable.Rows(0).BeginEdit()
                ' The stored value is the first weekly step strictly after currentDateTime. Stored
                ' day 1 with now on day 17 of the same month advances to 8 and then 15, stops
                ' because 22 is later, and writes 22. Stored day 10 with now day 17 advances to 17
                ' and writes 24, and a stored date equal to now also becomes one week later.
                autoReplenishDTable.Rows(0)("NextDateScheduled") = nextScheduleDate.AddDays(7)
                autoReplenishDTable.Rows(0).EndEdit()
                ' Update sends one UPDATE for the modified row. The other columns keep the values
                ' just read, so changes made elsewhere since loading are not overwritten with
                ' older data.
                autoReplenishDAdapter.Update(autoReplenishDTable)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Built up by the DO_Create methods as "Success Generate Document No: " followed by
    ''' comma-separated numbers, and logged when ProcessAutoReplenish ends. This class only appends
    ''' to it and never clears it.
    ''' </summary>
    Public SuccessfulGenDocumentNo As String

    ''' <summary>
    ''' Appends one line to the log memo when a memo is attached, and does nothing otherwise.
    ''' </summary>
    Protected Sub DoAddLog(ByVal paramLog As String)
        If Not Me.mmProcessLog Is Nothing Then

            If Me.mmProcessLog.InvokeRequired Then
                ' When called off the memo's UI thread, it re-enters itself through Invoke. Invoke
                ' blocks until the UI thread has appended the text, so log lines keep the order in
                ' which they were written.
                Me.mmProcessLog.Invoke(New MethodInvoker(Sub() DoAddLog(paramLog)))

            Else
                ' Adds the text and a CR LF at the end of the memo's inner text box.
                CType(Me.mmProcessLog, DevExpress.XtraEditors.MemoEdit).MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))

            End If

        End If

    End Sub

#Region "Process (PO)"
    ''' <summary>
    ''' When the master's IsSplitPOStock is 'Y' and the shared category table has rows, stock rows
    ''' whose AcStockCategoryID appears in that table become one purchase order and the rest a
    ''' second one, each built through DO_Create_PO. Otherwise one order takes every row. For
    ''' example, rows in categories A, B and C with A listed give one order for A and one for B and
    ''' C.
    ''' </summary>
    Private Sub DO_PO(ByVal AutoReplenishM As DataTable, ByVal rowDetail As DataRow, ByVal dtStockResult As DataTable, ByVal myCompanySetting As SmartCompanySystemSetting, ByVal AcAutoReplenishSetupPOCategoryAS As DataTable)
        ' Recreated when Nothing, because the Catch blocks below append to it.
        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder
        ' Only the exact text 'Y' in IsSplitPOStock enables the split; any other value, including
        ' an empty one, builds one document.
        If AutoReplenishM.Rows(0)("IsSplitPOStock").ToString() = "Y" Then

            ' Despite its name, this list drives the split and not an exclusion. Because the table
            ' was loaded without a setup filter, it holds the listed categories of every setup
            ' master, and a DBNull category becomes Nothing through Field(Of String).
            Dim excludedCategoryIDs As List(Of String) = AcAutoReplenishSetupPOCategoryAS.AsEnumerable().Select(Function(r) r.Field(Of String)("AcStockCategoryID")).ToList()
            ' An empty category table skips the split and one order is built from every row.
            If excludedCategoryIDs IsNot Nothing AndAlso excludedCategoryIDs.Count > 0 Then
                ' Query for excluded categories
                Dim excludedQuery = dtStockResult.AsEnumerable().Where(Function(r) excludedCategoryIDs.Contains(r.Field(Of String)("AcStockCategoryID")))

                ' Query for remaining stock
                Dim accountDepartmentQuery = dtStockResult.AsEnumerable().Where(Function(r) Not excludedCategoryIDs.Contains(r.Field(Of String)("AcStockCategoryID")))

                Dim dtExcludedCategory As DataTable = Nothing
                If excludedQuery.Any() Then
                    ' CopyToDataTable throws InvalidOperationException on an empty sequence, which
                    ' is why it runs only after Any has returned True. Each query is evaluated
                    ' again for every Any and CopyToDataTable call.
                    dtExcludedCategory = excludedQuery.CopyToDataTable()
                End If

                Dim dtNormalStock As DataTable = Nothing
                If accountDepartmentQuery.Any() Then
                    dtNormalStock = accountDepartmentQuery.CopyToDataTable()
                End If

                Try
                    ' The listed-category part is saved first, so it takes the first number handed
                    ' out. The first save advances the series before the second DoCalculatePO
                    ' reads the next number, so the two orders get different numbers.
                    If dtExcludedCategory IsNot Nothing Then
                        ' Process excluded categories stock
                        DO_Create_PO(AutoReplenishM, rowDetail, dtExcludedCategory, myCompanySetting)
                    End If

                    If dtNormalStock IsNot Nothing Then
                        ' Process remaining stock
                        DO_Create_PO(AutoReplenishM, rowDetail, dtNormalStock, myCompanySetting)
                    End If

                    ' If no data is returned, default DataTable and Query
                    If Not excludedQuery.Any() AndAlso Not accountDepartmentQuery.Any() Then
                        ' Both sequences are empty only when dtStockResult has no rows, and in
                        ' that case the unsplit table is passed as it is.
                        DO_Create_PO(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
                    End If
                Catch ex As Exception
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

            Else
                ' If no excluded categories, process the entire dataset
                Try
                    DO_Create_PO(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
                Catch ex As Exception
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

            End If

        Else

            Try
                DO_Create_PO(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
            Catch ex As Exception
                SyncErrorLog.AppendLine(ex.Message)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Builds one purchase order with DoCalculatePO, which also reserves its number under the
    ''' series lock. When that succeeds, it inserts the order: header and line rows are made from
    ''' schema-only tables, header totals are computed from the lines, the header and lines are
    ''' inserted, then the series number is advanced, the lock released and the matching procedure
    ''' run. When DoCalculatePO returns False, nothing is written.
    ''' </summary>
    Private Sub DO_Create_PO(ByVal AutoReplenishM As DataTable, ByVal rowDetail As DataRow, ByVal dtStockResult As DataTable, ByVal myCompanySetting As SmartCompanySystemSetting)
        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder
        Dim PurchaseOrderM As New AcSupPurchaseOrderM
        Dim PurchaseOrderDList As New List(Of AcSupPurchaseOrderD)
        Dim isSuccess As Boolean = False
        Dim errorMsg As String = String.Empty
        ' PurchaseOrderM and PurchaseOrderDList are passed ByRef and replaced by the builder's
        ' objects on success. On failure they stay the empty instances created just above.
        isSuccess = DoCalculatePO(AutoReplenishM, rowDetail, dtStockResult, PurchaseOrderM, PurchaseOrderDList, myCompanySetting, errorMsg)

        Try
            ' Everything below runs only for a successfully built order, and any exception from it
            ' is caught at the end of this method rather than by DO_PO.
            If isSuccess Then
                ' Inserted Into Database Here
                ' [Purpose] Save the Auto Replenishment record into database.

                Const strSelectCmdM As String = "SELECT * FROM AcSupPurchaseOrderM WHERE 1 = 2"
                ' WHERE 1 = 2 returns no rows but fills the tables with the column names and
                ' types. NewRow then gives rows with the right columns, and SqlCommandBuilder can
                ' generate the INSERT commands used by Update.
                Const strSelectCmdD As String = "SELECT * FROM AcSupPurchaseOrderD WHERE 1 = 2"

                Dim SQLAdapterM As New SqlDataAdapter(strSelectCmdM, myConnection)
                ' The builders are never called directly. Creating them attaches them to their
                ' adapters, which then use the generated INSERT commands when Update runs.
                Dim SQLCmdBuilderM As New SqlCommandBuilder(SQLAdapterM)

                Dim SQLAdapterD As New SqlDataAdapter(strSelectCmdD, myConnection)
                Dim SQLCmdBuilderD As New SqlCommandBuilder(SQLAdapterD)

                Dim PurchaseOrderMTable As New DataTable("AcSupPurchaseOrderM")
                SQLAdapterM.Fill(PurchaseOrderMTable)

                Dim PurchaseOrderDTable As New DataTable("AcSupPurchaseOrderD")
                SQLAdapterD.Fill(PurchaseOrderDTable)

                ' The header row stays detached from its table until its totals are calculated.
                ' Until then it is only filled field by field.
                Dim PurchaseOrderMRow As DataRow = PurchaseOrderMTable.NewRow
                ' Each model property is copied to the column of the same name. The total columns
                ' filled here are placeholders that CalculateMasterData overwrites before the
                ' insert; the other header fields keep the values DoCalculatePO set.
                PurchaseOrderMRow("AcSupPurchaseOrderMID") = PurchaseOrderM.AcSupPurchaseOrderMID
                PurchaseOrderMRow("AcSupplierID") = PurchaseOrderM.AcSupplierID
                PurchaseOrderMRow("AcLocationID") = PurchaseOrderM.AcLocationID
                PurchaseOrderMRow("DocumentDate") = PurchaseOrderM.DocumentDate
                PurchaseOrderMRow("AcTermID") = PurchaseOrderM.AcTermID
                PurchaseOrderMRow("DocumentItemGrossTotal") = PurchaseOrderM.DocumentItemGrossTotal
                PurchaseOrderMRow("DocumentItemDiscountTotal") = PurchaseOrderM.DocumentItemDiscountTotal
                PurchaseOrderMRow("DocumentItemTaxTotal") = PurchaseOrderM.DocumentItemTaxTotal
                PurchaseOrderMRow("DocumentItemTotalPrice") = PurchaseOrderM.DocumentItemTotalPrice
                ' CalculateMasterData reads this column back as the discount type it passes to the
                ' master calculator.
                PurchaseOrderMRow("DocumentDiscountType") = PurchaseOrderM.DocumentDiscountType
                PurchaseOrderMRow("DocumentDiscountAmount") = PurchaseOrderM.DocumentDiscountAmount
                PurchaseOrderMRow("DocumentNetAmount") = PurchaseOrderM.DocumentNetAmount
                PurchaseOrderMRow("DocumentCentBalance") = PurchaseOrderM.DocumentCentBalance
                PurchaseOrderMRow("DocumentFinalAmount") = PurchaseOrderM.DocumentFinalAmount
                PurchaseOrderMRow("AcCurrencyID") = PurchaseOrderM.AcCurrencyID
                ' CalculateMasterData also reads CurrencyRate back from this row, so the totals
                ' use the supplier currency rate set by DoCalculatePO.
                PurchaseOrderMRow("CurrencyRate") = PurchaseOrderM.CurrencyRate
                PurchaseOrderMRow("DocumentLocalItemTaxTotal") = PurchaseOrderM.DocumentLocalItemTaxTotal
                PurchaseOrderMRow("DocumentLocalItemTotalPrice") = PurchaseOrderM.DocumentLocalItemTotalPrice
                PurchaseOrderMRow("DocumentLocalDiscountAmount") = PurchaseOrderM.DocumentLocalDiscountAmount
                PurchaseOrderMRow("DocumentLocalNetAmount") = PurchaseOrderM.DocumentLocalNetAmount
                PurchaseOrderMRow("DocumentLocalCentBalance") = PurchaseOrderM.DocumentLocalCentBalance
                PurchaseOrderMRow("DocumentLocalFinalAmount") = PurchaseOrderM.DocumentLocalFinalAmount
                PurchaseOrderMRow("IsCancel") = PurchaseOrderM.IsCancel
                PurchaseOrderMRow("AcCompanyID") = PurchaseOrderM.AcCompanyID
                PurchaseOrderMRow("DeliveryDate") = PurchaseOrderM.DeliveryDate
                PurchaseOrderMRow("IsConsignmentINStockOnly") = PurchaseOrderM.IsConsignmentINStockOnly
                PurchaseOrderMRow("SSTExemptionCertNumber") = PurchaseOrderM.SSTExemptionCertNumber
                ' These three flags, decided in DoCalculatePO from the company settings at
                ' currentDateTime, tell CalculateMasterData whether the totals include tax.
                PurchaseOrderMRow("IsEnableSLT") = PurchaseOrderM.IsEnableSLT
                PurchaseOrderMRow("IsEnableSVT") = PurchaseOrderM.IsEnableSVT
                PurchaseOrderMRow("IsEnableGST") = PurchaseOrderM.IsEnableGST
                PurchaseOrderMRow("DocumentItemGrossTotalWithGST") = PurchaseOrderM.DocumentItemGrossTotalWithGST
                PurchaseOrderMRow("DocumentItemGrossTotalWithoutGST") = PurchaseOrderM.DocumentItemGrossTotalWithoutGST
                PurchaseOrderMRow("DocumentItemDiscountAmountWithGST") = PurchaseOrderM.DocumentItemDiscountAmountWithGST
                PurchaseOrderMRow("DocumentItemDiscountAmountWithoutGST") = PurchaseOrderM.DocumentItemDiscountAmountWithoutGST
                PurchaseOrderMRow("DocumentItemTotalPriceWithGST") = PurchaseOrderM.DocumentItemTotalPriceWithGST
                PurchaseOrderMRow("DocumentItemTotalPriceWithoutGST") = PurchaseOrderM.DocumentItemTotalPriceWithoutGST
                PurchaseOrderMRow("DocumentItemGSTAmount") = PurchaseOrderM.DocumentItemGSTAmount
                PurchaseOrderMRow("DocumentItemLocalGSTAmount") = PurchaseOrderM.DocumentItemLocalGSTAmount
                PurchaseOrderMRow("DocumentLocalItemGrossTotal") = PurchaseOrderM.DocumentLocalItemGrossTotal
                PurchaseOrderMRow("DocumentLocalItemGrossTotalWithGST") = PurchaseOrderM.DocumentLocalItemGrossTotalWithGST
                PurchaseOrderMRow("DocumentLocalItemGrossTotalWithoutGST") = PurchaseOrderM.DocumentLocalItemGrossTotalWithoutGST
                PurchaseOrderMRow("DocumentLocalItemDiscountTotalWithGST") = PurchaseOrderM.DocumentLocalItemDiscountTotalWithGST
                PurchaseOrderMRow("DocumentLocalItemDiscountTotalWithoutGST") = PurchaseOrderM.DocumentLocalItemDiscountTotalWithoutGST
                PurchaseOrderMRow("AcPurchaseGroupMID") = PurchaseOrderM.AcPurchaseGroupMID
                ' The ship-to fields hold the location's address and contacts when an AcLocation
                ' row was found, and are left unset otherwise.
                PurchaseOrderMRow("ShipToAddress1") = PurchaseOrderM.ShipToAddress1
                PurchaseOrderMRow("ShipToAddress2") = PurchaseOrderM.ShipToAddress2
                PurchaseOrderMRow("ShipToAddress3") = PurchaseOrderM.ShipToAddress3
                PurchaseOrderMRow("ShipToAddress4") = PurchaseOrderM.ShipToAddress4
                PurchaseOrderMRow("ShipToPhone1") = PurchaseOrderM.ShipToPhone1
                PurchaseOrderMRow("ShipToPhone2") = PurchaseOrderM.ShipToPhone2
                PurchaseOrderMRow("ShipToFax") = PurchaseOrderM.ShipToFax
                PurchaseOrderMRow("ShipToContact1") = PurchaseOrderM.ShipToContact1
                PurchaseOrderMRow("ShipToContact2") = PurchaseOrderM.ShipToContact2
                PurchaseOrderMRow("ShipToAttention") = PurchaseOrderM.ShipToAttention
                ' Department, job and the trade, discount and tax account numbers come from the
                ' company settings in DoCalculatePO.
                PurchaseOrderMRow("AcAccountDepartmentID") = PurchaseOrderM.AcAccountDepartmentID
                PurchaseOrderMRow("AcAccountJobID") = PurchaseOrderM.AcAccountJobID
                PurchaseOrderMRow("AccountNoTrade") = PurchaseOrderM.AccountNoTrade
                PurchaseOrderMRow("AccountNoDiscount") = PurchaseOrderM.AccountNoDiscount
                PurchaseOrderMRow("AccountNoTax") = PurchaseOrderM.AccountNoTax

                ' Audit columns carry currentDateTime and the fixed creator "PROCESS MANAGER";
                ' Stamp starts at 0.
                PurchaseOrderMRow("EditDate") = PurchaseOrderM.EditDate
                PurchaseOrderMRow("EditBy") = PurchaseOrderM.EditBy
                PurchaseOrderMRow("CreateDate") = PurchaseOrderM.CreateDate
                PurchaseOrderMRow("CreateBy") = PurchaseOrderM.CreateBy
                PurchaseOrderMRow("Stamp") = PurchaseOrderM.Stamp

                ' Lines are added to PurchaseOrderDTable before the header is added, because
                ' CalculateMasterData sums this line table.
                For Each PurchaseOrderD As AcSupPurchaseOrderD In PurchaseOrderDList

                    Dim PurchaseOrderDRow As DataRow = PurchaseOrderDTable.NewRow
                    ' Line IDs are new GUID strings. AcSupPurchaseOrderMID links each line to the
                    ' header number, and ItemNo and ItemDisplaySeq run 1, 2, 3 in stock-row order.
                    PurchaseOrderDRow("AcSupPurchaseOrderDID") = PurchaseOrderD.AcSupPurchaseOrderDID
                    PurchaseOrderDRow("AcSupPurchaseOrderMID") = PurchaseOrderD.AcSupPurchaseOrderMID
                    PurchaseOrderDRow("ItemNo") = PurchaseOrderD.ItemNo
                    PurchaseOrderDRow("ItemDisplaySeq") = PurchaseOrderD.ItemDisplaySeq
                    PurchaseOrderDRow("AcCompanyID") = PurchaseOrderD.AcCompanyID
                    PurchaseOrderDRow("AcStockID") = PurchaseOrderD.AcStockID
                    PurchaseOrderDRow("AcStockUOMID") = PurchaseOrderD.AcStockUOMID
                    ' The unit price and all amounts on the line are the values
                    ' DoDetailRowCalculation wrote from the detail calculator.
                    PurchaseOrderDRow("ItemUnitPrice") = PurchaseOrderD.ItemUnitPrice
                    PurchaseOrderDRow("ItemQuantity") = PurchaseOrderD.ItemQuantity
                    PurchaseOrderDRow("ItemGrossTotal") = PurchaseOrderD.ItemGrossTotal
                    PurchaseOrderDRow("ItemDiscountType") = PurchaseOrderD.ItemDiscountType
                    PurchaseOrderDRow("ItemDiscountAmount") = PurchaseOrderD.ItemDiscountAmount
                    PurchaseOrderDRow("ItemTaxInput") = PurchaseOrderD.ItemTaxInput
                    PurchaseOrderDRow("ItemTaxAmount") = PurchaseOrderD.ItemTaxAmount
                    PurchaseOrderDRow("ItemTotalPrice") = PurchaseOrderD.ItemTotalPrice
                    PurchaseOrderDRow("ItemCurrencyRate") = PurchaseOrderD.ItemCurrencyRate
                    PurchaseOrderDRow("ItemLocalGrossTotal") = PurchaseOrderD.ItemLocalGrossTotal
                    PurchaseOrderDRow("ItemLocalDiscountAmount") = PurchaseOrderD.ItemLocalDiscountAmount
                    PurchaseOrderDRow("ItemLocalTaxAmount") = PurchaseOrderD.ItemLocalTaxAmount
                    PurchaseOrderDRow("ItemLocalTotalPrice") = PurchaseOrderD.ItemLocalTotalPrice
                    PurchaseOrderDRow("MatchIsActive") = PurchaseOrderD.MatchIsActive
                    PurchaseOrderDRow("MatchItemNo") = PurchaseOrderD.MatchItemNo
                    PurchaseOrderDRow("SupplierSKU") = PurchaseOrderD.SupplierSKU
                    ' Every line takes the detail's location, the same value as the header's
                    ' AcLocationID.
                    PurchaseOrderDRow("AcLocationID") = PurchaseOrderD.AcLocationID
                    ' AcTaxID is empty or unset when no tax applies. When the header enables GST,
                    ' SLT or SVT, DoDetailRowCalculation has refreshed ItemGSTPercent and the tax
                    ' amounts for it.
                    PurchaseOrderDRow("AcTaxID") = PurchaseOrderD.AcTaxID
                    PurchaseOrderDRow("ItemIsGSTInclusive") = PurchaseOrderD.ItemIsGSTInclusive
                    PurchaseOrderDRow("ItemIsCapitalGoods") = PurchaseOrderD.ItemIsCapitalGoods
                    PurchaseOrderDRow("ItemGSTPercent") = PurchaseOrderD.ItemGSTPercent
                    PurchaseOrderDRow("ItemUnitPriceInput") = PurchaseOrderD.ItemUnitPriceInput
                    PurchaseOrderDRow("ItemUnitPriceWithGST") = PurchaseOrderD.ItemUnitPriceWithGST
                    PurchaseOrderDRow("ItemGrossTotalWithGST") = PurchaseOrderD.ItemGrossTotalWithGST
                    PurchaseOrderDRow("ItemDiscountAmountWithGST") = PurchaseOrderD.ItemDiscountAmountWithGST
                    PurchaseOrderDRow("ItemTotalPriceWithGST") = PurchaseOrderD.ItemTotalPriceWithGST
                    PurchaseOrderDRow("ItemUnitPriceWithoutGST") = PurchaseOrderD.ItemUnitPriceWithoutGST
                    PurchaseOrderDRow("ItemGrossTotalWithoutGST") = PurchaseOrderD.ItemGrossTotalWithoutGST
                    PurchaseOrderDRow("ItemDiscountAmountWithoutGST") = PurchaseOrderD.ItemDiscountAmountWithoutGST
                    PurchaseOrderDRow("ItemTotalPriceWithoutGST") = PurchaseOrderD.ItemTotalPriceWithoutGST
                    PurchaseOrderDRow("ItemGSTAmount") = PurchaseOrderD.ItemGSTAmount
                    PurchaseOrderDRow("ItemLocalGSTAmount") = PurchaseOrderD.ItemLocalGSTAmount
                    PurchaseOrderDRow("ItemLocalGrossTotalWithGST") = PurchaseOrderD.ItemLocalGrossTotalWithGST
                    PurchaseOrderDRow("ItemLocalDiscountAmountWithGST") = PurchaseOrderD.ItemLocalDiscountAmountWithGST
                    PurchaseOrderDRow("ItemLocalTotalPriceWithGST") = PurchaseOrderD.ItemLocalTotalPriceWithGST
                    PurchaseOrderDRow("ItemLocalGrossTotalWithoutGST") = PurchaseOrderD.ItemLocalGrossTotalWithoutGST
                    PurchaseOrderDRow("ItemLocalDiscountAmountWithoutGST") = PurchaseOrderD.ItemLocalDiscountAmountWithoutGST
                    PurchaseOrderDRow("ItemLocalTotalPriceWithoutGST") = PurchaseOrderD.ItemLocalTotalPriceWithoutGST
                    ' Either the company purchase account or, for stock with a GL posting setup,
                    ' the stock's own purchase account.
                    PurchaseOrderDRow("AccountNoItem") = PurchaseOrderD.AccountNoItem
                    PurchaseOrderDRow("AccountNoGST") = PurchaseOrderD.AccountNoGST
                    PurchaseOrderDRow("AcAccountDepartmentID") = PurchaseOrderD.AcAccountDepartmentID
                    PurchaseOrderDRow("AcAccountJobID") = PurchaseOrderD.AcAccountJobID
                    PurchaseOrderDRow("AcTariffID") = PurchaseOrderD.AcTariffID
                    PurchaseOrderDRow("StockBarcode") = PurchaseOrderD.StockBarcode
                    PurchaseOrderDRow("ItemRemark1") = PurchaseOrderD.ItemRemark1
                    PurchaseOrderDRow("EditDate") = PurchaseOrderD.EditDate
                    PurchaseOrderDRow("EditBy") = PurchaseOrderD.EditBy
                    PurchaseOrderDRow("CreateDate") = PurchaseOrderD.CreateDate
                    PurchaseOrderDRow("CreateBy") = PurchaseOrderD.CreateBy
                    PurchaseOrderDRow("Stamp") = PurchaseOrderD.Stamp

                    ' Rows.Add puts the row in the Added state, which is what makes Update insert
                    ' it; a row from NewRow alone stays detached and is ignored.
                    PurchaseOrderDTable.Rows.Add(PurchaseOrderDRow)

                Next

                ' Totals must be computed before Update, so that the inserted header carries them.
                ' The calculator reads the complete line table built above.
                CalculateMasterData(PurchaseOrderMRow, PurchaseOrderDTable)

                PurchaseOrderMTable.Rows.Add(PurchaseOrderMRow)
                ' The header is inserted first and the lines second; each Update sends one INSERT
                ' per Added row. If the header insert throws, the lines are not sent at all.
                SQLAdapterM.Update(PurchaseOrderMTable)
                SQLAdapterD.Update(PurchaseOrderDTable)

                ' Update AcDocumentAs Next Number here
                UpdateNextDocumentNumber(AutoReplenishM)

                ' Update Lock if it is not Lock
                If IsLockBySaveProcess = True Then
                    ' Deletes every AcDocumentLockAs row of the series, including the token taken
                    ' in DoCalculatePO. This runs after UpdateNextDocumentNumber, so the next
                    ' holder of the lock reads the advanced number.
                    DoAutoDocumentNumberUnLock(AutoReplenishM.Rows(0)("AcDocumentAsID").ToString)
                End If

                ' The matching procedure is given the new order's number, so it must follow both
                ' inserts.
                Dim mySupPurchaseOrderMatchingCommand As New SymeTra("EXEC dbo.pfPostSupPurchaseOrderMatching @DocumentNumber#s")
                mySupPurchaseOrderMatchingCommand.SetParameter("DocumentNumber", PurchaseOrderM.AcSupPurchaseOrderMID, True)
                mySupPurchaseOrderMatchingCommand.ExecuteNonQueryCommand(myConnection)

                ' Set only after the insert, number update, unlock and posting have all returned.
                ' An exception in any of them goes to the Catch and leaves the flag False, so the
                ' detail keeps its schedule.
                IsDocumentGenerated = True

                If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                    ' The first number starts the message and later ones are appended after a
                    ' comma; two orders give "Success Generate Document No: P1, P2".
                    SuccessfulGenDocumentNo = "Success Generate Document No: " + PurchaseOrderM.AcSupPurchaseOrderMID.ToString
                Else
                    SuccessfulGenDocumentNo += ", " + PurchaseOrderM.AcSupPurchaseOrderMID.ToString
                End If

            End If
        Catch ex As Exception
            ' Any failure in the insert, number update, unlock or posting steps ends up here as
            ' message text.
            SyncErrorLog.AppendLine(ex.Message)
        End Try
    End Sub
#End Region

#Region "Process (POR)"
    ''' <summary>
    ''' Same category split as DO_PO, with DO_Create_POR building each part. The table passed in is
    ''' the shared AcAutoReplenishSetupPOCategoryAS table under another parameter name.
    ''' </summary>
    Private Sub DO_POR(AutoReplenishM As DataTable, rowDetail As DataRow, dtStockResult As DataTable, myCompanySetting As SmartCompanySystemSetting, AcAutoReplenishSetupPORCategoryAS As DataTable)
        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder
        ' 'Y' in IsSplitPOStock on the master enables the split for requisitions as well.
        If AutoReplenishM.Rows(0)("IsSplitPOStock").ToString() = "Y" Then

            ' Holds the listed categories of every setup master; rows in these categories form one
            ' requisition and the remaining rows another.
            Dim excludedCategoryIDs As List(Of String) = AcAutoReplenishSetupPORCategoryAS.AsEnumerable().Select(Function(r) r.Field(Of String)("AcStockCategoryID")).ToList()
            If excludedCategoryIDs IsNot Nothing AndAlso excludedCategoryIDs.Count > 0 Then
                ' Query for excluded categories
                Dim excludedQuery = dtStockResult.AsEnumerable().Where(Function(r) excludedCategoryIDs.Contains(r.Field(Of String)("AcStockCategoryID")))

                ' Query for remaining stock
                Dim accountDepartmentQuery = dtStockResult.AsEnumerable().Where(Function(r) Not excludedCategoryIDs.Contains(r.Field(Of String)("AcStockCategoryID")))

                Dim dtExcludedCategory As DataTable = Nothing
                If excludedQuery.Any() Then
                    ' CopyToDataTable is called only after Any, because it throws on an empty
                    ' sequence.
                    dtExcludedCategory = excludedQuery.CopyToDataTable()
                End If

                Dim dtNormalStock As DataTable = Nothing
                If accountDepartmentQuery.Any() Then
                    dtNormalStock = accountDepartmentQuery.CopyToDataTable()
                End If

                Try
                    If dtExcludedCategory IsNot Nothing Then
                        ' Process excluded categories stock
                        DO_Create_POR(AutoReplenishM, rowDetail, dtExcludedCategory, myCompanySetting)
                    End If

                    If dtNormalStock IsNot Nothing Then
                        ' Process remaining stock
                        DO_Create_POR(AutoReplenishM, rowDetail, dtNormalStock, myCompanySetting)
                    End If

                    ' If no data is returned, default DataTable and Query
                    If Not excludedQuery.Any() AndAlso Not accountDepartmentQuery.Any() Then
                        DO_Create_POR(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
                    End If
                Catch ex As Exception
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

            Else
                ' If no excluded categories, process the entire dataset
                Try
                    DO_Create_POR(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
                Catch ex As Exception
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

            End If

        Else

            Try
                DO_Create_POR(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
            Catch ex As Exception
                SyncErrorLog.AppendLine(ex.Message)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Builds a requisition with DoCalculatePOR and inserts its header and lines, then advances the
    ''' series number, releases the lock and runs the requisition matching procedure. Requisition
    ''' lines carry stock, unit of measure, barcode, description and quantity, with no prices or
    ''' tax, so there is no master-total step.
    ''' </summary>
    Private Sub DO_Create_POR(ByVal AutoReplenishM As DataTable, ByVal rowDetail As DataRow, ByVal dtStockResult As DataTable, ByVal myCompanySetting As SmartCompanySystemSetting)

        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder
        ' Replaced ByRef by the builder's objects; these fresh instances are what the rest of the
        ' method reads when the builder does not replace them.
        Dim PurchaseOrderReqM As New AcSupPurchaseOrderReqM
        Dim PurchaseOrderReqDList As New List(Of AcSupPurchaseOrderReqD)
        Dim errorMsg As String = String.Empty

        If DoCalculatePOR(AutoReplenishM, rowDetail, dtStockResult, PurchaseOrderReqM, PurchaseOrderReqDList, myCompanySetting, errorMsg) = False Then
            SyncErrorLog.Append(errorMsg)
        End If

        Try
            ' Inserted Into Database Here
            ' [Purpose] Save the Auto Replenishment record into database.

            Const strSelectCmdM As String = "SELECT * FROM AcSupPurchaseOrderReqM WHERE 1 = 2"
            ' Same schema-only pattern as DO_Create_PO: no rows are returned, only the columns the
            ' INSERT commands are built from.
            Const strSelectCmdD As String = "SELECT * FROM AcSupPurchaseOrderReqD WHERE 1 = 2"

            Dim SQLAdapterM As New SqlDataAdapter(strSelectCmdM, myConnection)
            ' Attaches INSERT generation to the header adapter; it is never used directly.
            Dim SQLCmdBuilderM As New SqlCommandBuilder(SQLAdapterM)

            Dim SQLAdapterD As New SqlDataAdapter(strSelectCmdD, myConnection)
            Dim SQLCmdBuilderD As New SqlCommandBuilder(SQLAdapterD)

            Dim PurchaseOrderReqMTable As New DataTable("AcSupPurchaseOrderReqM")
            SQLAdapterM.Fill(PurchaseOrderReqMTable)

            Dim PurchaseOrderReqDTable As New DataTable("AcSupPurchaseOrderReqD")
            SQLAdapterD.Fill(PurchaseOrderReqDTable)

            ' The requisition header has no totals, so it holds only number, requestor, location,
            ' dates, cancel flag and audit fields.
            Dim PurchaseOrderReqMRow As DataRow = PurchaseOrderReqMTable.NewRow
            PurchaseOrderReqMRow("AcSupPurchaseOrderReqMID") = PurchaseOrderReqM.AcSupPurchaseOrderReqMID
            ' The requestor comes from the setup master's AcSupPORequestorID column.
            PurchaseOrderReqMRow("AcSupPORequestorID") = PurchaseOrderReqM.AcSupPORequestorID
            PurchaseOrderReqMRow("AcLocationID") = PurchaseOrderReqM.AcLocationID
            PurchaseOrderReqMRow("DocumentDate") = PurchaseOrderReqM.DocumentDate
            PurchaseOrderReqMRow("IsCancel") = PurchaseOrderReqM.IsCancel
            PurchaseOrderReqMRow("DeliveryDate") = PurchaseOrderReqM.DeliveryDate
            PurchaseOrderReqMRow("EditDate") = PurchaseOrderReqM.EditDate
            PurchaseOrderReqMRow("EditBy") = PurchaseOrderReqM.EditBy
            PurchaseOrderReqMRow("CreateDate") = PurchaseOrderReqM.CreateDate
            PurchaseOrderReqMRow("CreateBy") = PurchaseOrderReqM.CreateBy
            PurchaseOrderReqMRow("Stamp") = PurchaseOrderReqM.Stamp

            ' Here the header row joins its table before the lines are built, because no totals
            ' have to be derived from them.
            PurchaseOrderReqMTable.Rows.Add(PurchaseOrderReqMRow)

            For Each PurchaseOrderReqD As AcSupPurchaseOrderReqD In PurchaseOrderReqDList
                Dim PurchaseOrderReqDRow As DataRow = PurchaseOrderReqDTable.NewRow
                ' Line IDs are GUID strings, linked to the header by AcSupPurchaseOrderReqMID and
                ' numbered 1, 2, 3 through ItemNo and ItemDisplaySeq.
                PurchaseOrderReqDRow("AcSupPurchaseOrderReqDID") = PurchaseOrderReqD.AcSupPurchaseOrderReqDID
                PurchaseOrderReqDRow("AcSupPurchaseOrderReqMID") = PurchaseOrderReqD.AcSupPurchaseOrderReqMID
                PurchaseOrderReqDRow("ItemNo") = PurchaseOrderReqD.ItemNo
                PurchaseOrderReqDRow("ItemDisplaySeq") = PurchaseOrderReqD.ItemDisplaySeq
                PurchaseOrderReqDRow("AcCompanyID") = PurchaseOrderReqD.AcCompanyID
                PurchaseOrderReqDRow("AcStockID") = PurchaseOrderReqD.AcStockID
                PurchaseOrderReqDRow("AcStockUOMID") = PurchaseOrderReqD.AcStockUOMID
                ' The advise quantity computed in ProcessAutoReplenish becomes the requested
                ' quantity unchanged.
                PurchaseOrderReqDRow("ItemQuantity") = PurchaseOrderReqD.ItemQuantity
                PurchaseOrderReqDRow("StockBarcode") = PurchaseOrderReqD.StockBarcode
                PurchaseOrderReqDRow("ItemRemark1") = PurchaseOrderReqD.ItemRemark1
                PurchaseOrderReqDRow("EditDate") = PurchaseOrderReqD.EditDate
                PurchaseOrderReqDRow("EditBy") = PurchaseOrderReqD.EditBy
                PurchaseOrderReqDRow("CreateDate") = PurchaseOrderReqD.CreateDate
                PurchaseOrderReqDRow("CreateBy") = PurchaseOrderReqD.CreateBy
                PurchaseOrderReqDRow("Stamp") = PurchaseOrderReqD.Stamp

                ' Rows.Add marks each line as Added, so the detail Update inserts it.
                PurchaseOrderReqDTable.Rows.Add(PurchaseOrderReqDRow)
            Next

            ' Header first, lines second, as for purchase orders; if the header insert throws, no
            ' line is sent.
            SQLAdapterM.Update(PurchaseOrderReqMTable)
            SQLAdapterD.Update(PurchaseOrderReqDTable)


            ' Update AcDocumentAs Next Number here
            UpdateNextDocumentNumber(AutoReplenishM)

            ' Update Lock if it is not Lock
            If IsLockBySaveProcess = True Then
                ' Deletes every lock row of the series once the number has been advanced, so the
                ' next request reads a fresh number.
                DoAutoDocumentNumberUnLock(AutoReplenishM.Rows(0)("AcDocumentAsID").ToString)
            End If

            ' Runs the requisition matching procedure on the new requisition number after both
            ' inserts.
            Dim myPOAMatchingCommand As New SymeTra("EXEC dbo.pfPostSupPurchaseOrderReqMatching @DocumentNumber#s")
            myPOAMatchingCommand.SetParameter("DocumentNumber", PurchaseOrderReqM.AcSupPurchaseOrderReqMID, True)
            myPOAMatchingCommand.ExecuteNonQueryCommand(myConnection)

            ' Moves the detail's schedule in ProcessAutoReplenish once this requisition has been
            ' saved.
            IsDocumentGenerated = True

            If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                SuccessfulGenDocumentNo = "Success Generate Document No: " + PurchaseOrderReqM.AcSupPurchaseOrderReqMID.ToString
            Else
                SuccessfulGenDocumentNo += ", " + PurchaseOrderReqM.AcSupPurchaseOrderReqMID.ToString
            End If
        Catch ex As Exception
            ' Records only the message; IsDocumentGenerated is then left as it was, since it is
            ' set only after the posting call has returned.
            SyncErrorLog.AppendLine(ex.Message)
        End Try
    End Sub
#End Region

#Region "Process (POA)"
    ''' <summary>
    ''' Same category split as DO_PO, handing each part to DO_Create_POA, which splits every part
    ''' again by Level2 stock department.
    ''' </summary>
    Private Sub DO_POA(ByVal AutoReplenishM As DataTable, ByVal rowDetail As DataRow, ByVal dtStockResult As DataTable, ByVal myCompanySetting As SmartCompanySystemSetting, ByVal AcAutoReplenishSetupPOACategoryAS As DataTable)

        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder
        ' 'Y' in IsSplitPOStock enables the category split for approvals too; any other value
        ' passes every row to DO_Create_POA at once.
        If AutoReplenishM.Rows(0)("IsSplitPOStock").ToString() = "Y" Then

            ' Holds the listed categories of every setup master, taken from the shared table.
            Dim excludedCategoryIDs As List(Of String) = AcAutoReplenishSetupPOACategoryAS.AsEnumerable().Select(Function(r) r.Field(Of String)("AcStockCategoryID")).ToList()
            If excludedCategoryIDs IsNot Nothing AndAlso excludedCategoryIDs.Count > 0 Then
                ' Query for excluded categories
                Dim excludedQuery = dtStockResult.AsEnumerable().Where(Function(r) excludedCategoryIDs.Contains(r.Field(Of String)("AcStockCategoryID")))

                ' Query for remaining stock
                Dim accountDepartmentQuery = dtStockResult.AsEnumerable().Where(Function(r) Not excludedCategoryIDs.Contains(r.Field(Of String)("AcStockCategoryID")))

                Dim dtExcludedCategory As DataTable = Nothing
                If excludedQuery.Any() Then
                    ' CopyToDataTable is called only after Any, because it throws on an empty
                    ' sequence.
                    dtExcludedCategory = excludedQuery.CopyToDataTable()
                End If

                Dim dtNormalStock As DataTable = Nothing
                If accountDepartmentQuery.Any() Then
                    dtNormalStock = accountDepartmentQuery.CopyToDataTable()
                End If

                Try
                    If dtExcludedCategory IsNot Nothing Then
                        ' Process excluded categories stock
                        DO_Create_POA(AutoReplenishM, rowDetail, dtExcludedCategory, myCompanySetting)
                    End If

                    If dtNormalStock IsNot Nothing Then
                        ' Process remaining stock
                        DO_Create_POA(AutoReplenishM, rowDetail, dtNormalStock, myCompanySetting)
                    End If

                    ' If no data is returned, default DataTable and Query
                    If Not excludedQuery.Any() AndAlso Not accountDepartmentQuery.Any() Then
                        DO_Create_POA(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
                    End If
                Catch ex As Exception
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

            Else
                ' If no excluded categories, process the entire dataset
                Try
                    DO_Create_POA(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
                Catch ex As Exception
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

            End If

        Else

            Try
                DO_Create_POA(AutoReplenishM, rowDetail, dtStockResult, myCompanySetting)
            Catch ex As Exception
                SyncErrorLog.AppendLine(ex.Message)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Creates one approval document per distinct Level2AcStockDepartmentID in the rows given. Each
    ''' document gets its own number from DoCalculatePOA, header totals and Request copies from
    ''' CalculateMasterDataPOA, an insert of header and lines, and a run of
    ''' pfPostApprovalSupPurchaseOrder. A failure during one department's save is logged, and the
    ''' next department still runs.
    ''' </summary>
    Private Sub DO_Create_POA(ByVal AutoReplenishM As DataTable, ByVal rowDetail As DataRow, ByVal dtStockResult As DataTable, ByVal myCompanySetting As SmartCompanySystemSetting)
        If SyncErrorLog Is Nothing Then SyncErrorLog = New StringBuilder

        ' Break down into level2
        Try
            ' ToTable(True, ...) returns the distinct department values; rows in departments D1,
            ' D1 and D2 give two passes and two documents.
            Dim dtDistinctDepartment As DataTable = dtStockResult.DefaultView.ToTable(True, "Level2AcStockDepartmentID")
            For Each drDepartment As DataRow In dtDistinctDepartment.Rows

                ' A DBNull department becomes an empty string here.
                Dim strDepartmentID As String = drDepartment("Level2AcStockDepartmentID").ToString

                ' Single quotes in the ID are doubled, so an ID containing one cannot break the
                ' Select filter expression. A DBNull department gives the filter '' , which
                ' matches no DBNull row, so such rows produce no document.
                Dim arrFilteredRows As DataRow() = dtStockResult.[Select]("Level2AcStockDepartmentID = '" & strDepartmentID.Replace("'", "''") & "'")

                ' Fresh objects for each department, so nothing from the previous department's
                ' document carries over.
                Dim isSuccess As Boolean = False
                Dim ApprovalPurchaseOrderM As New AcApprovalSupPurchaseOrderM
                Dim ApprovalPurchaseOrderDList As New List(Of AcApprovalSupPurchaseOrderD)
                Dim errorMsg As String = String.Empty


                ' isSuccess stays False when no row matches, and the save below is then skipped
                ' for that department.
                If arrFilteredRows.Length > 0 Then
                    Dim filteredDataTable As DataTable = arrFilteredRows.CopyToDataTable()
                    ' The department ID goes in as paramlevel2ID and ends up as the document's
                    ' AcStockDepartmentID.
                    isSuccess = DoCalculatePOA(AutoReplenishM, rowDetail, filteredDataTable, ApprovalPurchaseOrderM, ApprovalPurchaseOrderDList, myCompanySetting, errorMsg, strDepartmentID)

                End If

                Try
                    ' Everything below runs only for a successfully built document, under this
                    ' department's own Try.
                    If isSuccess Then

                        Const strSelectCmdM As String = "SELECT * FROM AcApprovalSupPurchaseOrderM WHERE 1 = 2"
                        Const strSelectCmdD As String = "SELECT * FROM AcApprovalSupPurchaseOrderD WHERE 1 = 2"

                        ' Schema-only tables and command builders, as in DO_Create_PO, created
                        ' anew for each department's document.
                        Dim SQLAdapterM As New SqlDataAdapter(strSelectCmdM, myConnection)
                        Dim SQLCmdBuilderM As New SqlCommandBuilder(SQLAdapterM)

                        Dim SQLAdapterD As New SqlDataAdapter(strSelectCmdD, myConnection)
                        Dim SQLCmdBuilderD As New SqlCommandBuilder(SQLAdapterD)

                        Dim ApprovalPurchaseOrderMTable As New DataTable("AcApprovalSupPurchaseOrderM")
                        SQLAdapterM.Fill(ApprovalPurchaseOrderMTable)

                        Dim ApprovalPurchaseOrderDTable As New DataTable("AcApprovalSupPurchaseOrderD")
                        SQLAdapterD.Fill(ApprovalPurchaseOrderDTable)

                        ' Header values come from DoCalculatePOA; the total columns are
                        ' placeholders that CalculateMasterDataPOA replaces before the insert.
                        Dim ApprovalPurchaseOrderMRow As DataRow = ApprovalPurchaseOrderMTable.NewRow
                        ApprovalPurchaseOrderMRow("AcApprovalSupPurchaseOrderMID") = ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID
                        ApprovalPurchaseOrderMRow("AcSupplierID") = ApprovalPurchaseOrderM.AcSupplierID
                        ApprovalPurchaseOrderMRow("AcLocationID") = ApprovalPurchaseOrderM.AcLocationID
                        ApprovalPurchaseOrderMRow("DocumentDate") = ApprovalPurchaseOrderM.DocumentDate
                        ApprovalPurchaseOrderMRow("AcTermID") = ApprovalPurchaseOrderM.AcTermID
                        ApprovalPurchaseOrderMRow("DocumentItemGrossTotal") = ApprovalPurchaseOrderM.DocumentItemGrossTotal
                        ApprovalPurchaseOrderMRow("DocumentItemDiscountTotal") = ApprovalPurchaseOrderM.DocumentItemDiscountTotal
                        ApprovalPurchaseOrderMRow("DocumentItemTaxTotal") = ApprovalPurchaseOrderM.DocumentItemTaxTotal
                        ApprovalPurchaseOrderMRow("DocumentItemTotalPrice") = ApprovalPurchaseOrderM.DocumentItemTotalPrice
                        ApprovalPurchaseOrderMRow("DocumentDiscountType") = ApprovalPurchaseOrderM.DocumentDiscountType
                        ApprovalPurchaseOrderMRow("DocumentDiscountAmount") = ApprovalPurchaseOrderM.DocumentDiscountAmount
                        ApprovalPurchaseOrderMRow("DocumentNetAmount") = ApprovalPurchaseOrderM.DocumentNetAmount
                        ApprovalPurchaseOrderMRow("DocumentCentBalance") = ApprovalPurchaseOrderM.DocumentCentBalance
                        ApprovalPurchaseOrderMRow("DocumentFinalAmount") = ApprovalPurchaseOrderM.DocumentFinalAmount
                        ApprovalPurchaseOrderMRow("AcCurrencyID") = ApprovalPurchaseOrderM.AcCurrencyID
                        ApprovalPurchaseOrderMRow("CurrencyRate") = ApprovalPurchaseOrderM.CurrencyRate
                        ApprovalPurchaseOrderMRow("DocumentLocalItemTaxTotal") = ApprovalPurchaseOrderM.DocumentLocalItemTaxTotal
                        ApprovalPurchaseOrderMRow("DocumentLocalItemTotalPrice") = ApprovalPurchaseOrderM.DocumentLocalItemTotalPrice
                        ApprovalPurchaseOrderMRow("DocumentLocalDiscountAmount") = ApprovalPurchaseOrderM.DocumentLocalDiscountAmount
                        ApprovalPurchaseOrderMRow("DocumentLocalNetAmount") = ApprovalPurchaseOrderM.DocumentLocalNetAmount
                        ApprovalPurchaseOrderMRow("DocumentLocalCentBalance") = ApprovalPurchaseOrderM.DocumentLocalCentBalance
                        ApprovalPurchaseOrderMRow("DocumentLocalFinalAmount") = ApprovalPurchaseOrderM.DocumentLocalFinalAmount
                        ApprovalPurchaseOrderMRow("IsCancel") = ApprovalPurchaseOrderM.IsCancel
                        ApprovalPurchaseOrderMRow("AcCompanyID") = ApprovalPurchaseOrderM.AcCompanyID
                        ApprovalPurchaseOrderMRow("DeliveryDate") = ApprovalPurchaseOrderM.DeliveryDate
                        ApprovalPurchaseOrderMRow("IsConsignmentINStockOnly") = ApprovalPurchaseOrderM.IsConsignmentINStockOnly
                        ApprovalPurchaseOrderMRow("SSTExemptionCertNumber") = ApprovalPurchaseOrderM.SSTExemptionCertNumber
                        ApprovalPurchaseOrderMRow("IsEnableSLT") = ApprovalPurchaseOrderM.IsEnableSLT
                        ApprovalPurchaseOrderMRow("IsEnableSVT") = ApprovalPurchaseOrderM.IsEnableSVT
                        ' The three tax flags set by DoCalculatePOA decide in
                        ' CalculateMasterDataPOA whether totals include tax.
                        ApprovalPurchaseOrderMRow("IsEnableGST") = ApprovalPurchaseOrderM.IsEnableGST
                        ApprovalPurchaseOrderMRow("DocumentItemGrossTotalWithGST") = ApprovalPurchaseOrderM.DocumentItemGrossTotalWithGST
                        ApprovalPurchaseOrderMRow("DocumentItemGrossTotalWithoutGST") = ApprovalPurchaseOrderM.DocumentItemGrossTotalWithoutGST
                        ApprovalPurchaseOrderMRow("DocumentItemDiscountAmountWithGST") = ApprovalPurchaseOrderM.DocumentItemDiscountAmountWithGST
                        ApprovalPurchaseOrderMRow("DocumentItemDiscountAmountWithoutGST") = ApprovalPurchaseOrderM.DocumentItemDiscountAmountWithoutGST
                        ApprovalPurchaseOrderMRow("DocumentItemTotalPriceWithGST") = ApprovalPurchaseOrderM.DocumentItemTotalPriceWithGST
                        ApprovalPurchaseOrderMRow("DocumentItemTotalPriceWithoutGST") = ApprovalPurchaseOrderM.DocumentItemTotalPriceWithoutGST
                        ApprovalPurchaseOrderMRow("DocumentItemGSTAmount") = ApprovalPurchaseOrderM.DocumentItemGSTAmount
                        ApprovalPurchaseOrderMRow("DocumentItemLocalGSTAmount") = ApprovalPurchaseOrderM.DocumentItemLocalGSTAmount
                        ApprovalPurchaseOrderMRow("DocumentLocalItemGrossTotal") = ApprovalPurchaseOrderM.DocumentLocalItemGrossTotal
                        ApprovalPurchaseOrderMRow("DocumentLocalItemGrossTotalWithGST") = ApprovalPurchaseOrderM.DocumentLocalItemGrossTotalWithGST
                        ApprovalPurchaseOrderMRow("DocumentLocalItemGrossTotalWithoutGST") = ApprovalPurchaseOrderM.DocumentLocalItemGrossTotalWithoutGST
                        ApprovalPurchaseOrderMRow("DocumentLocalItemDiscountTotalWithGST") = ApprovalPurchaseOrderM.DocumentLocalItemDiscountTotalWithGST
                        ApprovalPurchaseOrderMRow("DocumentLocalItemDiscountTotalWithoutGST") = ApprovalPurchaseOrderM.DocumentLocalItemDiscountTotalWithoutGST
                        ApprovalPurchaseOrderMRow("ApprovalAcUserID") = ApprovalPurchaseOrderM.ApprovalAcUserID
                        ApprovalPurchaseOrderMRow("ApprovalAcUserName") = ApprovalPurchaseOrderM.ApprovalAcUserName
                        ApprovalPurchaseOrderMRow("ApprovalRemark") = ApprovalPurchaseOrderM.ApprovalRemark
                        ApprovalPurchaseOrderMRow("AcSupApprovalID") = ApprovalPurchaseOrderM.AcSupApprovalID
                        ApprovalPurchaseOrderMRow("DocumentRemark") = ApprovalPurchaseOrderM.DocumentRemark
                        ApprovalPurchaseOrderMRow("RefDocumentNo") = ApprovalPurchaseOrderM.RefDocumentNo
                        ApprovalPurchaseOrderMRow("DocumentRemark") = ApprovalPurchaseOrderM.DocumentRemark
                        ApprovalPurchaseOrderMRow("AcPurchaseGroupMID") = ApprovalPurchaseOrderM.AcPurchaseGroupMID
                        ApprovalPurchaseOrderMRow("ShipToAddress1") = ApprovalPurchaseOrderM.ShipToAddress1
                        ApprovalPurchaseOrderMRow("ShipToAddress2") = ApprovalPurchaseOrderM.ShipToAddress2
                        ApprovalPurchaseOrderMRow("ShipToAddress3") = ApprovalPurchaseOrderM.ShipToAddress3
                        ApprovalPurchaseOrderMRow("ShipToAddress4") = ApprovalPurchaseOrderM.ShipToAddress4
                        ApprovalPurchaseOrderMRow("ShipToPhone1") = ApprovalPurchaseOrderM.ShipToPhone1
                        ApprovalPurchaseOrderMRow("ShipToPhone2") = ApprovalPurchaseOrderM.ShipToPhone2
                        ApprovalPurchaseOrderMRow("ShipToFax") = ApprovalPurchaseOrderM.ShipToFax
                        ApprovalPurchaseOrderMRow("ShipToContact1") = ApprovalPurchaseOrderM.ShipToContact1
                        ApprovalPurchaseOrderMRow("ShipToContact2") = ApprovalPurchaseOrderM.ShipToContact2
                        ApprovalPurchaseOrderMRow("ShipToAttention") = ApprovalPurchaseOrderM.ShipToAttention
                        ApprovalPurchaseOrderMRow("AcAccountDepartmentID") = ApprovalPurchaseOrderM.AcAccountDepartmentID
                        ApprovalPurchaseOrderMRow("AcAccountJobID") = ApprovalPurchaseOrderM.AcAccountJobID
                        ApprovalPurchaseOrderMRow("AccountNoTrade") = ApprovalPurchaseOrderM.AccountNoTrade
                        ApprovalPurchaseOrderMRow("AccountNoDiscount") = ApprovalPurchaseOrderM.AccountNoDiscount
                        ApprovalPurchaseOrderMRow("AccountNoTax") = ApprovalPurchaseOrderM.AccountNoTax
                        ApprovalPurchaseOrderMRow("DocumentApprovalRemark") = ApprovalPurchaseOrderM.DocumentApprovalRemark
                        ' The flow ID 'Open' set by DoCalculatePOA is what makes
                        ' CalculateMasterDataPOA fill the Request columns.
                        ApprovalPurchaseOrderMRow("AcApprovalDocumentFlowID") = ApprovalPurchaseOrderM.AcApprovalDocumentFlowID
                        ApprovalPurchaseOrderMRow("DocumentApprovalPerformedBy") = ApprovalPurchaseOrderM.DocumentApprovalPerformedBy
                        ApprovalPurchaseOrderMRow("IsEnableStockControlByStockDepartment") = ApprovalPurchaseOrderM.IsEnableStockControlByStockDepartment
                        ' The Level2 department this document was split for.
                        ApprovalPurchaseOrderMRow("AcStockDepartmentID") = ApprovalPurchaseOrderM.AcStockDepartmentID
                        ' ApprovalRequestDate was set from Now in DoCalculatePOA, not from
                        ' currentDateTime.
                        ApprovalPurchaseOrderMRow("ApprovalRequestDate") = ApprovalPurchaseOrderM.ApprovalRequestDate
                        ApprovalPurchaseOrderMRow("EditDate") = ApprovalPurchaseOrderM.EditDate
                        ApprovalPurchaseOrderMRow("EditBy") = ApprovalPurchaseOrderM.EditBy
                        ApprovalPurchaseOrderMRow("CreateDate") = ApprovalPurchaseOrderM.CreateDate
                        ApprovalPurchaseOrderMRow("CreateBy") = ApprovalPurchaseOrderM.CreateBy
                        ApprovalPurchaseOrderMRow("Stamp") = ApprovalPurchaseOrderM.Stamp

                        ' Lines go into the detail table before the master calculation, which sums
                        ' them and copies their values into their Request columns.
                        For Each ApprovalPurchaseOrderD As AcApprovalSupPurchaseOrderD In ApprovalPurchaseOrderDList
                            Dim ApprovalPurchaseOrderDRow As DataRow = ApprovalPurchaseOrderDTable.NewRow
                            ApprovalPurchaseOrderDRow("AcApprovalSupPurchaseOrderDID") = ApprovalPurchaseOrderD.AcApprovalSupPurchaseOrderDID
                            ApprovalPurchaseOrderDRow("AcApprovalSupPurchaseOrderMID") = ApprovalPurchaseOrderD.AcApprovalSupPurchaseOrderMID
                            ApprovalPurchaseOrderDRow("ItemNo") = ApprovalPurchaseOrderD.ItemNo
                            ApprovalPurchaseOrderDRow("ItemDisplaySeq") = ApprovalPurchaseOrderD.ItemDisplaySeq
                            ApprovalPurchaseOrderDRow("AcCompanyID") = ApprovalPurchaseOrderD.AcCompanyID
                            ApprovalPurchaseOrderDRow("AcStockID") = ApprovalPurchaseOrderD.AcStockID
                            ApprovalPurchaseOrderDRow("AcStockUOMID") = ApprovalPurchaseOrderD.AcStockUOMID
                            ApprovalPurchaseOrderDRow("ItemUnitPrice") = ApprovalPurchaseOrderD.ItemUnitPrice
                            ApprovalPurchaseOrderDRow("ItemQuantity") = ApprovalPurchaseOrderD.ItemQuantity
                            ApprovalPurchaseOrderDRow("ItemGrossTotal") = ApprovalPurchaseOrderD.ItemGrossTotal
                            ApprovalPurchaseOrderDRow("ItemDiscountType") = ApprovalPurchaseOrderD.ItemDiscountType
                            ApprovalPurchaseOrderDRow("ItemDiscountAmount") = ApprovalPurchaseOrderD.ItemDiscountAmount
                            ApprovalPurchaseOrderDRow("ItemTaxInput") = ApprovalPurchaseOrderD.ItemTaxInput
                            ApprovalPurchaseOrderDRow("ItemTaxAmount") = ApprovalPurchaseOrderD.ItemTaxAmount
                            ApprovalPurchaseOrderDRow("ItemTotalPrice") = ApprovalPurchaseOrderD.ItemTotalPrice
                            ApprovalPurchaseOrderDRow("ItemCurrencyRate") = ApprovalPurchaseOrderD.ItemCurrencyRate
                            ApprovalPurchaseOrderDRow("ItemLocalGrossTotal") = ApprovalPurchaseOrderD.ItemLocalGrossTotal
                            ApprovalPurchaseOrderDRow("ItemLocalDiscountAmount") = ApprovalPurchaseOrderD.ItemLocalDiscountAmount
                            ApprovalPurchaseOrderDRow("ItemLocalTaxAmount") = ApprovalPurchaseOrderD.ItemLocalTaxAmount
                            ApprovalPurchaseOrderDRow("ItemLocalTotalPrice") = ApprovalPurchaseOrderD.ItemLocalTotalPrice
                            ApprovalPurchaseOrderDRow("MatchIsActive") = ApprovalPurchaseOrderD.MatchIsActive
                            ApprovalPurchaseOrderDRow("MatchItemNo") = ApprovalPurchaseOrderD.MatchItemNo
                            ApprovalPurchaseOrderDRow("SupplierSKU") = ApprovalPurchaseOrderD.SupplierSKU
                            ' The column is written as "AclocationID". DataRow lookup by name
                            ' falls back to a case-insensitive match when there is no exact one,
                            ' so this writes the AcLocationID column.
                            ApprovalPurchaseOrderDRow("AclocationID") = ApprovalPurchaseOrderD.AcLocationID
                            ApprovalPurchaseOrderDRow("AcTaxID") = ApprovalPurchaseOrderD.AcTaxID
                            ApprovalPurchaseOrderDRow("ItemIsGSTInclusive") = ApprovalPurchaseOrderD.ItemIsGSTInclusive
                            ApprovalPurchaseOrderDRow("ItemIsCapitalGoods") = ApprovalPurchaseOrderD.ItemIsCapitalGoods
                            ApprovalPurchaseOrderDRow("ItemGSTPercent") = ApprovalPurchaseOrderD.ItemGSTPercent
                            ApprovalPurchaseOrderDRow("ItemUnitPriceInput") = ApprovalPurchaseOrderD.ItemUnitPriceInput
                            ApprovalPurchaseOrderDRow("ItemUnitPriceWithGST") = ApprovalPurchaseOrderD.ItemUnitPriceWithGST
                            ApprovalPurchaseOrderDRow("ItemGrossTotalWithGST") = ApprovalPurchaseOrderD.ItemGrossTotalWithGST
                            ApprovalPurchaseOrderDRow("ItemDiscountAmountWithGST") = ApprovalPurchaseOrderD.ItemDiscountAmountWithGST
                            ApprovalPurchaseOrderDRow("ItemTotalPriceWithGST") = ApprovalPurchaseOrderD.ItemTotalPriceWithGST
                            ApprovalPurchaseOrderDRow("ItemUnitPriceWithoutGST") = ApprovalPurchaseOrderD.ItemUnitPriceWithoutGST
                            ApprovalPurchaseOrderDRow("ItemGrossTotalWithoutGST") = ApprovalPurchaseOrderD.ItemGrossTotalWithoutGST
                            ApprovalPurchaseOrderDRow("ItemDiscountAmountWithoutGST") = ApprovalPurchaseOrderD.ItemDiscountAmountWithoutGST
                            ApprovalPurchaseOrderDRow("ItemTotalPriceWithoutGST") = ApprovalPurchaseOrderD.ItemTotalPriceWithoutGST
                            ApprovalPurchaseOrderDRow("ItemGSTAmount") = ApprovalPurchaseOrderD.ItemGSTAmount
                            ApprovalPurchaseOrderDRow("ItemLocalGSTAmount") = ApprovalPurchaseOrderD.ItemLocalGSTAmount
                            ApprovalPurchaseOrderDRow("ItemLocalGrossTotalWithGST") = ApprovalPurchaseOrderD.ItemLocalGrossTotalWithGST
                            ApprovalPurchaseOrderDRow("ItemLocalDiscountAmountWithGST") = ApprovalPurchaseOrderD.ItemLocalDiscountAmountWithGST
                            ApprovalPurchaseOrderDRow("ItemLocalTotalPriceWithGST") = ApprovalPurchaseOrderD.ItemLocalTotalPriceWithGST
                            ApprovalPurchaseOrderDRow("ItemLocalGrossTotalWithoutGST") = ApprovalPurchaseOrderD.ItemLocalGrossTotalWithoutGST
                            ApprovalPurchaseOrderDRow("ItemLocalDiscountAmountWithoutGST") = ApprovalPurchaseOrderD.ItemLocalDiscountAmountWithoutGST
                            ApprovalPurchaseOrderDRow("ItemLocalTotalPriceWithoutGST") = ApprovalPurchaseOrderD.ItemLocalTotalPriceWithoutGST
                            ApprovalPurchaseOrderDRow("AccountNoItem") = ApprovalPurchaseOrderD.AccountNoItem
                            ApprovalPurchaseOrderDRow("AccountNoGST") = ApprovalPurchaseOrderD.AccountNoGST
                            ApprovalPurchaseOrderDRow("AcAccountDepartmentID") = ApprovalPurchaseOrderD.AcAccountDepartmentID
                            ApprovalPurchaseOrderDRow("AcAccountJobID") = ApprovalPurchaseOrderD.AcAccountJobID
                            ApprovalPurchaseOrderDRow("AcTariffID") = ApprovalPurchaseOrderD.AcTariffID
                            ApprovalPurchaseOrderDRow("StockBarcode") = ApprovalPurchaseOrderD.StockBarcode
                            ApprovalPurchaseOrderDRow("ItemRemark1") = ApprovalPurchaseOrderD.ItemRemark1
                            ' Item approval status, performer and remark start empty, and the
                            ' performed date is the day the builder ran.
                            ApprovalPurchaseOrderDRow("ItemApprovalStatus") = ApprovalPurchaseOrderD.ItemApprovalStatus
                            ApprovalPurchaseOrderDRow("ItemApprovalPerformedBy") = ApprovalPurchaseOrderD.ItemApprovalPerformedBy
                            ApprovalPurchaseOrderDRow("ItemApprovalPerformedDate") = ApprovalPurchaseOrderD.ItemApprovalPerformedDate
                            ApprovalPurchaseOrderDRow("ItemApprovalRemark") = ApprovalPurchaseOrderD.ItemApprovalRemark
                            ApprovalPurchaseOrderDRow("EditDate") = ApprovalPurchaseOrderD.EditDate
                            ApprovalPurchaseOrderDRow("EditBy") = ApprovalPurchaseOrderD.EditBy
                            ApprovalPurchaseOrderDRow("CreateDate") = ApprovalPurchaseOrderD.CreateDate
                            ApprovalPurchaseOrderDRow("CreateBy") = ApprovalPurchaseOrderD.CreateBy
                            ApprovalPurchaseOrderDRow("Stamp") = ApprovalPurchaseOrderD.Stamp

                            ApprovalPurchaseOrderDTable.Rows.Add(ApprovalPurchaseOrderDRow)

                        Next
                        ' Computes the header totals from the line table and, because the flow is
                        ' 'Open', copies the header and line values into their Request columns
                        ' before anything is inserted.
                        CalculateMasterDataPOA(ApprovalPurchaseOrderMRow, ApprovalPurchaseOrderDTable)


                        ' The header joins its table only after its totals and Request columns are
                        ' filled.
                        ApprovalPurchaseOrderMTable.Rows.Add(ApprovalPurchaseOrderMRow)

                        ' Header before lines, as for purchase orders, so no line is sent if the
                        ' header insert throws.
                        SQLAdapterM.Update(ApprovalPurchaseOrderMTable)
                        SQLAdapterD.Update(ApprovalPurchaseOrderDTable)

                        ' Update AcDocumentAs Next Number here
                        UpdateNextDocumentNumber(AutoReplenishM)

                        ' Update Lock if it is not Lock
                        If IsLockBySaveProcess = True Then
                            ' Advancing the number and releasing the lock inside the department
                            ' loop matters. The next department's DoCalculatePOA reads a fresh
                            ' number and takes a new lock; otherwise it would find the lock still
                            ' held or the same number already saved.
                            DoAutoDocumentNumberUnLock(AutoReplenishM.Rows(0)("AcDocumentAsID").ToString)
                        End If

                        Dim myPOAMatchingCommand As New SymeTra("EXEC dbo.pfPostApprovalSupPurchaseOrder @DocumentNumber#s")
                        myPOAMatchingCommand.SetParameter("DocumentNumber", ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID, True)
                        ' Posts each saved approval document by its own number.
                        myPOAMatchingCommand.ExecuteNonQueryCommand(myConnection)

                        If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                            SuccessfulGenDocumentNo = "Success Generate Document No: " + ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID.ToString
                        Else
                            ' Every saved department appends its number, so one detail can add
                            ' several numbers to the message.
                            SuccessfulGenDocumentNo += ", " + ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID.ToString
                        End If
                    End If
                Catch ex As Exception
                    ' Caught per department, so one department's failure does not stop the others.
                    SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next
            IsDocumentGenerated = True
        Catch ex As Exception
            ' Catches failures outside the per-department Try, such as a missing
            ' Level2AcStockDepartmentID column in the stock rows.
            SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub
#End Region

#Region "Get Calculate Stock Price"
    ''' <summary>
    ''' Computes how many units to advise for one stock row from the master's settings. The net
    ''' position is balance + included PO + included POA − included SO − included POR; each Included
    ''' flag must be exactly 'Y', and a Type of 'Company Level' picks the company column while any
    ''' other value picks the Loc column. A net position at or above the minimum level gives 0 in
    ''' every mode.
    ''' </summary>
    Public Function CalculateAdviseQuantity(oRow As DataRow, rowMaster As DataRow) As Decimal
        ' Initialize variables
        Dim TotalPORBalance As Decimal = 0.0
        Dim TotalPOABalance As Decimal = 0.0
        Dim TotalPurchaseOrderBalance As Decimal = 0.0
        Dim TotalSalesOrderBalance As Decimal = 0.0
        Dim TotalQuantityMinimumLevel As Decimal
        Dim TotalQuantityMaximumLevel As Decimal
        Dim TotalQuantityReorderLevel As Decimal
        Dim TotalQuantityReorderDefaultValue As Decimal
        Dim TotalAdviseQuantity As Decimal
        Dim TotalBalance As Decimal

        ' Purchase Order Requisition Balance
        If rowMaster("IncludedPOR").ToString() = "Y" Then
            ' Only the exact text 'Company Level' selects the company-wide column; any other
            ' value, including an empty one, uses the location column.
            If rowMaster("PORType").ToString() = "Company Level" Then
                TotalPORBalance = Convert.ToDecimal(oRow("PORBalance"))
            Else
                TotalPORBalance = Convert.ToDecimal(oRow("LocPORBalance"))
            End If
        End If

        ' Purchase Order Approval Balance
        If rowMaster("IncludedPOA").ToString() = "Y" Then
            If rowMaster("POAType").ToString() = "Company Level" Then
                TotalPOABalance = Convert.ToDecimal(oRow("POABalance"))
            Else
                TotalPOABalance = Convert.ToDecimal(oRow("LocPOABalance"))
            End If
        End If

        ' Purchase Order Balance
        If rowMaster("IncludedPO").ToString() = "Y" Then
            If rowMaster("POType").ToString() = "Company Level" Then
                TotalPurchaseOrderBalance = Convert.ToDecimal(oRow("PurchaseOrderBalance"))
            Else
                TotalPurchaseOrderBalance = Convert.ToDecimal(oRow("LocPurchaseOrderBalance"))
            End If
        End If

        ' Sales Order Balance
        If rowMaster("IncludedSO").ToString() = "Y" Then
            If rowMaster("SOType").ToString() = "Company Level" Then
                TotalSalesOrderBalance = Convert.ToDecimal(oRow("SalesOrderBalance"))
            Else
                TotalSalesOrderBalance = Convert.ToDecimal(oRow("LocSalesOrderBalance"))
            End If
        End If

        ' Balance and quantity adjustments
        If rowMaster("ReorderType").ToString() = "By Company Stock Alert Level" Then
            ' 'By Company Stock Alert Level' reads the company balance and levels, and any other
            ' ReorderType reads the location ones. The default-value columns are spelled
            ' QuantityReoderDefaultValue and LocQuantityReoderDefaultValue, and the procedure
            ' results must use these names.
            TotalBalance = Convert.ToDecimal(oRow("CompanyBalance"))
            TotalQuantityMinimumLevel = Convert.ToDecimal(oRow("QuantityMinimumLevel"))
            TotalQuantityMaximumLevel = Convert.ToDecimal(oRow("QuantityMaximumLevel"))
            TotalQuantityReorderLevel = Convert.ToDecimal(oRow("QuantityReorderLevel"))
            TotalQuantityReorderDefaultValue = Convert.ToDecimal(oRow("QuantityReoderDefaultValue"))
        Else
            TotalBalance = Convert.ToDecimal(oRow("LocationBalance"))
            TotalQuantityMinimumLevel = Convert.ToDecimal(oRow("LocQuantityMinimumLevel"))
            TotalQuantityMaximumLevel = Convert.ToDecimal(oRow("LocQuantityMaximumLevel"))
            TotalQuantityReorderLevel = Convert.ToDecimal(oRow("LocQuantityReorderLevel"))
            TotalQuantityReorderDefaultValue = Convert.ToDecimal(oRow("LocQuantityReoderDefaultValue"))
        End If

        ' Calculate Total Balance
        Dim SumAdviseQuantity As Decimal = TotalBalance + TotalPurchaseOrderBalance + TotalPOABalance - TotalSalesOrderBalance - TotalPORBalance

        ' Adjust for Maximum Quantity if applicable
        If rowMaster("IsOrderToMaximumQuantity").ToString() = "Y" AndAlso TotalQuantityMaximumLevel > 0 Then
            ' Order-to-maximum applies only when the flag is 'Y' and the maximum is above zero;
            ' otherwise the AdviseType rules below apply. Balance 5, PO 10, SO 4 and POR 2 give a
            ' net of 9; with minimum 12 and maximum 30 the advice is 30 − 9 = 21, while a net of
            ' 12 or more gives 0.
            If SumAdviseQuantity < TotalQuantityMinimumLevel Then
                TotalAdviseQuantity = TotalQuantityMaximumLevel - SumAdviseQuantity
                ' This can only happen when the net is above the maximum while below the minimum,
                ' that is, when the maximum is set lower than the minimum.
                If TotalAdviseQuantity < 0 Then TotalAdviseQuantity = 0 ' Avoid negative advise quantity
            End If
        Else
            ' Advise quantity logic based on type
            If rowMaster("AdviseType").ToString() = "By Stock Reorder Level" Then
                If SumAdviseQuantity < TotalQuantityMinimumLevel Then
                    ' Orders up to the higher of the reorder and minimum levels. A net of 9 with
                    ' minimum 12 and reorder 20 gives 11; with reorder 10, which is below the
                    ' minimum, it gives 12 − 9 = 3.
                    TotalAdviseQuantity = If(TotalQuantityReorderLevel < TotalQuantityMinimumLevel,
                                           TotalQuantityMinimumLevel - SumAdviseQuantity,
                                           TotalQuantityReorderLevel - SumAdviseQuantity)

                    ' Ensure that the advise quantity respects the Maximum Quantity Level
                    If TotalQuantityMaximumLevel > 0 AndAlso TotalQuantityMaximumLevel < TotalAdviseQuantity Then
                        ' The maximum caps the advised quantity itself, not the resulting stock:
                        ' net 9, reorder 20 and maximum 8 turn 11 into 8. A maximum of 0 means no
                        ' cap.
                        TotalAdviseQuantity = TotalQuantityMaximumLevel
                    End If
                End If
            Else

                ' Default to reorder default quantity adjustment
                If SumAdviseQuantity < TotalQuantityMinimumLevel And TotalQuantityReorderDefaultValue > 0 Then
                    ' Finds the smallest multiple i of the default quantity for which net + i ×
                    ' default reaches the minimum; the guard above keeps the default above zero,
                    ' so the loop always ends. The advice then includes the net itself: net 3,
                    ' minimum 10 and default 4 give 7 at i = 1, 11 at i = 2, and an advice of 3 +
                    ' 8 = 11.
                    Dim i As Integer = 1
                    Do While SumAdviseQuantity + (TotalQuantityReorderDefaultValue * i) < TotalQuantityMinimumLevel
                        i += 1
                    Loop
                    TotalAdviseQuantity = SumAdviseQuantity + (TotalQuantityReorderDefaultValue * i)

                    ' Check if the advise quantity exceeds the Maximum Quantity Level
                    If TotalQuantityMaximumLevel > 0 AndAlso TotalQuantityMaximumLevel < TotalAdviseQuantity Then
                        ' With a maximum of 8, the 11 above becomes 8; a maximum of 0 leaves it at
                        ' 11.
                        TotalAdviseQuantity = TotalQuantityMaximumLevel
                    End If
                End If
            End If

        End If

        ' Return the calculated advise quantity
        Return TotalAdviseQuantity
    End Function


    ''' <summary>
    ''' Despite its name, returns the NextPossibleNumber column, which the builders use directly as
    ''' the full document number for the master's document type, company and DocumentPrefix. Reading
    ''' it does not reserve it: the builders protect it with the AcDocumentLockAs lock and a
    ''' duplicate check, and UpdateNextDocumentNumber advances the series after each save.
    ''' </summary>
    Public Function RetrieveLatestDocumentPrefix(paramAutoReplenishM As DataTable) As String
        Dim myResult As String
        Dim mySQL As String = "EXEC pfGetSystemDocumentByDocumentDID @AcDocumentDID, @AcCompanyID, @Prefix"
        Dim myTable As New DataTable

        Using myAdapter As New SqlClient.SqlDataAdapter(mySQL, Me.myConnection)
            myAdapter.SelectCommand.CommandType = CommandType.Text
            myAdapter.SelectCommand.CommandTimeout = 600

            ' PO and POR map to their own system document types, and every other DocumentType, POA
            ' included, maps to the approval type, the same mapping UpdateNextDocumentNumber uses.
            If paramAutoReplenishM.Rows(0)("DocumentType").ToString() = "PO" Then

                myAdapter.SelectCommand.Parameters.AddWithValue("AcDocumentDID", SmartDocumentType.GetSystemDocumentType(SmartDocumentType.SystemDocumentType.Supplier_PurchaseOrder))

            ElseIf paramAutoReplenishM.Rows(0)("DocumentType").ToString() = "POR" Then
                myAdapter.SelectCommand.Parameters.AddWithValue("AcDocumentDID", SmartDocumentType.GetSystemDocumentType(SmartDocumentType.SystemDocumentType.Supplier_PurchaseOrderRequisition))
            Else

                myAdapter.SelectCommand.Parameters.AddWithValue("AcDocumentDID", SmartDocumentType.GetSystemDocumentType(SmartDocumentType.SystemDocumentType.Supplier_PurchaseOrderApproval))

            End If
            myAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAutoReplenishM.Rows(0)("AcCompanyID").ToString())
            myAdapter.SelectCommand.Parameters.AddWithValue("Prefix", paramAutoReplenishM.Rows(0)("DocumentPrefix").ToString)
            myAdapter.Fill(myTable)
        End Using

        ' Rows(0) on an empty result throws IndexOutOfRangeException, which the DoCalculate
        ' builders catch, so no document is built.
        myResult = myTable.Rows(0)("NextPossibleNumber").ToString

        Return myResult
    End Function

    ''' <summary>
    ''' Advances the numbering series of the master's AcDocumentAsID through
    ''' pfSetSystemDocumentNextNumber. The DO_Create methods call it after every successful insert
    ''' and before releasing the lock, so the next RetrieveLatestDocumentPrefix returns a new
    ''' number. Fill is used only to execute the procedure, and whatever it returns is discarded.
    ''' </summary>
    Public Sub UpdateNextDocumentNumber(paramAutoReplenishM As DataTable)

        ' NONE is only a starting value; every branch below replaces it.
        Dim systemDocumentType = SmartDocumentType.SystemDocumentType.NONE
        If paramAutoReplenishM.Rows(0)("DocumentType").ToString() = "PO" Then
            systemDocumentType = SmartDocumentType.SystemDocumentType.Supplier_PurchaseOrder
        ElseIf paramAutoReplenishM.Rows(0)("DocumentType").ToString() = "POR" Then
            systemDocumentType = SmartDocumentType.SystemDocumentType.Supplier_PurchaseOrderRequisition
        Else
            systemDocumentType = SmartDocumentType.SystemDocumentType.Supplier_PurchaseOrderApproval
        End If

        Dim mySQL As String = "Exec dbo.pfSetSystemDocumentNextNumber @AcDocumentDID, @AcDocumentAsID, @AcCompanyID, @DocumentDate"
        Dim myDataTable As New DataTable
        Using myCommand As New SqlClient.SqlDataAdapter(mySQL, Me.myConnection)
            myCommand.SelectCommand.CommandType = CommandType.Text
            myCommand.SelectCommand.CommandTimeout = 600
            myCommand.SelectCommand.Parameters.AddWithValue("AcDocumentDID", SmartDocumentType.GetSystemDocumentType(systemDocumentType))
            myCommand.SelectCommand.Parameters.AddWithValue("AcDocumentAsID", paramAutoReplenishM.Rows(0)("AcDocumentAsID").ToString())
            myCommand.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAutoReplenishM.Rows(0)("AcCompanyID").ToString())
            ' The full currentDateTime, time of day included, is sent as the document date, while
            ' the documents themselves store only its date part.
            myCommand.SelectCommand.Parameters.AddWithValue("DocumentDate", currentDateTime)
            myCommand.Fill(myDataTable)
        End Using

    End Sub

    ''' <summary>
    ''' Returns ItemUnitPrice from the first row of pfGetStockLastPurchasePrice for the company,
    ''' stock and unit of measure, or 0 when the procedure returns no row. A DBNull price makes
    ''' Convert.ToDecimal throw.
    ''' </summary>
    Public Function GetStockLastPurchasePrice(strCompanyID As String, strStockID As String, strStockUOMID As String) As Decimal
        GetStockLastPurchasePrice = 0.0
        Dim myResult As Decimal = 0.0

        Dim mySQL As String = "Exec pfGetStockLastPurchasePrice @AcCompanyID, @AcStockID, @AcStockUOMID"
        Dim myDataTable As New DataTable
        Using myCommand As New SqlClient.SqlDataAdapter(mySQL, Me.myConnection)
            myCommand.SelectCommand.CommandType = CommandType.Text
            myCommand.SelectCommand.CommandTimeout = 600
            myCommand.SelectCommand.Parameters.AddWithValue("AcCompanyID", strCompanyID)
            myCommand.SelectCommand.Parameters.AddWithValue("AcStockID", strStockID)
            myCommand.SelectCommand.Parameters.AddWithValue("AcStockUOMID", strStockUOMID)
            myCommand.Fill(myDataTable)
        End Using

        If myDataTable.Rows.Count > 0 Then
            myResult = Convert.ToDecimal(myDataTable.Rows(0)("ItemUnitPrice"))
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Looks up the supplier's price for the stock and unit of measure at a location. It returns 0
    ''' when there is no row, and the builders take a 0 as the signal to fall back to the stock's
    ''' StockPrice1.
    ''' </summary>
    Public Function GetStockPurchasePriceBySupplierID(strCompanyID As String, strStockID As String, strStockUOMID As String, strLocationID As String, strSupplierID As String) As Decimal
        GetStockPurchasePriceBySupplierID = 0.0
        Dim myResult As Decimal = 0.0

        Dim mySQL As String = "exec dbo.pfGetStockPurchasePriceBySupplierID @AcCompanyID, @AcStockID, @AcStockUOMID, @AcLocationID, @AcSupplierID"
        Dim myDataTable As New DataTable
        Using myCommand As New SqlClient.SqlDataAdapter(mySQL, Me.myConnection)
            myCommand.SelectCommand.CommandType = CommandType.Text
            myCommand.SelectCommand.CommandTimeout = 600
            myCommand.SelectCommand.Parameters.AddWithValue("AcCompanyID", strCompanyID)
            myCommand.SelectCommand.Parameters.AddWithValue("AcStockID", strStockID)
            myCommand.SelectCommand.Parameters.AddWithValue("AcStockUOMID", strStockUOMID)
            myCommand.SelectCommand.Parameters.AddWithValue("AcLocationID", strLocationID)
            myCommand.SelectCommand.Parameters.AddWithValue("AcSupplierID", strSupplierID)
            myCommand.Fill(myDataTable)
        End Using

        If myDataTable.Rows.Count > 0 Then
            myResult = Convert.ToDecimal(myDataTable.Rows(0)("ItemUnitPrice"))
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Fills every computed price, discount and tax field of one purchase order line from its unit
    ''' price input, quantity, discount type, tax input, currency rate and inclusive flag. When the
    ''' header enables GST, SLT or SVT, the tax percent and type are looked up again for the line's
    ''' AcTaxID at currentDateTime; otherwise the line's tax fields are cleared first. The
    ''' parameters are ByRef, but only the line object's properties change.
    ''' </summary>
    Private Sub DoDetailRowCalculation(ByRef paramAcCompanyID As String,
                                           ByRef paramStockDetailRow As DataRow,
                                           ByRef paramMasterRow As AcSupPurchaseOrderM,
                                           ByRef paramDetailRow As AcSupPurchaseOrderD)

        ' Retrieve company system setting
        Dim companySetting As New SmartCompanySystemSetting(paramAcCompanyID, Me.myConnection)

        ' Declare and assign variables used for calculation
        Dim itemUnitPriceInput As Decimal = paramDetailRow.ItemUnitPriceInput
        ' These inputs are read before the tax refresh below; only itemGSTPercent is replaced by
        ' the refreshed percent, so the calculator works with the rate in force at
        ' currentDateTime.
        Dim itemQuantity As Decimal = paramDetailRow.ItemQuantity
        Dim itemDiscountType As String = paramDetailRow.ItemDiscountType
        Dim itemTaxInput As String = paramDetailRow.ItemTaxInput
        Dim itemCurrencyRate As Decimal = paramDetailRow.ItemCurrencyRate
        ' ItemIsGSTInclusive holds the supplier's Y/N text, and only 'Y' counts as inclusive.
        Dim itemIsGSTInclusive As Boolean = paramDetailRow.ItemIsGSTInclusive.ToString.Equals("Y")
        Dim itemGSTPercent As Decimal = paramDetailRow.ItemGSTPercent

        ' Following is to handle delay reading database and performance issue.
        ' Which is the TaxID is old changed by performer at another maching which this machine still not effective the TaxID yet.
        If paramMasterRow.IsEnableGST.ToString.Equals("Y") Or
            paramMasterRow.IsEnableSLT.ToString.Equals("Y") Or
            paramMasterRow.IsEnableSVT.ToString.Equals("Y") Then

            ' Taking the percent as of currentDateTime means a rate change dated on or before the
            ' run applies to every line built in it.
            itemGSTPercent = SmartGST.Instance(Me.myConnection).TaxPercent(paramDetailRow.AcTaxID.ToString, currentDateTime)
            paramDetailRow.ItemGSTPercent = itemGSTPercent
            paramDetailRow.TaxType = SmartGST.Instance(Me.myConnection).TaxType(paramDetailRow.AcTaxID.ToString)

        Else

            ' Prevent clear description later by GST
            paramDetailRow.AcTaxID = String.Empty
            ' With no tax regime on the header, the line's AcTaxID, percent and type are blanked
            ' before the calculator runs.
            paramDetailRow.ItemGSTPercent = Decimal.Zero
            paramDetailRow.TaxType = String.Empty

        End If

        ' Initiate the calculation
        Dim AcSupInvoiceDetailCalculator As New SmartSupInvoiceDetailCalculator(itemUnitPriceInput,
                                                                            itemQuantity,
                                                                            itemDiscountType,
                                                                            itemCurrencyRate,
                                                                            companySetting.IsEnableGst.ToString.Equals("Y") Or companySetting.IsEnableSLT.ToString.Equals("Y") Or companySetting.IsEnableSVT.ToString.Equals("Y"),
                                                                            itemIsGSTInclusive,
                                                                            itemGSTPercent,
                                                                            itemTaxInput,
                                                                            Decimal.Zero,
                                                                            True)

        ' Assign back the calculation result
        paramDetailRow.ItemUnitPrice = AcSupInvoiceDetailCalculator.ItemUnitPrice
        ' The tax-enabled argument given to the calculator comes from the company settings for
        ' paramAcCompanyID, not from the header flags tested above. Each result is copied to the
        ' line property of the same name.
        paramDetailRow.ItemGrossTotal = AcSupInvoiceDetailCalculator.ItemGrossTotal
        paramDetailRow.ItemDiscountAmount = AcSupInvoiceDetailCalculator.ItemDiscountAmount
        paramDetailRow.ItemTaxAmount = AcSupInvoiceDetailCalculator.ItemTaxAmount
        paramDetailRow.ItemTotalPrice = AcSupInvoiceDetailCalculator.ItemTotalPrice
        paramDetailRow.ItemUnitPriceWithGST = AcSupInvoiceDetailCalculator.ItemUnitPriceWithGST
        paramDetailRow.ItemGrossTotalWithGST = AcSupInvoiceDetailCalculator.ItemGrossTotalWithGST
        paramDetailRow.ItemDiscountAmountWithGST = AcSupInvoiceDetailCalculator.ItemDiscountAmountWithGST
        paramDetailRow.ItemTotalPriceWithGST = AcSupInvoiceDetailCalculator.ItemTotalPriceWithGST
        paramDetailRow.ItemUnitPriceWithoutGST = AcSupInvoiceDetailCalculator.ItemUnitPriceWithoutGST
        paramDetailRow.ItemGrossTotalWithoutGST = AcSupInvoiceDetailCalculator.ItemGrossTotalWithoutGST
        paramDetailRow.ItemDiscountAmountWithoutGST = AcSupInvoiceDetailCalculator.ItemDiscountAmountWithoutGST
        paramDetailRow.ItemTotalPriceWithoutGST = AcSupInvoiceDetailCalculator.ItemTotalPriceWithoutGST
        paramDetailRow.ItemLocalGrossTotalWithGST = AcSupInvoiceDetailCalculator.ItemLocalGrossTotalWithGST
        paramDetailRow.ItemLocalDiscountAmountWithGST = AcSupInvoiceDetailCalculator.ItemLocalDiscountAmountWithGST
        paramDetailRow.ItemLocalTotalPriceWithGST = AcSupInvoiceDetailCalculator.ItemLocalTotalPriceWithGST
        paramDetailRow.ItemLocalGrossTotalWithoutGST = AcSupInvoiceDetailCalculator.ItemLocalGrossTotalWithoutGST
        paramDetailRow.ItemLocalDiscountAmountWithoutGST = AcSupInvoiceDetailCalculator.ItemLocalDiscountAmountWithoutGST
        paramDetailRow.ItemLocalTotalPriceWithoutGST = AcSupInvoiceDetailCalculator.ItemLocalTotalPriceWithoutGST
        paramDetailRow.ItemLocalGrossTotal = AcSupInvoiceDetailCalculator.ItemLocalGrossTotal
        paramDetailRow.ItemLocalDiscountAmount = AcSupInvoiceDetailCalculator.ItemLocalDiscountAmount
        paramDetailRow.ItemLocalTaxAmount = AcSupInvoiceDetailCalculator.ItemLocalTaxAmount
        paramDetailRow.ItemLocalTotalPrice = AcSupInvoiceDetailCalculator.ItemLocalTotalPrice
        paramDetailRow.ItemGSTAmount = AcSupInvoiceDetailCalculator.ItemGSTAmount
        paramDetailRow.ItemLocalGSTAmount = AcSupInvoiceDetailCalculator.ItemLocalGSTAmount

    End Sub
    ''' <summary>
    ''' Applies the same steps as DoDetailRowCalculation to an approval line and its header: refresh
    ''' or clear the tax fields, run SmartSupInvoiceDetailCalculator, then copy every result back
    ''' onto the line.
    ''' </summary>
    Private Sub DoPOADetailRowCalculation(ByRef paramAcCompanyID As String,
                                           ByRef paramStockDetailRow As DataRow,
                                           ByRef paramMasterRow As AcApprovalSupPurchaseOrderM,
                                           ByRef paramDetailRow As AcApprovalSupPurchaseOrderD)

        ' Retrieve company system setting
        Dim companySetting As New SmartCompanySystemSetting(paramAcCompanyID, Me.myConnection)

        ' Declare and assign variables used for calculation
        Dim itemUnitPriceInput As Decimal = paramDetailRow.ItemUnitPriceInput
        Dim itemQuantity As Decimal = paramDetailRow.ItemQuantity
        Dim itemDiscountType As String = paramDetailRow.ItemDiscountType
        Dim itemTaxInput As String = paramDetailRow.ItemTaxInput
        Dim itemCurrencyRate As Decimal = paramDetailRow.ItemCurrencyRate
        Dim itemIsGSTInclusive As Boolean = paramDetailRow.ItemIsGSTInclusive.ToString.Equals("Y")
        ' The stored percent is kept only when the header has no tax regime; otherwise it is
        ' replaced below.
        Dim itemGSTPercent As Decimal = paramDetailRow.ItemGSTPercent

        ' Following is to handle delay reading database and performance issue.
        ' Which is the TaxID is old changed by performer at another maching which this machine still not effective the TaxID yet.
        If paramMasterRow.IsEnableGST.ToString.Equals("Y") Or
            paramMasterRow.IsEnableSLT.ToString.Equals("Y") Or
            paramMasterRow.IsEnableSVT.ToString.Equals("Y") Then

            ' The tax percent is looked up as of currentDateTime for the line's tax ID, and the
            ' tax type for the same ID.
            itemGSTPercent = SmartGST.Instance(Me.myConnection).TaxPercent(paramDetailRow.AcTaxID.ToString, currentDateTime)
            paramDetailRow.ItemGSTPercent = itemGSTPercent
            paramDetailRow.TaxType = SmartGST.Instance(Me.myConnection).TaxType(paramDetailRow.AcTaxID.ToString)

        Else

            ' Prevent clear description later by GST
            paramDetailRow.AcTaxID = String.Empty
            paramDetailRow.ItemGSTPercent = Decimal.Zero
            paramDetailRow.TaxType = String.Empty

        End If

        ' Initiate the calculation
        Dim AcSupInvoiceDetailCalculator As New SmartSupInvoiceDetailCalculator(itemUnitPriceInput,
                                                                            itemQuantity,
                                                                            itemDiscountType,
                                                                            itemCurrencyRate,
                                                                            companySetting.IsEnableGst.ToString.Equals("Y") Or companySetting.IsEnableSLT.ToString.Equals("Y") Or companySetting.IsEnableSVT.ToString.Equals("Y"),
                                                                            itemIsGSTInclusive,
                                                                            itemGSTPercent,
                                                                            itemTaxInput,
                                                                            Decimal.Zero,
                                                                            True)

        ' Assign back the calculation result
        paramDetailRow.ItemUnitPrice = AcSupInvoiceDetailCalculator.ItemUnitPrice
        ' Results are copied property by property, the same set as for purchase order lines.
        paramDetailRow.ItemGrossTotal = AcSupInvoiceDetailCalculator.ItemGrossTotal
        paramDetailRow.ItemDiscountAmount = AcSupInvoiceDetailCalculator.ItemDiscountAmount
        paramDetailRow.ItemTaxAmount = AcSupInvoiceDetailCalculator.ItemTaxAmount
        paramDetailRow.ItemTotalPrice = AcSupInvoiceDetailCalculator.ItemTotalPrice
        paramDetailRow.ItemUnitPriceWithGST = AcSupInvoiceDetailCalculator.ItemUnitPriceWithGST
        paramDetailRow.ItemGrossTotalWithGST = AcSupInvoiceDetailCalculator.ItemGrossTotalWithGST
        paramDetailRow.ItemDiscountAmountWithGST = AcSupInvoiceDetailCalculator.ItemDiscountAmountWithGST
        paramDetailRow.ItemTotalPriceWithGST = AcSupInvoiceDetailCalculator.ItemTotalPriceWithGST
        paramDetailRow.ItemUnitPriceWithoutGST = AcSupInvoiceDetailCalculator.ItemUnitPriceWithoutGST
        paramDetailRow.ItemGrossTotalWithoutGST = AcSupInvoiceDetailCalculator.ItemGrossTotalWithoutGST
        paramDetailRow.ItemDiscountAmountWithoutGST = AcSupInvoiceDetailCalculator.ItemDiscountAmountWithoutGST
        paramDetailRow.ItemTotalPriceWithoutGST = AcSupInvoiceDetailCalculator.ItemTotalPriceWithoutGST
        paramDetailRow.ItemLocalGrossTotalWithGST = AcSupInvoiceDetailCalculator.ItemLocalGrossTotalWithGST
        paramDetailRow.ItemLocalDiscountAmountWithGST = AcSupInvoiceDetailCalculator.ItemLocalDiscountAmountWithGST
        paramDetailRow.ItemLocalTotalPriceWithGST = AcSupInvoiceDetailCalculator.ItemLocalTotalPriceWithGST
        paramDetailRow.ItemLocalGrossTotalWithoutGST = AcSupInvoiceDetailCalculator.ItemLocalGrossTotalWithoutGST
        paramDetailRow.ItemLocalDiscountAmountWithoutGST = AcSupInvoiceDetailCalculator.ItemLocalDiscountAmountWithoutGST
        paramDetailRow.ItemLocalTotalPriceWithoutGST = AcSupInvoiceDetailCalculator.ItemLocalTotalPriceWithoutGST
        paramDetailRow.ItemLocalGrossTotal = AcSupInvoiceDetailCalculator.ItemLocalGrossTotal
        paramDetailRow.ItemLocalDiscountAmount = AcSupInvoiceDetailCalculator.ItemLocalDiscountAmount
        paramDetailRow.ItemLocalTaxAmount = AcSupInvoiceDetailCalculator.ItemLocalTaxAmount
        paramDetailRow.ItemLocalTotalPrice = AcSupInvoiceDetailCalculator.ItemLocalTotalPrice
        paramDetailRow.ItemGSTAmount = AcSupInvoiceDetailCalculator.ItemGSTAmount
        paramDetailRow.ItemLocalGSTAmount = AcSupInvoiceDetailCalculator.ItemLocalGSTAmount

    End Sub

    ''' <summary>
    ''' Returns the supplier's SKU for the stock and unit of measure from
    ''' pfGetSupplierSKUWithRemark, and sets paramSupplierSKURemark from the same row. With no row,
    ''' both come back empty. The builders keep only the SKU.
    ''' </summary>
    Public Function GetSupplierSKUWithRemark(paramAcCompanyID As String, paramAcSupplierID As String, paramAcStockID As String, paramAcStockUOMID As String, ByRef paramSupplierSKURemark As String) As String
        Dim strResult As String = String.Empty
        paramSupplierSKURemark = String.Empty
        Dim myCommand As New SymeTra("EXEC dbo.pfGetSupplierSKUWithRemark @AcSupplierID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s")
        myCommand.SetParameter("AcCompanyID", paramAcCompanyID, True)
        myCommand.SetParameter("AcStockID", paramAcStockID, True)
        myCommand.SetParameter("AcStockUOMID", paramAcStockUOMID, True)
        myCommand.SetParameter("AcSupplierID", paramAcSupplierID, True)
        Dim myTable As DataTable = myCommand.ExecuteDataTable(Me.myConnection)

        If myTable.Rows.Count > 0 Then
            strResult = myTable.Rows(0)("SupplierSKU").ToString
            paramSupplierSKURemark = myTable.Rows(0)("Remark").ToString
        End If

        Return strResult
    End Function
#End Region

#Region "Number Locking Handling"

    ' [Purpose] Check is current auto number locked
    Public Function DoAutoDocumentNumberCheckIsLock(ByVal paramAcDocumentAsID As String) As Boolean
        ' Returns True when any AcDocumentLockAs row exists for the series, whoever created it.
        ' The builders give up instead of waiting when it is True, and the detail is then tried
        ' again on a later run.
        DoAutoDocumentNumberCheckIsLock = False
        Dim mySQL As String = "SELECT TOP 1 CreateBy, CreateDate FROM AcDocumentLockAs WHERE AcDocumentAsID = @AcDocumentAsID#s ORDER BY CreateDate DESC"
        Dim myCommand As New SymeTra(mySQL)
        myCommand.SetParameter("AcDocumentAsID", paramAcDocumentAsID, True)
        Dim myTable As DataTable = myCommand.ExecuteDataTable(Me.myConnection)
        If myTable.Rows.Count > 0 Then
            DoAutoDocumentNumberCheckIsLock = True
        Else
            DoAutoDocumentNumberCheckIsLock = False
        End If
    End Function

    ' [Purpose] Perform auto number locking for mutiuser counter saving.
    Public Function DoAutoDocumentNumberLock(ByVal paramAcDocumentAsID As String, Optional ByVal paramAcDocumentLockAsID As String = "X") As Boolean
        ' Asks pfGenLockForAcDocumentLockAs to create a lock row for the series under the given
        ' token, with creator "PROCESS MANAGER". The result is inverted: no returned rows means
        ' the lock was taken (True), any returned row means it was refused. An exception also
        ' gives False and a fixed message in SyncErrorLog; without a token argument the token is
        ' "X".
        DoAutoDocumentNumberLock = False
        Try
            Dim myCommand As New SymeTra("exec pfGenLockForAcDocumentLockAs @AcDocumentAsID#s, @CreateBy#s, @AcDocumentLockAsID#s")
            myCommand.SetParameter("AcDocumentAsID", paramAcDocumentAsID, True)
            myCommand.SetParameter("CreateBy", "PROCESS MANAGER", True)
            myCommand.SetParameter("AcDocumentLockAsID", paramAcDocumentLockAsID, True)
            Dim myTable As DataTable = myCommand.ExecuteDataTable(Me.myConnection)
            If myTable.Rows.Count > 0 Then
                DoAutoDocumentNumberLock = False
            Else
                DoAutoDocumentNumberLock = True
            End If
        Catch ex As Exception
            DoAutoDocumentNumberLock = False

            ' [Exception] Unable to perform auto number locking.
            SyncErrorLog.Append("Unable to perform lock Auto Document Number. Please try again.")
        End Try
    End Function

    ' [Purpose] Perform auto number unlocking to continue the next auto number request.
    Public Function DoAutoDocumentNumberUnLock(ByVal paramAcDocumentAsID As String) As Boolean
        ' Deletes every lock row of the series, not just one token, and returns True once the
        ' delete has run. A failure returns False and appends a fixed message; the DO_Create
        ' methods do not check the result and carry on.
        DoAutoDocumentNumberUnLock = False
        Try
            Dim myCommand As New SymeTra("DELETE AcDocumentLockAs WHERE AcDocumentAsID = @AcDocumentAsID#s")
            myCommand.SetParameter("AcDocumentAsID", paramAcDocumentAsID, True)
            myCommand.ExecuteNonQueryCommand(Me.myConnection)
            DoAutoDocumentNumberUnLock = True
        Catch ex As Exception
            DoAutoDocumentNumberUnLock = False
            SyncErrorLog.Append("Unable to perform unlock Auto Document Number. Please try again.")
        End Try
    End Function

    ' [Purpose] Check is the auto number token found.
    Public Function IsAutoNumberLockTokenFound(ByVal paramAcDocumentLockAsID As String) As Boolean
        ' Confirms that the row carrying this token exists. Because the token is a fresh GUID per
        ' attempt, this tells the caller that the lock it asked for is its own.
        Dim myCommand As New SymeTra("SELECT a.* FROM AcDocumentLockAs a WHERE a.AcDocumentLockAsID = @AcDocumentLockAsID#s")
        myCommand.SetParameter("AcDocumentLockAsID", paramAcDocumentLockAsID, True)
        Dim myTable As DataTable = myCommand.ExecuteDataTable(Me.myConnection)
        Return (myTable.Rows.Count > 0)
    End Function

    ' [Purpose] Check is the supplier purchase order document number exists
    Public Function IsDocumentNumberExists_SupplierPurchaseOrder(ByVal paramDocumentNumber As String) As Boolean
        ' A returned row means the number is already used by a saved purchase order.
        Dim myCommand As New SymeTra("exec pfAcSupPurchaseOrderMDuplicateCheck @DocumentNumber#s")
        myCommand.SetParameter("DocumentNumber", paramDocumentNumber, True)
        Return (myCommand.ExecuteDataTable(Me.myConnection).Rows.Count > 0)
    End Function

    ' [Purpose] Check is the supplier purchase order requisition document number exists
    Public Function IsDocumentNumberExists_SupplierPurchaseOrderReq(ByVal paramDocumentNumber As String) As Boolean
        ' A returned row means the number is already used by a saved requisition.
        Dim myCommand As New SymeTra("exec pfAcSupPurchaseOrderReqMDuplicateCheck @DocumentNumber#s")
        myCommand.SetParameter("DocumentNumber", paramDocumentNumber, True)
        Return (myCommand.ExecuteDataTable(Me.myConnection).Rows.Count > 0)
    End Function

    ' [Purpose] Check is the approval supplier purchase order document number exists
    Public Function IsDocumentNumberExists_ApprovalSupplierPurchaseOrderReq(ByVal paramDocumentNumber As String) As Boolean
        ' A returned row means the number is already used by a saved approval purchase order,
        ' despite the Req in this method's name.
        Dim myCommand As New SymeTra("exec pfAcApprovalSupPurchaseOrderMDuplicateCheck @DocumentNumber#s")
        myCommand.SetParameter("DocumentNumber", paramDocumentNumber, True)
        Return (myCommand.ExecuteDataTable(Me.myConnection).Rows.Count > 0)
    End Function

    ' [Purpose] Update next auto number from the auto number token.
    Public Sub DoUpdateNextAutoNumberByLock(ByVal paramAcDocumentLockAsID As String, ByVal paramDocumentDate As DateTime)
        ' Used when the reserved number turns out to be taken: the procedure advances the series
        ' identified through the lock token as of the document date, so the next attempt reads the
        ' following number.
        Dim myCommand As New SymeTra("Exec pfAcDocumentAsUpdateNextNumberByLock @AcDocumentLockAsID#s, @DocumentDate#d")
        myCommand.SetParameter("AcDocumentLockAsID", paramAcDocumentLockAsID, True)
        myCommand.SetParameter("DocumentDate", paramDocumentDate)
        myCommand.ExecuteNonQueryCommand(Me.myConnection)
    End Sub

    ' [Purpose] Delete the auto number locking for next auto number request.
    Public Sub DoDeleteAutoNumberLockToken(ByVal paramAcDocumentLockAsID As String)
        ' Removes only the row with this token, unlike DoAutoDocumentNumberUnLock, which clears
        ' the whole series.
        Dim myCommand As New SymeTra("DELETE AcDocumentLockAs WHERE AcDocumentLockAsID = @AcDocumentLockAsID#s")
        myCommand.SetParameter("AcDocumentLockAsID", paramAcDocumentLockAsID, True)
        myCommand.ExecuteNonQueryCommand(Me.myConnection)
    End Sub

#End Region

#Region "Get Simple Data"

    ' [Purpose] Perform get user system setting
    Public Function GetUserSystemSetting(ByVal paramUserID As String)
        Dim mySQL As String = "Select * From AcUserSystemSetting WHERE AcUserID=@UserID#s"
        Dim myCommand As New SymeTra(mySQL)
        myCommand.SetParameter("UserID", paramUserID, True)
        Return myCommand.ExecuteDataTable(Me.myConnection)
    End Function

    ' [Purpose] Perform get user default location
    Public Function GetUserDefaultLocation(ByVal paramUserID As String)
        Dim mySQL As String = "Select * From Acvw_AcUserDefaultLocation WHERE AcUserID=@UserID#s"
        Dim myCommand As New SymeTra(mySQL)
        myCommand.SetParameter("UserID", paramUserID, True)
        Return myCommand.ExecuteDataTable(Me.myConnection)
    End Function

    ' [Purpose] Perform get location detail
    Public Function GetLocationDetail(ByVal paramAcLocationID As String)
        ' Declared without a return type, so it returns Object and callers cast the result, as the
        ' builders do with CType before reading the location row.
        Dim mySQL As String = "SELECT * FROM AcLocation WHERE AcLocationID = @AcLocationID#s"
        Dim myCommand As New SymeTra(mySQL)
        myCommand.SetParameter("AcLocationID", paramAcLocationID, True)
        Return myCommand.ExecuteDataTable(Me.myConnection)
    End Function
#End Region

#Region "Do Calculate Section"

#Region "Shared Paramater"

    ''' <summary>
    ''' Builds a purchase order header and lines in memory for the given stock rows and reserves the
    ''' document number; nothing is written to the order tables here. Each row with a non-negative
    ''' AdviseQuantity becomes a numbered line, priced from the supplier price or StockPrice1 and
    ''' run through DoDetailRowCalculation. It returns True with the objects in the ByRef parameters
    ''' and the series lock still held, or False on a busy lock, an existing number or an exception,
    ''' whose text goes to paramError.
    ''' </summary>
    Public Function DoCalculatePO(paramAutoReplenishSetupM As DataTable, paramAutoReplenishSetupD As DataRow, paramStockList As DataTable, ByRef paramAcSupPurchaseOrderM As AcSupPurchaseOrderM, ByRef paramAcSupPurchaseOrderD As List(Of AcSupPurchaseOrderD), paramCompanySetting As SmartCompanySystemSetting, ByRef paramError As String) As Boolean
        Dim isSuccess As Boolean = False
        Try
            Dim currentDate As DateTime = Now
            Dim TotalStockPrice As Decimal = 0.0
            Dim isIncludeGST As Boolean = True

            ' Retrieve the latest prefix
            Dim PrefixedDocumentNo = RetrieveLatestDocumentPrefix(paramAutoReplenishSetupM)
            If IsNothing(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString()) Then
                Return False
            End If

            ' Get values from DataTable 
            Dim documentNo As String = PrefixedDocumentNo.ToString
            ' Holds the detail's AcLocationID despite its name, and becomes the location of the
            ' header and of every line. A DBNull location makes the implicit conversion to String
            ' throw, which is caught below.
            Dim documentLocationDesc As String = paramAutoReplenishSetupD("AcLocationID")

            Dim supplierID As String = paramAutoReplenishSetupM.Rows(0)("AcSupplierID").ToString
            Dim companyID As String = paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString

            ' Declare new Purchase Order Entity
            Dim PurchaseOrderM As New AcSupPurchaseOrderM
            Dim PurchaseOrderDList As New List(Of AcSupPurchaseOrderD)

            ' Create Purchase Order footer items
            Dim theSupNew As New AcSupplier(supplierID, Me.myConnection)
            ' The supplier's currency picks the AcCurrency row that supplies CurrencyRate. An
            ' unknown currency leaves the table empty, and Rows(0) below throws into the Catch.
            Dim mySQL As String = "SELECT * FROM AcCurrency WHERE AcCurrencyID = @AcCurrencyID"
            Dim myCurrencyDT As New DataTable

            ' Retrieve currency rate for Ac Currency ID
            Using myDataAdapter = New SqlDataAdapter(mySQL, Me.myConnection)
                myDataAdapter.SelectCommand.CommandType = CommandType.Text
                myDataAdapter.SelectCommand.CommandTimeout = 600
                myDataAdapter.SelectCommand.Parameters.AddWithValue("@AcCurrencyID", theSupNew.AcCurrencyID)
                myDataAdapter.Fill(myCurrencyDT)
            End Using

            ' Foo items - Purchase Order 
            PurchaseOrderM.AcSupPurchaseOrderMID = documentNo
            PurchaseOrderM.AcSupplierID = supplierID
            PurchaseOrderM.AcLocationID = documentLocationDesc
            ' Document and delivery dates are the date part of currentDateTime, so a run at any
            ' hour stamps the same day.
            PurchaseOrderM.DocumentDate = Me.currentDateTime.Date
            PurchaseOrderM.AcTermID = theSupNew.AcTermID
            PurchaseOrderM.AcCompanyID = companyID
            PurchaseOrderM.DeliveryDate = Me.currentDateTime.Date
            PurchaseOrderM.IsConsignmentINStockOnly = "N"
            PurchaseOrderM.IsCancel = "N"
            PurchaseOrderM.SSTExemptionCertNumber = String.Empty
            PurchaseOrderM.AcCurrencyID = theSupNew.AcCurrencyID
            PurchaseOrderM.CurrencyRate = CDec(myCurrencyDT.Rows(0)("CurrencyRate"))
            PurchaseOrderM.AcPurchaseGroupMID = "SYSTEM"

            ''Purchase Order (Account Info)
            If paramCompanySetting.IsSLTEffective(currentDateTime) Then
                ' SLT and SVT are decided independently from the company settings at
                ' currentDateTime. When either is on, GST is forced off, so a header never has GST
                ' together with SLT or SVT.
                PurchaseOrderM.IsEnableSLT = "Y"
            Else
                PurchaseOrderM.IsEnableSLT = "N"
            End If

            If paramCompanySetting.IsSVTEffective(currentDateTime) Then
                PurchaseOrderM.IsEnableSVT = "Y"
            Else
                PurchaseOrderM.IsEnableSVT = "N"
            End If

            If PurchaseOrderM.IsEnableSLT = "Y" Or PurchaseOrderM.IsEnableSVT = "Y" Then
                PurchaseOrderM.IsEnableGST = "N"
            Else
                If paramCompanySetting.IsGSTEffective(currentDateTime) Then
                    PurchaseOrderM.IsEnableGST = "Y"
                Else
                    PurchaseOrderM.IsEnableGST = "N"
                End If
            End If

            ' [Purpose] Perform retrieve location detail
            Dim myLocationTable As DataTable = CType(Me.GetLocationDetail(PurchaseOrderM.AcLocationID), DataTable)
            ' A location without an AcLocation row leaves the ship-to fields unset, and the order
            ' is still built.
            If Not myLocationTable Is Nothing AndAlso myLocationTable.Rows.Count > 0 Then
                Dim myLocationRow As DataRow = myLocationTable.Rows(0)

                ' [Purpose] Perform shipping address
                PurchaseOrderM.ShipToAddress1 = myLocationRow("Address1").ToString
                PurchaseOrderM.ShipToAddress2 = myLocationRow("Address2").ToString
                PurchaseOrderM.ShipToAddress3 = myLocationRow("Address3").ToString
                PurchaseOrderM.ShipToAddress4 = myLocationRow("Address4").ToString
                PurchaseOrderM.ShipToPhone1 = myLocationRow("Phone1").ToString
                PurchaseOrderM.ShipToPhone2 = myLocationRow("Phone2").ToString
                PurchaseOrderM.ShipToFax = myLocationRow("Fax").ToString
                PurchaseOrderM.ShipToContact1 = myLocationRow("Contact1").ToString
                PurchaseOrderM.ShipToContact2 = myLocationRow("Contact2").ToString
                PurchaseOrderM.ShipToAttention = myLocationRow("Attention").ToString
            End If
            ' Company defaults fill the header's department, job and the trade-creditor,
            ' purchase-discount and purchase-tax account numbers.
            With paramCompanySetting
                PurchaseOrderM.AcAccountDepartmentID = .AcAccountDepartmentID
                PurchaseOrderM.AcAccountDepartmentDesc = .AcAccountDepartmentDesc
                PurchaseOrderM.AcAccountJobID = .AcAccountJobID
                PurchaseOrderM.AccountNoTrade = .AccountNoTradeCreditorControl
                PurchaseOrderM.AccountNoDiscount = .AccountNoPurchaseDiscount
                PurchaseOrderM.AccountNoTax = .AccountNoPurchaseTax
            End With


            ' IX counts only the lines actually created, so item numbers have no gaps: if rows 1,
            ' 3 and 4 of the list are kept, they become items 1, 2 and 3.
            Dim IX As Integer = 0 ' Declare loop
            For Each rowStockInfo As DataRow In paramStockList.Rows

                ' AdviseQuantity was computed in ProcessAutoReplenish; rows below zero are left
                ' out of the order.
                If rowStockInfo("AdviseQuantity") >= 0 Then

                    IX = IX + 1

                    ' Assign header items - Purchase Order
                    Dim PurchaseOrderD As New AcSupPurchaseOrderD
                    ' Each line gets a new GUID as its ID and the header's number as its parent
                    ' key.
                    PurchaseOrderD.AcSupPurchaseOrderDID = System.Guid.NewGuid().ToString
                    PurchaseOrderD.AcSupPurchaseOrderMID = PrefixedDocumentNo
                    PurchaseOrderD.ItemNo = IX
                    PurchaseOrderD.ItemDisplaySeq = IX
                    PurchaseOrderD.AcCompanyID = paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString
                    PurchaseOrderD.AcStockID = rowStockInfo("AcStockID")
                    PurchaseOrderD.AcStockUOMID = rowStockInfo("AcStockUOMID")
                    PurchaseOrderD.StockBarcode = rowStockInfo("StockBarcode")
                    ' The advise quantity becomes the ordered quantity unchanged.
                    PurchaseOrderD.ItemQuantity = rowStockInfo("AdviseQuantity")

                    ' [Purpose] Store the location as document location desc(from master)
                    PurchaseOrderD.AcLocationID = documentLocationDesc

                    'Set Purchase Price
                    PurchaseOrderD.ItemUnitPriceInput = GetStockLastPurchasePrice(paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString(), PurchaseOrderD.AcStockID.ToString, PurchaseOrderD.AcStockUOMID.ToString)
                    PurchaseOrderD.ItemRemark1 = rowStockInfo("StockDescription1")
                    PurchaseOrderD.ItemDiscountType = String.Empty

                    PurchaseOrderD.MatchIsActive = "N"
                    PurchaseOrderD.MatchItemNo = 0

                    ' Reads the company stock record for tax IDs, StockPrice1, tariff and posting
                    ' account. Rows(0) of this result is read below, so a stock and unit of
                    ' measure missing from Acvw_AcStockCompany throws, and DoCalculatePO returns
                    ' False for the whole order.
                    Dim getStockSQL As String = "SELECT a.* FROM Acvw_AcStockCompany a WHERE a.AcCompanyID=@AcCompanyID AND a.AcStockID=@AcStockID AND a.AcStockUOMID=@AcStockUOMID"
                    Dim stockDataTable As New DataTable

                    ' Retrieve stock master
                    Using myStockDataAdapter = New SqlDataAdapter(getStockSQL, Me.myConnection)
                        myStockDataAdapter.SelectCommand.CommandType = CommandType.Text
                        myStockDataAdapter.SelectCommand.CommandTimeout = 600
                        myStockDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString())
                        myStockDataAdapter.SelectCommand.Parameters.AddWithValue("AcStockID", rowStockInfo("AcStockID"))
                        myStockDataAdapter.SelectCommand.Parameters.AddWithValue("AcStockUOMID", rowStockInfo("AcStockUOMID"))
                        myStockDataAdapter.Fill(stockDataTable)
                    End Using

                    ' Ac Account Department ID 
                    PurchaseOrderD.AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID

                    ' Ac Account Job ID 
                    PurchaseOrderD.AcAccountJobID = paramCompanySetting.AcAccountJobID

                    ' isIncludeGST turns False when GST is on and the supplier has a tax ID, or
                    ' when SLT or SVT is on and the supplier has an SST tax ID; And binds tighter
                    ' than Or here. The condition depends only on the header and the supplier, so
                    ' it has the same result for every line.
                    If (PurchaseOrderM.IsEnableGST.ToString.Equals("Y") And theSupNew.HasTaxID = True) Or
                                 (PurchaseOrderM.IsEnableSLT.ToString.Equals("Y") Or PurchaseOrderM.IsEnableSVT.ToString.Equals("Y")) And theSupNew.HasTaxIDSST = True Then
                        isIncludeGST = False
                    End If

                    TotalStockPrice = 0.0

                    ' [Purpose] Perform Check Stock Special Price
                    TotalStockPrice = GetStockPurchasePriceBySupplierID(paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString(), rowStockInfo("AcStockID").ToString, rowStockInfo("AcStockUOMID").ToString, PurchaseOrderM.AcLocationID.ToString, supplierID)

                    ' A non-zero supplier price wins. Otherwise StockPrice1 is assigned as text
                    ' and converted implicitly to the Decimal property.
                    If TotalStockPrice <> 0.0 Then
                        PurchaseOrderD.ItemUnitPriceInput = TotalStockPrice
                    Else
                        PurchaseOrderD.ItemUnitPriceInput = stockDataTable.Rows(0)("StockPrice1").ToString
                    End If

                    ' Include TAX only not MISC and STOCKID is not empty
                    If isIncludeGST = True AndAlso rowStockInfo("AcStockID").ToString <> String.Empty Then
                        ' Tax IDs are set only when isIncludeGST is True and the stock ID is not
                        ' empty. Under SLT or SVT the SST purchase tax ID is used unless it is
                        ' 'EP-NA'; otherwise the GST purchase tax ID is used.
                        If PurchaseOrderM.IsEnableSLT.ToString = "Y" Or PurchaseOrderM.IsEnableSVT.ToString = "Y" Then
                            If stockDataTable.Rows(0)("AcTaxIDPurchaseSST").ToString <> "EP-NA" Then
                                PurchaseOrderD.AcTaxID = stockDataTable.Rows(0)("AcTaxIDPurchaseSST").ToString
                            End If
                        Else
                            PurchaseOrderD.AcTaxID = stockDataTable.Rows(0)("AcTaxIDPurchase").ToString
                        End If
                    End If

                    ' Whenever AcTaxID is not Nothing, the tax account is picked by regime: SLT
                    ' first, then SVT, then GST.
                    If (PurchaseOrderD.AcTaxID IsNot Nothing) Then
                        If (PurchaseOrderM.IsEnableSLT = "Y") Then
                            PurchaseOrderD.AccountNoGST = paramCompanySetting.AccountNoSLTOutputControl
                        ElseIf (PurchaseOrderM.IsEnableSVT = "Y") Then
                            PurchaseOrderD.AccountNoGST = paramCompanySetting.AccountNoSVTOutputControl
                        Else
                            PurchaseOrderD.AccountNoGST = paramCompanySetting.AccountNoGSTOutputControl
                        End If
                    End If

                    ' Get Tariff ID
                    PurchaseOrderD.AcTariffID = stockDataTable.Rows(0)("AcTariffID").ToString

                    'Get Account No Item
                    PurchaseOrderD.AccountNoItem = paramCompanySetting.AccountNoPurchase
                    ' A stock with a GL posting setup replaces the company purchase account with
                    ' its own AccountNoPurchase.
                    If stockDataTable.Rows(0)("AcStockGLPostingID").ToString() <> String.Empty Then
                        PurchaseOrderD.AccountNoItem = stockDataTable.Rows(0)("AccountNoPurchase").ToString()
                    End If

                    ' The line currency rate is fixed at 1.0, while the header holds the
                    ' supplier's currency rate.
                    PurchaseOrderD.ItemCurrencyRate = 1.0
                    ' The supplier's PurchasePriceIsGSTInclusiveYN decides whether the unit price
                    ' is treated as tax-inclusive in the line calculation.
                    PurchaseOrderD.ItemIsGSTInclusive = theSupNew.PurchasePriceIsGSTInclusiveYN


                    ' Do calculation on each row detail
                    ' GST calculation inside
                    DoDetailRowCalculation(paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString(), stockDataTable.Rows(0), PurchaseOrderM, PurchaseOrderD)

                    ' The SKU lookup runs only for suppliers flagged as having a SKU list, which
                    ' saves one procedure call per line for the others.
                    If theSupNew.IsSupplierSKUListExists = True Then
                        Dim thisSupplierSKU As String = String.Empty
                        Dim thisSupplierSKURemark As String = String.Empty
                        thisSupplierSKU = GetSupplierSKUWithRemark(PurchaseOrderM.AcCompanyID.ToString, PurchaseOrderM.AcSupplierID.ToString, stockDataTable.Rows(0)("AcStockID").ToString, stockDataTable.Rows(0)("AcStockUOMID").ToString, thisSupplierSKURemark)
                        PurchaseOrderD.SupplierSKU = thisSupplierSKU
                    Else
                        PurchaseOrderD.SupplierSKU = String.Empty
                    End If 'End If (Check Is Current Performer isSupplierSKUListExists)

                    PurchaseOrderD.EditDate = currentDateTime
                    PurchaseOrderD.EditBy = "PROCESS MANAGER"
                    PurchaseOrderD.CreateDate = currentDateTime
                    PurchaseOrderD.CreateBy = "PROCESS MANAGER"
                    PurchaseOrderD.Stamp = 0

                    PurchaseOrderDList.Add(PurchaseOrderD)

                End If

            Next

            ' Assign header items - Purchase Order
            PurchaseOrderM.EditDate = currentDateTime
            PurchaseOrderM.EditBy = "PROCESS MANAGER"
            PurchaseOrderM.CreateDate = currentDateTime
            PurchaseOrderM.CreateBy = "PROCESS MANAGER"
            PurchaseOrderM.Stamp = 0

            ' Saving Document Number
            ' Loop until we can assign a valid and available next document number..
            Dim canAccept = False
            ' Every path through the body either sets canAccept or returns, so the body runs at
            ' most once. A busy or refused lock ends the attempt, and the detail stays due for the
            ' next run.
            While Not canAccept
                ' A fresh GUID per attempt identifies this caller's lock row, so
                ' IsAutoNumberLockTokenFound can tell its own lock from another process's.
                Dim AutoNumberLockToken As String = System.Guid.NewGuid().ToString
                ' [Purpose] Perform auto number locking to avoid same number issue.
                If Not Me.DoAutoDocumentNumberCheckIsLock(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString) Then

                    If Me.DoAutoDocumentNumberLock(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString, AutoNumberLockToken) Then

                        If Me.IsAutoNumberLockTokenFound(AutoNumberLockToken) Then

                            ' [Purpose] Set control is Auto Number Lock By Transfer module
                            IsLockBySaveProcess = True

                            ' The number read before the loop is checked against saved orders only
                            ' while the lock is held, so another process that follows the same
                            ' lock steps cannot save it in between.
                            If Me.IsDocumentNumberExists_SupplierPurchaseOrder(PurchaseOrderM.AcSupPurchaseOrderMID.ToString) Then
                                ' [Purpose] Perform renew Lock And get Next Document Number without save
                                Me.DoUpdateNextAutoNumberByLock(AutoNumberLockToken, PurchaseOrderM.DocumentDate.Value)

                                ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                                Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                                ' [Exception] Document Number Exists
                                SyncErrorLog.Append("Document Number Exists " + PurchaseOrderM.AcSupPurchaseOrderMID)
                                ' When the number is already taken, the series is advanced through
                                ' the token and the token removed before giving up, so the next
                                ' run reads the following number instead of failing on the same
                                ' one.
                                Return False
                            Else
                                ' [Purpose] Assign successfully in auto number locking. Able to break the looping.
                                canAccept = True
                            End If


                        Else
                            ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                            Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                            ' [Exception] Current Auto Number was Lock
                            SyncErrorLog.Append("Current Auto Number was Lock")

                            Return False
                        End If

                    Else
                        ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                        Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                        SyncErrorLog.Append("Current Auto Number was Lock")
                        Return False
                    End If
                Else
                    ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                    Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                    SyncErrorLog.Append("Current Auto Number was Lock")
                    Return False
                End If
            End While

            ' On success the lock remains held; DO_Create_PO releases it after the insert and the
            ' number update.
            paramAcSupPurchaseOrderM = PurchaseOrderM
            paramAcSupPurchaseOrderD = PurchaseOrderDList

            isSuccess = True

        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Builds a requisition header and lines in memory and reserves the document number with the
    ''' same lock steps as DoCalculatePO. A requisition carries the setup's AcSupPORequestorID,
    ''' location and dates, and no supplier, prices or tax. Exception text goes straight to
    ''' SyncErrorLog, and paramError is left as the caller passed it.
    ''' </summary>
    Public Function DoCalculatePOR(paramAutoReplenishSetupM As DataTable, paramAutoReplenishSetupD As DataRow, paramStockList As DataTable, ByRef paramAcSupPurchaseOrderReqM As AcSupPurchaseOrderReqM, ByRef paramAcSupPurchaseOrderReqD As List(Of AcSupPurchaseOrderReqD), paramCompanySetting As SmartCompanySystemSetting, ByRef paramError As String) As Boolean
        Dim isSuccess As Boolean = False
        Try
            Dim currentDate As DateTime = Now

            ' Retrieve the latest prefix
            Dim PrefixedDocumentNo = RetrieveLatestDocumentPrefix(paramAutoReplenishSetupM)
            If IsNothing(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString()) Then
                Return False
            End If

            ' Get values from DataTable 
            Dim documentNo As String = PrefixedDocumentNo.ToString
            Dim documentLocationDesc As String = paramAutoReplenishSetupD("AcLocationID")
            Dim companyID As String = paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString
            ' The requestor comes from the setup master's AcSupPORequestorID column; a DBNull
            ' becomes an empty string through ToString.
            Dim AcSupPORequestorID As String = paramAutoReplenishSetupM.Rows(0)("AcSupPORequestorID").ToString

            ' Declare new Purchase Order Entity
            Dim PurchaseOrderReqM As New AcSupPurchaseOrderReqM
            Dim PurchaseOrderReqDList As New List(Of AcSupPurchaseOrderReqD)

            ' Foo items - Purchase Order 
            PurchaseOrderReqM.AcSupPurchaseOrderReqMID = documentNo
            PurchaseOrderReqM.AcSupPORequestorID = AcSupPORequestorID
            PurchaseOrderReqM.AcLocationID = documentLocationDesc
            PurchaseOrderReqM.DocumentDate = Me.currentDateTime.Date
            PurchaseOrderReqM.DeliveryDate = Me.currentDateTime.Date
            PurchaseOrderReqM.IsCancel = "N"

            Dim IX As Integer = 0 ' Declare loop
            For Each rowStockInfo As DataRow In paramStockList.Rows

                ' Rows below zero are left out, and IX numbers only the lines that are kept.
                If rowStockInfo("AdviseQuantity") >= 0 Then

                    IX = IX + 1

                    ' Assign header items - Purchase Order
                    Dim PurchaseOrderReqD As New AcSupPurchaseOrderReqD
                    PurchaseOrderReqD.AcSupPurchaseOrderReqDID = System.Guid.NewGuid().ToString
                    PurchaseOrderReqD.AcSupPurchaseOrderReqMID = PrefixedDocumentNo
                    PurchaseOrderReqD.ItemNo = IX
                    PurchaseOrderReqD.ItemDisplaySeq = IX
                    PurchaseOrderReqD.AcCompanyID = paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString
                    PurchaseOrderReqD.AcStockID = rowStockInfo("AcStockID")
                    PurchaseOrderReqD.AcStockUOMID = rowStockInfo("AcStockUOMID")
                    PurchaseOrderReqD.StockBarcode = rowStockInfo("StockBarcode")
                    ' The advise quantity becomes the requested quantity unchanged.
                    PurchaseOrderReqD.ItemQuantity = rowStockInfo("AdviseQuantity")

                    PurchaseOrderReqD.ItemRemark1 = rowStockInfo("StockDescription1")

                    PurchaseOrderReqD.EditDate = currentDateTime
                    PurchaseOrderReqD.EditBy = "PROCESS MANAGER"
                    PurchaseOrderReqD.CreateDate = currentDateTime
                    PurchaseOrderReqD.CreateBy = "PROCESS MANAGER"
                    PurchaseOrderReqD.Stamp = 0

                    PurchaseOrderReqDList.Add(PurchaseOrderReqD)

                End If

            Next

            ' Assign header items - Purchase Order
            PurchaseOrderReqM.EditDate = currentDateTime
            PurchaseOrderReqM.EditBy = "PROCESS MANAGER"
            PurchaseOrderReqM.CreateDate = currentDateTime
            PurchaseOrderReqM.CreateBy = "PROCESS MANAGER"
            PurchaseOrderReqM.Stamp = 0

            ' Saving Document Number
            ' Loop until we can assign a valid and available next document number..
            Dim canAccept = False
            ' The lock steps match DoCalculatePO; here the refusal and duplicate branches leave
            ' the loop with Exit While instead of Return.
            While Not canAccept
                Dim AutoNumberLockToken As String = System.Guid.NewGuid().ToString
                ' [Purpose] Perform auto number locking to avoid same number issue.
                If Not Me.DoAutoDocumentNumberCheckIsLock(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString) Then

                    If Me.DoAutoDocumentNumberLock(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString, AutoNumberLockToken) Then

                        If Me.IsAutoNumberLockTokenFound(AutoNumberLockToken) Then

                            ' [Purpose] Set control is Auto Number Lock By Transfer module
                            IsLockBySaveProcess = True

                            If Me.IsDocumentNumberExists_SupplierPurchaseOrderReq(PurchaseOrderReqM.AcSupPurchaseOrderReqMID.ToString) Then
                                ' [Purpose] Perform renew Lock And get Next Document Number without save
                                Me.DoUpdateNextAutoNumberByLock(AutoNumberLockToken, PurchaseOrderReqM.DocumentDate.Value)

                                ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                                Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                                ' [Exception] Document Number Exists
                                SyncErrorLog.Append("Document Number Exists " + PurchaseOrderReqM.AcSupPurchaseOrderReqMID)
                                Exit While
                            Else
                                ' [Purpose] Assign successfully in auto number locking. Able to break the looping.
                                canAccept = True
                            End If


                        Else
                            ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                            Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                            ' [Exception] Currect Auto Number was Lock
                            SyncErrorLog.Append("Currect Auto Number was Lock")
                            Exit While

                        End If

                    Else
                        ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                        Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                        SyncErrorLog.Append("Currect Auto Number was Lock")
                        Exit While
                    End If
                Else
                    ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                    Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                    SyncErrorLog.Append("Currect Auto Number was Lock")
                    Exit While

                End If
            End While

            ' Hands the built header and lines back through the ByRef parameters for DO_Create_POR
            ' to insert.
            paramAcSupPurchaseOrderReqM = PurchaseOrderReqM
            paramAcSupPurchaseOrderReqD = PurchaseOrderReqDList

            isSuccess = True
        Catch ex As Exception
            SyncErrorLog.Append(ex.Message)
            isSuccess = False
        End Try
        Return isSuccess
    End Function
    ''' <summary>
    ''' Builds an approval purchase order for one Level2 stock department, using the header, pricing
    ''' and tax steps of DoCalculatePO and the same number lock. The header also gets approval
    ''' defaults: flow 'Open', tier 1, auto approval off, Request totals zeroed until
    ''' CalculateMasterDataPOA copies them, and AcStockDepartmentID set to paramlevel2ID, which is
    ''' 'NA_LEVEL2' when no department is passed.
    ''' </summary>
    Public Function DoCalculatePOA(paramAutoReplenishSetupM As DataTable, paramAutoReplenishSetupD As DataRow, paramStockList As DataTable, ByRef paramAcApprovalSupPurchaseOrderM As AcApprovalSupPurchaseOrderM, ByRef paramAcApprovalSupPurchaseOrderD As List(Of AcApprovalSupPurchaseOrderD), paramCompanySetting As SmartCompanySystemSetting, ByRef paramError As String, Optional paramlevel2ID As String = "NA_LEVEL2") As Boolean
        Dim isSuccess As Boolean = False
        Try
            Dim currentDate As DateTime = Now
            Dim TotalStockPrice As Decimal = 0.0
            Dim isIncludeGST As Boolean = True

            ' Retrieve the latest prefix
            Dim PrefixedDocumentNo = RetrieveLatestDocumentPrefix(paramAutoReplenishSetupM)
            If IsNothing(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString()) Then
                Return False
            End If

            ' Get values from DataTable 
            Dim documentNo As String = PrefixedDocumentNo.ToString
            Dim documentLocationDesc As String = paramAutoReplenishSetupD("AcLocationID")

            Dim supplierID As String = paramAutoReplenishSetupM.Rows(0)("AcSupplierID").ToString
            Dim companyID As String = paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString

            ' Declare new Purchase Order Entity
            Dim ApprovalPurchaseOrderM As New AcApprovalSupPurchaseOrderM
            Dim ApprovalPurchaseOrderDList As New List(Of AcApprovalSupPurchaseOrderD)

            ' Create Purchase Order footer items
            Dim theSupNew As New AcSupplier(supplierID, Me.myConnection)
            Dim mySQL As String = "SELECT * FROM AcCurrency WHERE AcCurrencyID = @AcCurrencyID"
            Dim myCurrencyDT As New DataTable

            ' Retrieve currency rate for Ac Currency ID
            Using myDataAdapter = New SqlDataAdapter(mySQL, Me.myConnection)
                myDataAdapter.SelectCommand.CommandType = CommandType.Text
                myDataAdapter.SelectCommand.CommandTimeout = 600
                ' The supplier's currency selects the AcCurrency row whose CurrencyRate is read
                ' below; an empty result throws into the Catch.
                myDataAdapter.SelectCommand.Parameters.AddWithValue("@AcCurrencyID", theSupNew.AcCurrencyID)
                myDataAdapter.Fill(myCurrencyDT)
            End Using

            ' Foo items - Purchase Order 
            ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID = documentNo
            ApprovalPurchaseOrderM.AcSupplierID = supplierID
            ApprovalPurchaseOrderM.AcLocationID = documentLocationDesc
            ApprovalPurchaseOrderM.DocumentDate = Me.currentDateTime.Date
            ApprovalPurchaseOrderM.AcTermID = theSupNew.AcTermID
            ApprovalPurchaseOrderM.AcCompanyID = companyID
            ApprovalPurchaseOrderM.DeliveryDate = Me.currentDateTime.Date
            ApprovalPurchaseOrderM.IsConsignmentINStockOnly = "N"
            ApprovalPurchaseOrderM.IsCancel = "N"
            ApprovalPurchaseOrderM.SSTExemptionCertNumber = String.Empty
            ApprovalPurchaseOrderM.AcCurrencyID = theSupNew.AcCurrencyID
            ApprovalPurchaseOrderM.CurrencyRate = CDec(myCurrencyDT.Rows(0)("CurrencyRate"))
            ApprovalPurchaseOrderM.AcPurchaseGroupMID = "SYSTEM"

            ''Purchase Order (Account Info)


            If paramCompanySetting.IsSLTEffective(currentDateTime) Then
                ' SLT and SVT come from the company settings at currentDateTime; either one forces
                ' GST off below.
                ApprovalPurchaseOrderM.IsEnableSLT = "Y"
            Else
                ApprovalPurchaseOrderM.IsEnableSLT = "N"
            End If

            If paramCompanySetting.IsSVTEffective(currentDateTime) Then
                ApprovalPurchaseOrderM.IsEnableSVT = "Y"
            Else
                ApprovalPurchaseOrderM.IsEnableSVT = "N"
            End If


            ' GST condition
            If ApprovalPurchaseOrderM.IsEnableSLT = "Y" Or ApprovalPurchaseOrderM.IsEnableSVT = "Y" Then
                ApprovalPurchaseOrderM.IsEnableGST = "N"
            Else
                If paramCompanySetting.IsGSTEffective(currentDateTime) Then
                    ApprovalPurchaseOrderM.IsEnableGST = "Y"

                Else
                    ApprovalPurchaseOrderM.IsEnableGST = "N"

                End If
            End If

            ' [Purpose] Perform retrieve location detail
            Dim myLocationTable As DataTable = CType(Me.GetLocationDetail(ApprovalPurchaseOrderM.AcLocationID), DataTable)
            ' Without an AcLocation row the ship-to fields stay unset, and the document is still
            ' built.
            If Not myLocationTable Is Nothing AndAlso myLocationTable.Rows.Count > 0 Then
                Dim myLocationRow As DataRow = myLocationTable.Rows(0)

                ' [Purpose] Perform shipping address
                ApprovalPurchaseOrderM.ShipToAddress1 = myLocationRow("Address1").ToString
                ApprovalPurchaseOrderM.ShipToAddress2 = myLocationRow("Address2").ToString
                ApprovalPurchaseOrderM.ShipToAddress3 = myLocationRow("Address3").ToString
                ApprovalPurchaseOrderM.ShipToAddress4 = myLocationRow("Address4").ToString
                ApprovalPurchaseOrderM.ShipToPhone1 = myLocationRow("Phone1").ToString
                ApprovalPurchaseOrderM.ShipToPhone2 = myLocationRow("Phone2").ToString
                ApprovalPurchaseOrderM.ShipToFax = myLocationRow("Fax").ToString
                ApprovalPurchaseOrderM.ShipToContact1 = myLocationRow("Contact1").ToString
                ApprovalPurchaseOrderM.ShipToContact2 = myLocationRow("Contact2").ToString
                ApprovalPurchaseOrderM.ShipToAttention = myLocationRow("Attention").ToString
            End If
            ' Inside this With block only the account fields and the stock-department flag read
            ' the company settings; the rest are constant approval defaults for the header.
            With paramCompanySetting
                ApprovalPurchaseOrderM.AcAccountDepartmentID = .AcAccountDepartmentID
                ApprovalPurchaseOrderM.AcAccountDepartmentDesc = .AcAccountDepartmentDesc
                ApprovalPurchaseOrderM.AcAccountJobID = .AcAccountJobID
                ApprovalPurchaseOrderM.AccountNoTrade = .AccountNoTradeCreditorControl
                ApprovalPurchaseOrderM.AccountNoDiscount = .AccountNoPurchaseDiscount
                ApprovalPurchaseOrderM.AccountNoTax = .AccountNoPurchaseTax

                ' Document Request Items
                ApprovalPurchaseOrderM.RequestDocumentItemGrossTotal = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemDiscountTotal = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemTaxTotal = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemTotalPrice = 0.0
                ApprovalPurchaseOrderM.RequestDocumentDiscountType = String.Empty
                ApprovalPurchaseOrderM.RequestDocumentDiscountAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentNetAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentCentBalance = 0.0
                ApprovalPurchaseOrderM.RequestDocumentFinalAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemTaxTotal = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemTotalPrice = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalDiscountAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalNetAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalCentBalance = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalFinalAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemGrossTotalWithGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemGrossTotalWithoutGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemDiscountAmountWithGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemDiscountAmountWithoutGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemTotalPriceWithGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemTotalPriceWithoutGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemGSTAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentItemLocalGSTAmount = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemGrossTotal = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemGrossTotalWithGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemGrossTotalWithoutGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemDiscountTotalWithGST = 0.0
                ApprovalPurchaseOrderM.RequestDocumentLocalItemDiscountTotalWithoutGST = 0.0
                ApprovalPurchaseOrderM.DocumentApprovalStatus = String.Empty
                ApprovalPurchaseOrderM.DocumentApprovalPerformedBy = String.Empty
                ApprovalPurchaseOrderM.DocumentApprovalRemark = String.Empty

                ' Document Approval
                ApprovalPurchaseOrderM.AcApprovalDocumentFlowID = "Open"


                ' [Purpose] Store Success Supplier Setting Parameter
                ApprovalPurchaseOrderM.IsEnableStockControlByStockDepartment = IIf(paramCompanySetting.IsEnableStockControlByStockDepartment = True, "Y", "N")
                ApprovalPurchaseOrderM.AcStockDepartmentID = paramlevel2ID
                ' The approval tier and auto-approval values are fixed defaults: tier 1 with a
                ' zero amount range and zero user counts, auto approval 'N' with action
                ' 'Rejected', and a Monday 00:00:00 cut-off.
                ApprovalPurchaseOrderM.ApprovalTier = 1
                ApprovalPurchaseOrderM.ApprovalTierAmountFrom = 0
                ApprovalPurchaseOrderM.ApprovalTierAmountTo = 0
                ApprovalPurchaseOrderM.ApprovalUserCountRequired = 0
                ApprovalPurchaseOrderM.ApprovalUserCountCurrent = 0
                ApprovalPurchaseOrderM.IsEnableAutoApproval = "N"
                ApprovalPurchaseOrderM.AutoApprovalAction = "Rejected"
                ApprovalPurchaseOrderM.AutoApprovalCutOffGracePeriodInHour = 0
                ApprovalPurchaseOrderM.AutoApprovalCutOffDayID = 1
                ApprovalPurchaseOrderM.AutoApprovalCutOffHourID = 0
                ApprovalPurchaseOrderM.AutoApprovalCutOffDayOfWeek = "Monday"
                ApprovalPurchaseOrderM.AutoApprovalCutOffTimeID = "00:00:00"

                ' Set Initial Document Approval Request Date
                ApprovalPurchaseOrderM.ApprovalRequestDate = Now
            End With


            Dim IX As Integer = 0 ' Declare loop
            For Each rowStockInfo As DataRow In paramStockList.Rows

                ' Rows below zero are left out, and IX numbers only the lines that are kept.
                If rowStockInfo("AdviseQuantity") >= 0 Then

                    IX = IX + 1

                    ' Assign header items - Purchase Order
                    Dim ApprovalPurchaseOrderD As New AcApprovalSupPurchaseOrderD
                    ApprovalPurchaseOrderD.AcApprovalSupPurchaseOrderDID = System.Guid.NewGuid().ToString
                    ApprovalPurchaseOrderD.AcApprovalSupPurchaseOrderMID = PrefixedDocumentNo
                    ApprovalPurchaseOrderD.ItemNo = IX
                    ApprovalPurchaseOrderD.ItemDisplaySeq = IX
                    ApprovalPurchaseOrderD.AcCompanyID = paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString
                    ApprovalPurchaseOrderD.AcStockID = rowStockInfo("AcStockID")
                    ApprovalPurchaseOrderD.AcStockUOMID = rowStockInfo("AcStockUOMID")
                    ApprovalPurchaseOrderD.StockBarcode = rowStockInfo("StockBarcode")
                    ApprovalPurchaseOrderD.ItemQuantity = rowStockInfo("AdviseQuantity")

                    ' [Purpose] Store the location as document location desc(from master)
                    ApprovalPurchaseOrderD.AcLocationID = documentLocationDesc

                    'Set Purchase Price
                    ApprovalPurchaseOrderD.ItemUnitPriceInput = GetStockLastPurchasePrice(paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString(), ApprovalPurchaseOrderD.AcStockID.ToString, ApprovalPurchaseOrderD.AcStockUOMID.ToString)
                    ApprovalPurchaseOrderD.ItemRemark1 = rowStockInfo("StockDescription1")

                    ApprovalPurchaseOrderD.ItemDiscountType = String.Empty
                    ApprovalPurchaseOrderD.ItemApprovalStatus = String.Empty
                    ApprovalPurchaseOrderD.ItemApprovalPerformedBy = String.Empty
                    ' Unlike the other dates, the item approval-performed date uses the machine's
                    ' current day, not currentDateTime.
                    ApprovalPurchaseOrderD.ItemApprovalPerformedDate = Date.Today


                    ApprovalPurchaseOrderD.MatchIsActive = "N"
                    ApprovalPurchaseOrderD.MatchItemNo = 0

                    Dim getStockSQL As String = "SELECT a.* FROM Acvw_AcStockCompany a WHERE a.AcCompanyID=@AcCompanyID AND a.AcStockID=@AcStockID AND a.AcStockUOMID=@AcStockUOMID"
                    Dim stockDataTable As New DataTable

                    ' Retrieve stock master
                    Using myStockDataAdapter = New SqlDataAdapter(getStockSQL, Me.myConnection)
                        myStockDataAdapter.SelectCommand.CommandType = CommandType.Text
                        myStockDataAdapter.SelectCommand.CommandTimeout = 600
                        myStockDataAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString())
                        myStockDataAdapter.SelectCommand.Parameters.AddWithValue("AcStockID", rowStockInfo("AcStockID"))
                        myStockDataAdapter.SelectCommand.Parameters.AddWithValue("AcStockUOMID", rowStockInfo("AcStockUOMID"))
                        ' Rows(0) of this stock record is read below, so a stock missing from
                        ' Acvw_AcStockCompany makes the whole approval document fail.
                        myStockDataAdapter.Fill(stockDataTable)
                    End Using

                    ' Ac Account Department ID 
                    ApprovalPurchaseOrderD.AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID

                    ' Ac Account Job ID 
                    ApprovalPurchaseOrderD.AcAccountJobID = paramCompanySetting.AcAccountJobID

                    ' Same condition as in DoCalculatePO: it depends only on the header and the
                    ' supplier, so every line gets the same result.
                    If (ApprovalPurchaseOrderM.IsEnableGST.ToString.Equals("Y") And theSupNew.HasTaxID = True) Or
                                 (ApprovalPurchaseOrderM.IsEnableSLT.ToString.Equals("Y") Or ApprovalPurchaseOrderM.IsEnableSVT.ToString.Equals("Y")) And theSupNew.HasTaxIDSST = True Then
                        isIncludeGST = False
                    End If

                    TotalStockPrice = 0.0
                    TotalStockPrice = GetStockPurchasePriceBySupplierID(paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString(), rowStockInfo("AcStockID").ToString, rowStockInfo("AcStockUOMID").ToString, ApprovalPurchaseOrderM.AcLocationID.ToString, supplierID)

                    ' A non-zero supplier price wins; otherwise the StockPrice1 text is converted
                    ' implicitly.
                    If TotalStockPrice <> 0.0 Then
                        ApprovalPurchaseOrderD.ItemUnitPriceInput = TotalStockPrice
                    Else
                        ApprovalPurchaseOrderD.ItemUnitPriceInput = stockDataTable.Rows(0)("StockPrice1").ToString
                    End If

                    ' Include TAX only not MISC and STOCKID is not empty
                    If isIncludeGST = True AndAlso rowStockInfo("AcStockID").ToString <> String.Empty Then
                        ' Under SLT or SVT the SST purchase tax ID is used unless it is 'EP-NA';
                        ' otherwise the GST purchase tax ID is used.
                        If ApprovalPurchaseOrderM.IsEnableSLT.ToString = "Y" Or ApprovalPurchaseOrderM.IsEnableSVT.ToString = "Y" Then
                            If stockDataTable.Rows(0)("AcTaxIDPurchaseSST").ToString <> "EP-NA" Then
                                ApprovalPurchaseOrderD.AcTaxID = stockDataTable.Rows(0)("AcTaxIDPurchaseSST").ToString
                            End If
                        Else
                            ApprovalPurchaseOrderD.AcTaxID = stockDataTable.Rows(0)("AcTaxIDPurchase").ToString
                        End If
                    End If

                    ' The tax account follows the header regime, SLT first, then SVT, then GST.
                    If (ApprovalPurchaseOrderD.AcTaxID IsNot Nothing) Then
                        If (ApprovalPurchaseOrderM.IsEnableSLT = "Y") Then
                            ApprovalPurchaseOrderD.AccountNoGST = paramCompanySetting.AccountNoSLTOutputControl
                        ElseIf (ApprovalPurchaseOrderM.IsEnableSVT = "Y") Then
                            ApprovalPurchaseOrderD.AccountNoGST = paramCompanySetting.AccountNoSVTOutputControl
                        Else
                            ApprovalPurchaseOrderD.AccountNoGST = paramCompanySetting.AccountNoGSTOutputControl
                        End If
                    End If

                    ' Get Tariff ID
                    ApprovalPurchaseOrderD.AcTariffID = stockDataTable.Rows(0)("AcTariffID").ToString

                    'Get Account No Item
                    ApprovalPurchaseOrderD.AccountNoItem = paramCompanySetting.AccountNoPurchase
                    ' A GL posting setup on the stock replaces the company purchase account.
                    If stockDataTable.Rows(0)("AcStockGLPostingID").ToString() <> String.Empty Then
                        ApprovalPurchaseOrderD.AccountNoItem = stockDataTable.Rows(0)("AccountNoPurchase").ToString()
                    End If

                    ApprovalPurchaseOrderD.ItemCurrencyRate = 1.0
                    ApprovalPurchaseOrderD.ItemIsGSTInclusive = theSupNew.PurchasePriceIsGSTInclusiveYN


                    ' Do calculation on each row detail
                    ' GST calculation inside
                    DoPOADetailRowCalculation(paramAutoReplenishSetupM.Rows(0)("AcCompanyID").ToString(), stockDataTable.Rows(0), ApprovalPurchaseOrderM, ApprovalPurchaseOrderD)

                    ' The SKU lookup runs only for suppliers with a SKU list.
                    If theSupNew.IsSupplierSKUListExists = True Then
                        Dim thisSupplierSKU As String = String.Empty
                        Dim thisSupplierSKURemark As String = String.Empty
                        thisSupplierSKU = GetSupplierSKUWithRemark(ApprovalPurchaseOrderM.AcCompanyID.ToString, ApprovalPurchaseOrderM.AcSupplierID.ToString, stockDataTable.Rows(0)("AcStockID").ToString, stockDataTable.Rows(0)("AcStockUOMID").ToString, thisSupplierSKURemark)
                        ApprovalPurchaseOrderD.SupplierSKU = thisSupplierSKU
                    Else
                        ApprovalPurchaseOrderD.SupplierSKU = String.Empty
                    End If 'End If (Check Is Current Performer isSupplierSKUListExists)

                    ApprovalPurchaseOrderD.EditDate = currentDateTime
                    ApprovalPurchaseOrderD.EditBy = "PROCESS MANAGER"
                    ApprovalPurchaseOrderD.CreateDate = currentDateTime
                    ApprovalPurchaseOrderD.CreateBy = "PROCESS MANAGER"
                    ApprovalPurchaseOrderD.Stamp = 0

                    ApprovalPurchaseOrderDList.Add(ApprovalPurchaseOrderD)

                End If

            Next

            ' Assign header items - Purchase Order
            ApprovalPurchaseOrderM.EditDate = currentDateTime
            ApprovalPurchaseOrderM.EditBy = "PROCESS MANAGER"
            ApprovalPurchaseOrderM.CreateDate = currentDateTime
            ApprovalPurchaseOrderM.CreateBy = "PROCESS MANAGER"
            ApprovalPurchaseOrderM.Stamp = 0

            ' Saving Document Number
            ' Loop until we can assign a valid and available next document number..
            Dim canAccept = False
            While Not canAccept
                Dim AutoNumberLockToken As String = System.Guid.NewGuid().ToString
                ' [Purpose] Perform auto number locking to avoid same number issue.
                If Not Me.DoAutoDocumentNumberCheckIsLock(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString) Then

                    If Me.DoAutoDocumentNumberLock(paramAutoReplenishSetupM.Rows(0)("AcDocumentAsID").ToString, AutoNumberLockToken) Then

                        If Me.IsAutoNumberLockTokenFound(AutoNumberLockToken) Then

                            ' [Purpose] Set control is Auto Number Lock By Transfer module
                            IsLockBySaveProcess = True

                            ' The duplicate check is made against saved approval documents while
                            ' the lock is held.
                            If Me.IsDocumentNumberExists_ApprovalSupplierPurchaseOrderReq(ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID.ToString) Then
                                ' [Purpose] Perform renew Lock And get Next Document Number without save
                                Me.DoUpdateNextAutoNumberByLock(AutoNumberLockToken, ApprovalPurchaseOrderM.DocumentDate.Value)

                                ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                                Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                                ' [Exception] Document Number Exists
                                SyncErrorLog.Append("Document Number Exists " + ApprovalPurchaseOrderM.AcApprovalSupPurchaseOrderMID)
                                ' The series is advanced and the token removed before returning,
                                ' so the next run reads a fresh number.
                                Return False
                            Else
                                ' [Purpose] Assign successfully in auto number locking. Able to break the looping.
                                canAccept = True
                            End If


                        Else
                            ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                            Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                            ' [Exception] Current Auto Number was Lock
                            SyncErrorLog.Append("Current Auto Number was Lock")
                            Return False
                        End If
                    Else
                        ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                        Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                        SyncErrorLog.Append("Current Auto Number was Lock")
                        Return False
                    End If
                Else
                    ' [Purpose] Perform auto number unlocking to continue the next auto number request.
                    Me.DoDeleteAutoNumberLockToken(AutoNumberLockToken)

                    SyncErrorLog.Append("Current Auto Number was Lock")
                    Return False
                End If
            End While

            ' On success the lock remains held for DO_Create_POA to release after its insert and
            ' number update.
            paramAcApprovalSupPurchaseOrderM = ApprovalPurchaseOrderM
            paramAcApprovalSupPurchaseOrderD = ApprovalPurchaseOrderDList

            isSuccess = True

        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try
        Return isSuccess
    End Function

    ' [Purpose] Do master row calculation based on detail items.
    Private Sub CalculateMasterData(ByVal oRowHeader As DataRow,
                                    ByVal dtAcSupPurchaseOrderD As DataTable)
        ' Derives every header total of a purchase order from its line table through
        ' SmartSupInvoiceMasterCalculator, using the header's discount type, currency rate and
        ' whether any tax regime is on, and writes the totals back between BeginEdit and EndEdit.
        ' It must run after all lines are in the table and before the header is inserted.
        Dim paramDocumentDiscountType As String = oRowHeader("DocumentDiscountType").ToString
        ' CurrencyRate must already be set on the header row; a DBNull makes Convert.ToDecimal
        ' throw.
        Dim paramCurrencyRate As Decimal = Convert.ToDecimal(oRowHeader("CurrencyRate"))
        oRowHeader.BeginEdit()

        Dim MasterCalculator As SmartSupInvoiceMasterCalculator = _
        New SmartSupInvoiceMasterCalculator(dtAcSupPurchaseOrderD,
                                            paramDocumentDiscountType,
                                            paramCurrencyRate,
                                            oRowHeader("IsEnableGST").ToString.Equals("Y") Or oRowHeader("IsEnableSLT").ToString.Equals("Y") Or oRowHeader("IsEnableSVT").ToString.Equals("Y"),
                                            False,
                                            Decimal.Zero,
                                            Decimal.Zero,
                                            True, True,
                                            Nothing, Nothing,
                                            SmartDocumentType.SystemDocumentType.NONE)

        ' The calculator's results replace, column by column, the placeholder totals copied from
        ' the model in DO_Create_PO.
        oRowHeader("DocumentItemGrossTotal") = MasterCalculator.DocumentItemGrossTotal
        oRowHeader("DocumentItemDiscountTotal") = MasterCalculator.DocumentItemDiscountTotal
        oRowHeader("DocumentItemTaxTotal") = MasterCalculator.DocumentItemTaxTotal
        oRowHeader("DocumentItemTotalPrice") = MasterCalculator.DocumentItemTotalPrice
        oRowHeader("DocumentDiscountType") = MasterCalculator.DocumentDiscountType
        oRowHeader("DocumentDiscountAmount") = MasterCalculator.DocumentDiscountAmount
        oRowHeader("DocumentNetAmount") = MasterCalculator.DocumentNetAmount
        oRowHeader("DocumentCentBalance") = MasterCalculator.DocumentCentBalance
        oRowHeader("DocumentFinalAmount") = MasterCalculator.DocumentFinalAmount
        oRowHeader("DocumentLocalItemTaxTotal") = MasterCalculator.DocumentLocalItemTaxTotal
        oRowHeader("DocumentLocalItemTotalPrice") = MasterCalculator.DocumentLocalItemTotalPrice
        oRowHeader("DocumentLocalDiscountAmount") = MasterCalculator.DocumentLocalDiscountAmount
        oRowHeader("DocumentLocalNetAmount") = MasterCalculator.DocumentLocalNetAmount
        oRowHeader("DocumentLocalCentBalance") = MasterCalculator.DocumentLocalCentBalance
        oRowHeader("DocumentLocalFinalAmount") = MasterCalculator.DocumentLocalFinalAmount

        oRowHeader("DocumentItemGrossTotalWithGST") = MasterCalculator.DocumentItemGrossTotalWithGST
        oRowHeader("DocumentItemGrossTotalWithoutGST") = MasterCalculator.DocumentItemGrossTotalWithoutGST
        oRowHeader("DocumentItemDiscountAmountWithGST") = MasterCalculator.DocumentItemDiscountAmountWithGST
        oRowHeader("DocumentItemDiscountAmountWithoutGST") = MasterCalculator.DocumentItemDiscountAmountWithoutGST
        oRowHeader("DocumentItemTotalPriceWithGST") = MasterCalculator.DocumentItemTotalPriceWithGST
        oRowHeader("DocumentItemTotalPriceWithoutGST") = MasterCalculator.DocumentItemTotalPriceWithoutGST
        oRowHeader("DocumentItemGSTAmount") = MasterCalculator.DocumentItemGSTAmount
        oRowHeader("DocumentItemLocalGSTAmount") = MasterCalculator.DocumentItemLocalGSTAmount
        oRowHeader("DocumentLocalItemGrossTotal") = MasterCalculator.DocumentLocalItemGrossTotal
        oRowHeader("DocumentLocalItemGrossTotalWithGST") = MasterCalculator.DocumentLocalItemGrossTotalWithGST
        oRowHeader("DocumentLocalItemGrossTotalWithoutGST") = MasterCalculator.DocumentLocalItemGrossTotalWithoutGST
        oRowHeader("DocumentLocalItemDiscountTotalWithGST") = MasterCalculator.DocumentLocalItemDiscountTotalWithGST
        oRowHeader("DocumentLocalItemDiscountTotalWithoutGST") = MasterCalculator.DocumentLocalItemDiscountTotalWithoutGST
        oRowHeader.EndEdit()

    End Sub
    Private Sub CalculateMasterDataPOA(ByVal oRowHeader As DataRow,
                                    ByVal dtAcApprovalSupPurchaseOrderD As DataTable)
        ' Computes the same totals as CalculateMasterData for an approval header, then fills the
        ' Request columns.
        Dim paramDocumentDiscountType As String = oRowHeader("DocumentDiscountType").ToString
        Dim paramCurrencyRate As Decimal = Convert.ToDecimal(oRowHeader("CurrencyRate"))
        oRowHeader.BeginEdit()

        Dim MasterCalculator As SmartSupInvoiceMasterCalculator = _
        New SmartSupInvoiceMasterCalculator(dtAcApprovalSupPurchaseOrderD,
                                            paramDocumentDiscountType,
                                            paramCurrencyRate,
                                            oRowHeader("IsEnableGST").ToString.Equals("Y") Or oRowHeader("IsEnableSLT").ToString.Equals("Y") Or oRowHeader("IsEnableSVT").ToString.Equals("Y"),
                                            False,
                                            Decimal.Zero,
                                            Decimal.Zero,
                                            True, True,
                                            Nothing, Nothing,
                                            SmartDocumentType.SystemDocumentType.NONE)

        oRowHeader("DocumentItemGrossTotal") = MasterCalculator.DocumentItemGrossTotal
        oRowHeader("DocumentItemDiscountTotal") = MasterCalculator.DocumentItemDiscountTotal
        oRowHeader("DocumentItemTaxTotal") = MasterCalculator.DocumentItemTaxTotal
        oRowHeader("DocumentItemTotalPrice") = MasterCalculator.DocumentItemTotalPrice
        oRowHeader("DocumentDiscountType") = MasterCalculator.DocumentDiscountType
        oRowHeader("DocumentDiscountAmount") = MasterCalculator.DocumentDiscountAmount
        oRowHeader("DocumentNetAmount") = MasterCalculator.DocumentNetAmount
        oRowHeader("DocumentCentBalance") = MasterCalculator.DocumentCentBalance
        oRowHeader("DocumentFinalAmount") = MasterCalculator.DocumentFinalAmount
        oRowHeader("DocumentLocalItemTaxTotal") = MasterCalculator.DocumentLocalItemTaxTotal
        oRowHeader("DocumentLocalItemTotalPrice") = MasterCalculator.DocumentLocalItemTotalPrice
        oRowHeader("DocumentLocalDiscountAmount") = MasterCalculator.DocumentLocalDiscountAmount
        oRowHeader("DocumentLocalNetAmount") = MasterCalculator.DocumentLocalNetAmount
        oRowHeader("DocumentLocalCentBalance") = MasterCalculator.DocumentLocalCentBalance
        oRowHeader("DocumentLocalFinalAmount") = MasterCalculator.DocumentLocalFinalAmount

        oRowHeader("DocumentItemGrossTotalWithGST") = MasterCalculator.DocumentItemGrossTotalWithGST
        oRowHeader("DocumentItemGrossTotalWithoutGST") = MasterCalculator.DocumentItemGrossTotalWithoutGST
        oRowHeader("DocumentItemDiscountAmountWithGST") = MasterCalculator.DocumentItemDiscountAmountWithGST
        oRowHeader("DocumentItemDiscountAmountWithoutGST") = MasterCalculator.DocumentItemDiscountAmountWithoutGST
        oRowHeader("DocumentItemTotalPriceWithGST") = MasterCalculator.DocumentItemTotalPriceWithGST
        oRowHeader("DocumentItemTotalPriceWithoutGST") = MasterCalculator.DocumentItemTotalPriceWithoutGST
        oRowHeader("DocumentItemGSTAmount") = MasterCalculator.DocumentItemGSTAmount
        oRowHeader("DocumentItemLocalGSTAmount") = MasterCalculator.DocumentItemLocalGSTAmount
        oRowHeader("DocumentLocalItemGrossTotal") = MasterCalculator.DocumentLocalItemGrossTotal
        oRowHeader("DocumentLocalItemGrossTotalWithGST") = MasterCalculator.DocumentLocalItemGrossTotalWithGST
        oRowHeader("DocumentLocalItemGrossTotalWithoutGST") = MasterCalculator.DocumentLocalItemGrossTotalWithoutGST
        oRowHeader("DocumentLocalItemDiscountTotalWithGST") = MasterCalculator.DocumentLocalItemDiscountTotalWithGST
        oRowHeader("DocumentLocalItemDiscountTotalWithoutGST") = MasterCalculator.DocumentLocalItemDiscountTotalWithoutGST

        ' For flow 'Open' or 'Not Applicable', the computed header totals and each line's values
        ' are copied into their Request columns, so those columns start equal to the computed
        ' figures. DoCalculatePOA always sets 'Open', so in this class the copy always happens.
        Dim _AcApprovalDocumentFlowID As String = oRowHeader("AcApprovalDocumentFlowID").ToString
        If _AcApprovalDocumentFlowID = "Open" Or _AcApprovalDocumentFlowID = "Not Applicable" Then
            ' Copy current above calculation to request value
            oRowHeader("RequestDocumentItemGrossTotal") = oRowHeader("DocumentItemGrossTotal")
            oRowHeader("RequestDocumentItemDiscountTotal") = oRowHeader("DocumentItemDiscountTotal")
            oRowHeader("RequestDocumentItemTaxTotal") = oRowHeader("DocumentItemTaxTotal")
            oRowHeader("RequestDocumentItemTotalPrice") = oRowHeader("DocumentItemTotalPrice")
            oRowHeader("RequestDocumentDiscountType") = oRowHeader("DocumentDiscountType")
            oRowHeader("RequestDocumentDiscountAmount") = oRowHeader("DocumentDiscountAmount")
            oRowHeader("RequestDocumentNetAmount") = oRowHeader("DocumentNetAmount")
            oRowHeader("RequestDocumentCentBalance") = oRowHeader("DocumentCentBalance")
            oRowHeader("RequestDocumentFinalAmount") = oRowHeader("DocumentFinalAmount")
            oRowHeader("RequestDocumentLocalItemTaxTotal") = oRowHeader("DocumentLocalItemTaxTotal")
            oRowHeader("RequestDocumentLocalItemTotalPrice") = oRowHeader("DocumentLocalItemTotalPrice")
            oRowHeader("RequestDocumentLocalDiscountAmount") = oRowHeader("DocumentLocalDiscountAmount")
            oRowHeader("RequestDocumentLocalNetAmount") = oRowHeader("DocumentLocalNetAmount")
            oRowHeader("RequestDocumentLocalCentBalance") = oRowHeader("DocumentLocalCentBalance")
            oRowHeader("RequestDocumentLocalFinalAmount") = oRowHeader("DocumentLocalFinalAmount")
            oRowHeader("RequestDocumentItemGrossTotalWithGST") = oRowHeader("DocumentItemGrossTotalWithGST")
            oRowHeader("RequestDocumentItemGrossTotalWithoutGST") = oRowHeader("DocumentItemGrossTotalWithoutGST")
            oRowHeader("RequestDocumentItemDiscountAmountWithGST") = oRowHeader("DocumentItemDiscountAmountWithGST")
            oRowHeader("RequestDocumentItemDiscountAmountWithoutGST") = oRowHeader("DocumentItemDiscountAmountWithoutGST")
            oRowHeader("RequestDocumentItemTotalPriceWithGST") = oRowHeader("DocumentItemTotalPriceWithGST")
            oRowHeader("RequestDocumentItemTotalPriceWithoutGST") = oRowHeader("DocumentItemTotalPriceWithoutGST")
            oRowHeader("RequestDocumentItemGSTAmount") = oRowHeader("DocumentItemGSTAmount")
            oRowHeader("RequestDocumentItemLocalGSTAmount") = oRowHeader("DocumentItemLocalGSTAmount")
            oRowHeader("RequestDocumentLocalItemGrossTotal") = oRowHeader("DocumentLocalItemGrossTotal")
            oRowHeader("RequestDocumentLocalItemGrossTotalWithGST") = oRowHeader("DocumentLocalItemGrossTotalWithGST")
            oRowHeader("RequestDocumentLocalItemGrossTotalWithoutGST") = oRowHeader("DocumentLocalItemGrossTotalWithoutGST")
            oRowHeader("RequestDocumentLocalItemDiscountTotalWithGST") = oRowHeader("DocumentLocalItemDiscountTotalWithGST")
            oRowHeader("RequestDocumentLocalItemDiscountTotalWithoutGST") = oRowHeader("DocumentLocalItemDiscountTotalWithoutGST")

            ' Copy detail previous to request value
            For Each rowD As DataRow In dtAcApprovalSupPurchaseOrderD.Rows
                ' The copies are made on rows already in the detail table, so the Request columns
                ' go out in the same INSERT as the rest of each line.
                rowD("RequestItemUnitPrice") = rowD("ItemUnitPrice")
                rowD("RequestItemQuantity") = rowD("ItemQuantity")
                rowD("RequestItemGrossTotal") = rowD("ItemGrossTotal")
                rowD("RequestItemDiscountType") = rowD("ItemDiscountType")
                rowD("RequestItemDiscountAmount") = rowD("ItemDiscountAmount")
                rowD("RequestItemTaxInput") = rowD("ItemTaxInput")
                rowD("RequestItemTaxAmount") = rowD("ItemTaxAmount")
                rowD("RequestItemTotalPrice") = rowD("ItemTotalPrice")
                rowD("RequestItemLocalGrossTotal") = rowD("ItemLocalGrossTotal")
                rowD("RequestItemLocalDiscountAmount") = rowD("ItemLocalDiscountAmount")
                rowD("RequestItemLocalTaxAmount") = rowD("ItemLocalTaxAmount")
                rowD("RequestItemLocalTotalPrice") = rowD("ItemLocalTotalPrice")
                rowD("RequestItemIsGSTInclusive") = rowD("ItemIsGSTInclusive")
                rowD("RequestItemGSTPercent") = rowD("ItemGSTPercent")
                rowD("RequestItemUnitPriceInput") = rowD("ItemUnitPriceInput")
                rowD("RequestItemUnitPriceWithGST") = rowD("ItemUnitPriceWithGST")
                rowD("RequestItemUnitPriceWithoutGST") = rowD("ItemUnitPriceWithoutGST")
                rowD("RequestItemGrossTotalWithGST") = rowD("ItemGrossTotalWithGST")
                rowD("RequestItemGrossTotalWithoutGST") = rowD("ItemGrossTotalWithoutGST")
                rowD("RequestItemDiscountAmountWithGST") = rowD("ItemDiscountAmountWithGST")
                rowD("RequestItemDiscountAmountWithoutGST") = rowD("ItemDiscountAmountWithoutGST")
                rowD("RequestItemTotalPriceWithGST") = rowD("ItemTotalPriceWithGST")
                rowD("RequestItemTotalPriceWithoutGST") = rowD("ItemTotalPriceWithoutGST")
                rowD("RequestItemGSTAmount") = rowD("ItemGSTAmount")
                rowD("RequestItemLocalGSTAmount") = rowD("ItemLocalGSTAmount")
                rowD("RequestItemLocalGrossTotalWithGST") = rowD("ItemLocalGrossTotalWithGST")
                rowD("RequestItemLocalGrossTotalWithoutGST") = rowD("ItemLocalGrossTotalWithoutGST")
                rowD("RequestItemLocalDiscountAmountWithGST") = rowD("ItemLocalDiscountAmountWithGST")
                rowD("RequestItemLocalDiscountAmountWithoutGST") = rowD("ItemLocalDiscountAmountWithoutGST")
                rowD("RequestItemLocalTotalPriceWithGST") = rowD("ItemLocalTotalPriceWithGST")
                rowD("RequestItemLocalTotalPriceWithoutGST") = rowD("ItemLocalTotalPriceWithoutGST")
            Next

        End If

        ' EndEdit covers both the recalculated totals and the Request copies made after BeginEdit.
        oRowHeader.EndEdit()

    End Sub

#End Region


#End Region

End Class
