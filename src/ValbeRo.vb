' Pulls jpg images from each active image server over FTP into a per-server local folder, records
' new or changed files in the database, and pushes them to every active online store. RunProcess
' runs three steps in a fixed order: DoProcess_BeforeRun resets the start time and status,
' DoSyncData walks the server rows, and DoProcess_AfterRun stamps the end time. For each server,
' DoSyncData mirrors the remote path locally, hands the folder to DoSaveImages, then records a
' sync time through DoUpdateLastSyncDate. Exceptions inside DoSyncData are caught, set SyncStatus
' to Failed and append their message to SyncErrorLog, which the caller reads after the run.
Imports AppConnector
Imports SmartAccLibrary
Imports DevExpress.XtraEditors

Public Class Process_Download_Image_Server

    ''' <summary>
    ''' Supplies the connection string from which each method opens its own SqlConnection;
    ''' RunProcess stores it before the hooks run because DoSyncData and its helpers read it.
    ''' </summary>
    Public Property myDBConnection As AcDBConnection
    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum
    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum
    Public Property SyncTriggerMethod As SyncTriggerMethodEnum
    Public Property SyncStatus As SyncStatusEnum
    ''' <summary>
    ''' Recreated at the start of each RunProcess call, so it holds only the messages of the latest
    ''' run, one line per failure or rejected upload.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    ''' <summary>
    ''' Set by the base DoProcess_BeforeRun and DoProcess_AfterRun; an override that does not call
    ''' the base version leaves these unset.
    ''' </summary>
    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Optional; when it is Nothing, SetProgressText does nothing, so the process can run without a
    ''' visible label.
    ''' </summary>
    Public Property lblProgress As LabelControl

    ''' <summary>
    ''' The string is converted to a Date when assigned. Because this is class-level, a server row
    ''' with a null LastSyncDate keeps the date read from the previous row.
    ''' </summary>
    Private Property LastSyncDate As Date = "1899-01-01"

    ''' <summary>
    ''' The log is reset before anything else so messages from an earlier run are dropped. The three
    ''' overridable steps then run in order, with no exception handling at this level.
    ''' </summary>
    Public Overridable Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        SyncErrorLog = New System.Text.StringBuilder

        SyncTriggerMethod = paramSyncTriggerMethod
        myDBConnection = paramAcDBConnection
        '---- before post process ----
        DoProcess_BeforeRun()
        '---- do post process ----
        DoSyncData()
        '---- after post process -----
        DoProcess_AfterRun()
    End Sub

    ''' <summary>
    ''' Marks the run as Success up front; only the catch blocks in DoSyncData lower it to Failed,
    ''' so a run with no active servers ends as Success.
    ''' </summary>
    Protected Overridable Sub DoProcess_BeforeRun()
        SyncStartDate = Now
        SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")
    End Sub


    ''' <summary>
    ''' Loads active server rows ordered by AcImageServerID and handles them one at a time. Only
    ''' rows whose FtpProtocol is ftp are synced; other values are passed over without a log entry.
    ''' An exception for one server is caught by the inner handler, so later servers still run. A
    ''' failure while loading settings, reading a row or creating a folder is caught by the outer
    ''' handler and ends the loop.
    ''' </summary>
    Protected Overridable Sub DoSyncData()
        Dim dtSetting = New DataTable
        With dtSetting
            ' This connection is used only to read the settings; DoSaveImages,
            ' DoUpdateLastSyncDate and the upload step open their own.
            Dim conn = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                SetProgressText("Retrieving settings...")

                conn.Open()

                Dim SQLStr = "SELECT * FROM AcImageServer WHERE IsActive = 'Y' ORDER BY AcImageServerID"
                Using da = New SqlClient.SqlDataAdapter(SQLStr, conn)
                    da.SelectCommand.CommandType = CommandType.Text
                    ' Ten minutes; the same timeout is set on most commands in this class, but the
                    ' store-list query in DoAddImagetoMagentoProduct keeps the default.
                    da.SelectCommand.CommandTimeout = 600
                    da.Fill(dtSetting)
                End Using

                For Each drSetting As DataRow In dtSetting.Rows
                    Dim AcCompanyID As String = drSetting("AcCompanyID").ToString
                    ' A DBNull LastSyncDate (never synced) is skipped, since casting it to Date
                    ' would throw.
                    If Not IsDBNull(drSetting("LastSyncDate")) Then LastSyncDate = drSetting("LastSyncDate")

                    Dim syncID As String = drSetting("AcImageServerID").ToString
                    ' Lower-cased so that FTP, Ftp and ftp all pass the protocol test below.
                    Dim FtpProtocol = drSetting("FtpProtocol").ToString.ToLower
                    Dim FtpHost = drSetting("FtpHost").ToString
                    ' Kept as text and converted with Convert.ToInt32 at connect time; a blank or
                    ' non-numeric port throws there and is logged by the inner handler for this
                    ' server.
                    Dim FtpPort = drSetting("FtpPort").ToString
                    Dim FtpUserName = drSetting("FtpUserName").ToString
                    Dim FtpPassword = drSetting("FtpPassword").ToString
                    Dim FtpRemotePath = drSetting("FtpRemotePath").ToString

                    SetProgressText("Retrieving data...")
                    ' Each server has its own folder under Image_Server, and DoSaveImages scans
                    ' the whole folder. Only the jpg files of the current server are therefore
                    ' considered under its ID.
                    Dim FtpLocalPath = $"{Application.StartupPath}\{ "Image_Server"}\{syncID}"
                    If IO.Directory.Exists(FtpLocalPath) = False Then
                        IO.Directory.CreateDirectory(FtpLocalPath)
                    End If

                    If FtpProtocol = "ftp" Then
                        Using ftp = New Atp.Net.Ftp()
                            Try
                                ' Uses the system default encoding for remote names on this
                                ' connection.
                                ftp.Encoding = Text.Encoding.Default

                                ftp.Connect(FtpHost, Convert.ToInt32(FtpPort))
                                ftp.Authenticate(FtpUserName, FtpPassword)

                                ' A blank remote path skips the check. A missing directory marks
                                ' the run Failed and logs the path, but execution continues to the
                                ' Synchronize call with that same path.
                                If Trim(FtpRemotePath) <> "" Then
                                    If Not ftp.DirectoryExists(Trim(FtpRemotePath)) Then
                                        SyncStatus = SyncStatusEnum.Failed
                                        SyncErrorLog.AppendLine($"Invalid Remote Path {FtpRemotePath}")
                                    End If
                                End If

                                Dim syncOptions As New Atp.IO.SyncOptions
                                ' Both files and directories match, so subfolders are mirrored
                                ' too; DoSaveImages still reads only the top level of the local
                                ' folder.
                                syncOptions.SearchConditions.FileTypes = Atp.IO.SearchConditionFileTypes.Files Or Atp.IO.SearchConditionFileTypes.Directories

                                ' Remote files are mirrored locally first because DoSaveImages
                                ' works only from local copies.
                                ftp.Synchronize(FtpRemotePath, FtpLocalPath, True, syncOptions)

                                DoSaveImages(FtpLocalPath, syncID, AcCompanyID)

                                ' The stored time is ten minutes before now; for example, a sync
                                ' finishing at 10:30 records 10:20. This line is reached only when
                                ' the Synchronize and DoSaveImages calls above finished without
                                ' throwing.
                                DoUpdateLastSyncDate(Now.AddMinutes(-10), syncID)

                            Catch ex As Exception
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(ex.Message)
                            End Try
                        End Using
                    End If
                Next

            Catch ex As Exception
                SyncStatus = SyncStatusEnum.Failed
                SyncErrorLog.AppendLine(ex.Message)
            Finally
                conn.Close()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Checks each top-level jpg file's write time against the database and posts the new or
    ''' changed ones. One connection is shared by GetFileModifiedDate and both stored procedures,
    ''' and it is closed in Finally. An exception ends the loop and propagates to DoSyncData, so the
    ''' remaining files wait for the next run.
    ''' </summary>
    Private Sub DoSaveImages(paramFilePath As String, paramImageServerID As String, paramCompanyID As String)
        Dim conn = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        conn.Open()
        Try

        Dim FileErrorPath = IO.Path.Combine(paramFilePath, "Error")
        Dim FileProcessedPath = IO.Path.Combine(paramFilePath, "Processed")

        Dim arrFiles() As String = System.IO.Directory.GetFiles(paramFilePath, "*.jpg",
                                                                System.IO.SearchOption.TopDirectoryOnly)
        For Each s As String In arrFiles
            ' Loading and disposing the image checks that the file decodes; a corrupt file throws
            ' here. Disposing also releases the lock Image.FromFile holds, before the later reads
            ' and copy.
            Dim img As Image = Image.FromFile(s)
            img.Dispose()

            Dim fileAttribute As DateTime = System.IO.File.GetLastWriteTime(s)
            Dim FileName = IO.Path.GetFileName(s)
            Dim FileNameWithoutExtension = IO.Path.GetFileNameWithoutExtension(s)
            ' Returns 1899-01-01 when nothing is recorded for this server, company and file name,
            ' so a file seen for the first time counts as newer.
            Dim FileModifiedDate = GetFileModifiedDate(paramImageServerID, paramCompanyID, FileName, conn)

            ' Strict comparison: a stored 09:00 with a file written at 09:00 means no work, while
            ' a file written at 09:05 is posted again.
            If fileAttribute > FileModifiedDate Then
                ' Upper-casing makes the suffix test ignore case, so 1234_ea.jpg and 1234_EA.jpg
                ' both qualify, while 1234.jpg or 1234_BOX.jpg are skipped.
                If FileNameWithoutExtension.ToUpper Like "*_EA" Then
                    ' The stock ID is the text before the first underscore; for example,
                    ' ABC_123_EA yields ABC, not ABC_123.
                    Dim AcStockID = FileNameWithoutExtension.ToUpper.Split("_")(0)
                    Dim bytes As Byte() = System.IO.File.ReadAllBytes(s)
                    ' The whole file as base64 goes into ImageID, and the file's write time goes
                    ' into FileModifiedDate, the column GetFileModifiedDate reads on the next run.
                    Dim base64ImageRepresentation = Convert.ToBase64String(bytes, 0, bytes.Length)

                    Dim cmdInsert As New SqlClient.SqlCommand("pfAcImageServerDAddNewUpdateExists", conn)
                    cmdInsert.CommandType = CommandType.StoredProcedure
                    cmdInsert.CommandTimeout = 600
                    cmdInsert.Parameters.AddWithValue("AcImageServerID", paramImageServerID)
                    cmdInsert.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                    cmdInsert.Parameters.AddWithValue("ImageID", base64ImageRepresentation)
                    cmdInsert.Parameters.AddWithValue("FileNameFull", FileName)
                    cmdInsert.Parameters.AddWithValue("AcStockID", AcStockID)
                    cmdInsert.Parameters.AddWithValue("AcStockUOMID", "EA")
                    cmdInsert.Parameters.AddWithValue("AcUserID", "SMART")
                    cmdInsert.Parameters.AddWithValue("FileModifiedDate", fileAttribute)
                    cmdInsert.ExecuteNonQuery()

                    ' One temp folder is shared by all servers, unlike the per-server folders.
                    ' CopyFile without the overwrite flag throws if a file of the same name is
                    ' already there.
                    Dim tempLocalPath = $"{Application.StartupPath}\{ "Image_Server\temp"}"
                    If IO.Directory.Exists(tempLocalPath) = False Then
                        IO.Directory.CreateDirectory(tempLocalPath)
                    End If
                    Dim tempFilePath = $"{tempLocalPath}\{ FileName}"

                    My.Computer.FileSystem.CopyFile(s, tempFilePath)

                    Dim ImageDisplay() As Byte = Nothing

                    Dim info As New System.IO.FileInfo(tempFilePath)
                    ' ImageDisplay is sized to the stream length; for example, a 2048-byte file
                    ' gives indices 0 to 2047, and a 0-byte file gives an empty array.
                    Using stm As System.IO.FileStream = New System.IO.FileStream(tempFilePath, System.IO.FileMode.Open)
                        ReDim ImageDisplay(CInt(stm.Length - 1))
                        stm.Position = 0
                        stm.Read(ImageDisplay, 0, CInt(stm.Length))
                        base64ImageRepresentation = Convert.ToBase64String(bytes, 0, bytes.Length)
                    End Using

                    My.Computer.FileSystem.DeleteFile(tempFilePath)

                    Dim cmd1 As New SqlClient.SqlCommand("pfPostImageServerD", conn)
                    cmd1.CommandType = CommandType.StoredProcedure
                    cmd1.CommandTimeout = 600
                    cmd1.Parameters.AddWithValue("AcStockID", AcStockID)
                    cmd1.Parameters.AddWithValue("AcStockUOMID", "EA")
                    cmd1.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                    ' AddWithValue first receives the enum SqlDbType.VarBinary as its value, then
                    ' Value is replaced by the byte array, so the parameter type is inferred from
                    ' the bytes.
                    cmd1.Parameters.AddWithValue("ImageDisplay", SqlDbType.VarBinary).Value = ImageDisplay
                    cmd1.Parameters.AddWithValue("AcUserID", "SMART")
                    cmd1.ExecuteNonQuery()

                    ' Runs per saved file, after both procedures, because the upload reads the
                    ' image back from the Acvw_AcImageServer view rather than from the file.
                    DoAddImagetoMagentoProduct(paramImageServerID, paramCompanyID, AcStockID)

                End If

            End If
        Next
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' For every active store row, builds a SmartMagentoStore, re-reads the view rows for this
    ''' server, company and stock with unit EA, and sends each row's base64 image and file name as a
    ''' single gallery entry. The view is queried once per store, so three stores mean three
    ''' identical queries. A False result appends ErrMsg without changing SyncStatus; exceptions
    ''' propagate up through DoSaveImages.
    ''' </summary>
    Private Sub DoAddImagetoMagentoProduct(paramImageServerID As String, paramCompanyID As String, paramStockID As String)
        Dim conn = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        conn.Open()
        Try
        Dim dtMagentoStore = New DataTable
        Using da = New SqlClient.SqlDataAdapter("SELECT * FROM AcMagentoStore WHERE IsActive = 'Y' ORDER BY AcMagentoStoreID", conn)
            da.Fill(dtMagentoStore)
            ' Lets pending window messages, such as label repaints, be processed between the
            ' queries.
            Windows.Forms.Application.DoEvents()
        End Using

        For X = 0 To dtMagentoStore.Rows.Count - 1
            Dim drMagentoStore = dtMagentoStore.Rows(X)
            Dim mgStoreMgr = New SmartMagentoStore(drMagentoStore)

            Dim tmpAcImageServer As New DataTable
            Using da = New SqlClient.SqlDataAdapter("SELECT * FROM Acvw_AcImageServer WHERE AcImageServerID = @AcImageServerID AND AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", conn)
                da.SelectCommand.Parameters.AddWithValue("AcImageServerID", paramImageServerID)
                da.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                da.SelectCommand.Parameters.AddWithValue("AcStockID", paramStockID)
                da.SelectCommand.Parameters.AddWithValue("AcStockUOMID", "EA")
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.CommandTimeout = 600
                da.Fill(tmpAcImageServer)
                Windows.Forms.Application.DoEvents()
            End Using
            For Each drAcImageServer As DataRow In tmpAcImageServer.Rows
                ' Despite its name, this holds the MG_SKU column, and it is the identifier passed
                ' to AddMagentoProductImage.
                Dim AcStockID = drAcImageServer("MG_SKU").ToString
                Dim uploadProductImage = New SmartMagentoManager(mgStoreMgr)
                Dim Result As String = String.Empty
                Dim ErrMsg As String = String.Empty

                Dim param_ProductAPI_AddProductImage As New SmartMagento_ProductAPI_AddProductImage
                Dim param_ProductAPI_AddProductImage_Product As New SmartMagento_ProductAPI_AddProductImage_Product
                Dim List_param_ProductAPI_AddProductImage_Product_mediaGalleryEntries As New List(Of SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries)
                Dim param_ProductAPI_AddProductImage_Product_MediaGalleryEntries As New SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries
                Dim param_ProductAPI_AddProductImage_Product_MediaGalleryEntries_content As New SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries_Content

                ' The request nests content inside a gallery entry, inside a list on the product,
                ' which is set on the request; each view row yields a request with exactly one
                ' entry.
                param_ProductAPI_AddProductImage_Product_MediaGalleryEntries_content.base64EncodedData = drAcImageServer("ImageID_Base64Encoded").ToString
                param_ProductAPI_AddProductImage_Product_MediaGalleryEntries_content.name = drAcImageServer("FileNameFull").ToString

                param_ProductAPI_AddProductImage_Product_MediaGalleryEntries.content = param_ProductAPI_AddProductImage_Product_MediaGalleryEntries_content

                List_param_ProductAPI_AddProductImage_Product_mediaGalleryEntries.Add(param_ProductAPI_AddProductImage_Product_MediaGalleryEntries)

                param_ProductAPI_AddProductImage_Product.media_gallery_entries = List_param_ProductAPI_AddProductImage_Product_mediaGalleryEntries

                param_ProductAPI_AddProductImage.product = param_ProductAPI_AddProductImage_Product

                If Not uploadProductImage.AddMagentoProductImage(AcStockID, param_ProductAPI_AddProductImage, Result, ErrMsg) Then
                    SyncErrorLog.AppendLine(ErrMsg)
                End If
            Next
        Next
        Finally
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Opens its own connection, separate from DoSaveImages's. An ID that matches no row updates
    ''' nothing and raises no error.
    ''' </summary>
    Private Sub DoUpdateLastSyncDate(paramLastSyncDate As Date, paramImageServerID As String)
        Dim conn = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        conn.Open()

        Dim cmd = New SqlClient.SqlCommand("UPDATE AcImageServer SET LastSyncDate = @LastSyncDate WHERE AcImageServerID = @AcImageServerID", conn)
        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = 600
        cmd.Parameters.AddWithValue("@LastSyncDate", paramLastSyncDate)
        cmd.Parameters.AddWithValue("@AcImageServerID", paramImageServerID)
        Try
            cmd.ExecuteNonQuery()
        Finally
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Re-encodes the image as JPEG in memory, so the bytes can differ from the source file even
    ''' when the source is a jpg.
    ''' </summary>
    Private Function imageToByteArray(imageIn As System.Drawing.Image) As Byte()
        Dim ms As New System.IO.MemoryStream()
        imageIn.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        Return ms.ToArray()
    End Function

    Protected Overridable Sub DoProcess_AfterRun()

        SyncEndDate = Now

        SetProgressText("Process completed.")
    End Sub

    ''' <summary>
    ''' DoEvents after setting the text lets the label repaint while the long synchronous work
    ''' continues on the same thread.
    ''' </summary>
    Protected Sub SetProgressText(paramText As String)
        If lblProgress Is Nothing Then
            'do nothing
        Else
            lblProgress.Text = paramText
            Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Returns 1899-01-01 when no row matches or the value is not a date. When several rows match,
    ''' the last one holding a date wins; because the query has no ORDER BY, which row comes last is
    ''' up to the database.
    ''' </summary>
    Private Function GetFileModifiedDate(paramImageServerID As String, paramCompanyID As String, paramFileName As String, paramConnection As SqlClient.SqlConnection) As Date
        Dim ReturnDate As Date = "1899-01-01"
        Dim tmpAcImageServerD = New DataTable
        Using da = New SqlClient.SqlDataAdapter("SELECT FileModifiedDate FROM AcImageServerD WHERE AcImageServerID = @AcImageServerID AND AcCompanyID = @AcCompanyID AND FileNameFull = @FileNameFull", paramConnection)
            da.SelectCommand.CommandType = CommandType.Text
            da.SelectCommand.CommandTimeout = 600
            With da.SelectCommand.Parameters
                .AddWithValue("AcImageServerID", paramImageServerID)
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("FileNameFull", paramFileName)
            End With
            da.Fill(tmpAcImageServerD)
        End Using
        For Each drAcImageServerD As DataRow In tmpAcImageServerD.Rows
            If IsDate(drAcImageServerD("FileModifiedDate")) Then
                ReturnDate = drAcImageServerD("FileModifiedDate")
            End If
        Next
        Return ReturnDate
    End Function


End Class


Namespace WelviDex_PROD_Quantity_ECOMM_EStore
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")> _
Public Delegate Sub SI_SOH_ECOMM_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_SOH_ECOMM_Sync_OutCompletedEventArgs)
End Namespace

Namespace SmartShopee.V2.Enums

''' <summary>
''' The members have no explicit values, so they number from zero in declaration order: none is 0
''' and all is 4.
''' </summary>
Public Enum DiscountStatusEnum
    none
    upcoming
    ongoing
    expired
    all
End Enum
End Namespace


Namespace WelviDex_QAS_POS_Sales_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs)
End Namespace






Namespace WelviDex_QAS_Article_MAP
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_MAP_Changes_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_MAP_Changes_Sync_OutCompletedEventArgs)
End Namespace


Namespace WelviDex_PROD_Article_MAP
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_MAP_Changes_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_MAP_Changes_Sync_OutCompletedEventArgs)
End Namespace

Namespace WelviDex_PROD_POS_CashBankIn_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs)

End Namespace


Namespace WelviDex_PROD_ESTORE_Sales_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_ECOMM_ORDER_SYNC_OUTCompletedEventHandler(ByVal sender As Object, ByVal e As SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs)
End Namespace


Namespace WelviDex_PROD_POS_Sales_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs)

End Namespace


Namespace WelviDex_DEV_POS_CashBankIn_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs)

End Namespace


Namespace WelviDex_DEV_POS_Sales_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs)

End Namespace



Namespace WelviDex_DEV_Article_MAP
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_MAP_Changes_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_MAP_Changes_Sync_OutCompletedEventArgs)
End Namespace


Namespace WelviDex_DEV_ESTORE_Sales_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_ECOMM_ORDER_SYNC_OUTCompletedEventHandler(ByVal sender As Object, ByVal e As SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs)
End Namespace


Namespace WelviDex_QAS_ESTORE_Sales_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_ECOMM_ORDER_SYNC_OUTCompletedEventHandler(ByVal sender As Object, ByVal e As SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs)
End Namespace


Namespace WelviDex_QAS_POS_CashBankIn_Upload
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs)

End Namespace


Namespace WelviDex_QAS_Quantity_EStore
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_Inventory_Status_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_Inventory_Status_Sync_OutCompletedEventArgs)

End Namespace


Namespace WelviDex_DEV_Quantity_EStore
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")> _
Public Delegate Sub SI_Inventory_Status_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_Inventory_Status_Sync_OutCompletedEventArgs)

End Namespace

Namespace WelviDex_DEV_Quantity_ECOMM_EStore
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")> _
Public Delegate Sub SI_SOH_ECOMM_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_SOH_ECOMM_Sync_OutCompletedEventArgs)
End Namespace

Namespace WelviDex_QAS_Quantity_ECOMM_EStore
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")> _
Public Delegate Sub SI_SOH_ECOMM_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_SOH_ECOMM_Sync_OutCompletedEventArgs)
End Namespace
