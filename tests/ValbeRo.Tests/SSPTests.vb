Imports System.Linq
Imports Newtonsoft.Json.Linq
Imports ValbeRo.SmartStoragePlatform

''' <summary>
''' SSP_FILE_SYNC: SmartSSPUploadHelper.SyncFilesAsync checks the store's file rows against the
''' storage platform and writes each row's new state back with pfAcSSPFileSyncUpdate.
''' </summary>
Public Class SSPTests

    <Fact>
    Public Async Function SyncFiles_FoldsEachEntrysStateIntoItsRow() As Task
        ' The server answers three paths. Any other path gets a 400 whose message names that path,
        ' so an unplanned call shows up as an error.
        Using myServer As New LocalHttpServer(
            Function(r)
                Select Case r.Path
                    Case "/api/v1/file-entries/sync-info"
                        ' Sync-info reports three of the four entry IDs sent. 101 has a deletedAt
                        ' value (in the trash), 102 has a null deletedAt (live), and 104 has no
                        ' deletedAt at all. 103 does not come back.
                        Return LocalHttpServer.Ok("[{""entryID"":101,""deletedAt"":""2024-05-01 10:00:00""},{""entryID"":102,""deletedAt"":null},{""entryID"":104}]")
                    Case "/api/v1/file-entries/104"
                        ' Entry 104, which sync-info reported without a state, is then fetched on
                        ' its own and gets 404. Row F4 is expected to end as permanently deleted
                        ' because of it.
                        Return Tuple.Create(404, "{""message"":""Not found""}")
                    Case "/api/v1/file-entries/duplicates"
                        ' The name search finds entry 205 as "INV.PDF". Row F5's file is
                        ' "inv.pdf", yet F5 is updated with 205, so the name match ignores letter
                        ' case.
                        Return LocalHttpServer.Ok("[{""entryID"":205,""name"":""INV.PDF"",""entryHash"":""MjA1""}]")
                End Select
                Return Tuple.Create(400, "{""message"":""unexpected " & r.Path & """}")
            End Function)
            Using myDb As New ScriptedDatabase()
                ' SspDatabase.ConnectionString is shared static state, here pointed at the
                ' scripted database for the helper's database calls.
                SspDatabase.ConnectionString = myDb.ConnectionString
                Dim dtPurged As New DataTable
                dtPurged.Columns.Add("rCount", GetType(Integer))
                dtPurged.Rows.Add(2)
                ' The purge call is answered with rCount 2, which comes back as PurgedCount.
                myDb.Answer("pfAcSSPFileSyncUpdate&&Purge", dtPurged)
                Dim dtFiles As New DataTable
                For Each strColumn As String In {"AcSSPFileID", "UploadStatus", "AcSSPFolderTagID", "FileName", "SourceTableName", "SourceRecordID"}
                    dtFiles.Columns.Add(strColumn, GetType(String))
                Next
                ' SSPEntryID and TagSSPFolderID are Integer columns, so DBNull there marks a row
                ' with no platform entry or a tag with no folder.
                dtFiles.Columns.Add("SSPEntryID", GetType(Integer))
                dtFiles.Columns.Add("TagSSPFolderID", GetType(Integer))
                ' In the trash; restored from the trash; no state came back; gone for good;
                ' upload answer lost (found by name); tagged but the tag has no folder.
                dtFiles.Rows.Add("F1", "Live", DBNull.Value, "a.pdf", "AcCusInvoiceM", "INV1", 101, DBNull.Value)
                dtFiles.Rows.Add("F2", "Deleted", DBNull.Value, "b.pdf", "AcCusInvoiceM", "INV2", 102, DBNull.Value)
                dtFiles.Rows.Add("F3", "Live", DBNull.Value, "c.pdf", "AcCusInvoiceM", "INV3", 103, DBNull.Value)
                dtFiles.Rows.Add("F4", "Live", DBNull.Value, "d.pdf", "AcCusInvoiceM", "INV4", 104, DBNull.Value)
                ' F5 has no SSPEntryID, so it cannot be checked by ID. It is looked for by file
                ' name instead.
                dtFiles.Rows.Add("F5", "Unknown", DBNull.Value, "inv.pdf", "AcCusInvoiceM", "INV5", DBNull.Value, DBNull.Value)
                ' F6 has tag TAG1 but a null TagSSPFolderID.
                dtFiles.Rows.Add("F6", "Pending", "TAG1", "e.pdf", "AcCusInvoiceM", "INV6", DBNull.Value, DBNull.Value)
                myDb.Answer("pfAcSSPFileSyncGet", dtFiles)
                ' SSPRootFolderID 9 is sent later as the parentID of the duplicates search, and
                ' AccessToken as the Bearer value on every call.
                Dim myStore As New SmartSSPStoreInfo With {.AcSSPStoreID = "SSP1", .AcCompanyID = "HQ", .SSPBaseUrl = myServer.BaseUrl, .SSPApiPath = "api/v1",
                                                           .SSPEmail = "pm@example.com", .AccessToken = "SSPTOKEN", .SSPRootFolderID = 9, .TimeoutSeconds = 30}

                Dim myResult As SmartSSPSyncResult
                Using myHelper As New SmartSSPUploadHelper(myStore)
                    myResult = Await myHelper.SyncFilesAsync("PROCESS MANAGER")
                End Using

                ' All six rows are checked. The tallies add up to six: F1 and F4 deleted, F2
                ' restored, F5 recovered, F3 and F6 unverifiable. None is counted alive.
                Assert.Equal(6, myResult.CheckedCount)
                Assert.Equal(2, myResult.PurgedCount)
                Assert.Equal(2, myResult.MarkedDeletedCount)
                Assert.Equal(1, myResult.RestoredCount)
                Assert.Equal(1, myResult.RecoveredCount)
                Assert.Equal(2, myResult.UnverifiableCount)
                Assert.Equal(0, myResult.AliveCount)

                Dim myCalls As List(Of LocalHttpRequest) = myServer.Requests
                Assert.All(myCalls, Sub(r) Assert.Equal("Bearer SSPTOKEN", r.Headers("Authorization")))
                ' The order of entryIDs is not pinned, so they are sorted before the comparison.
                ' Only the four rows that have an SSPEntryID are sent; F5 and F6 are not.
                Assert.Equal({101, 102, 103, 104}, JObject.Parse(myCalls(0).Body)("entryIDs").Select(Function(t) CInt(t)).OrderBy(Function(i) i).ToArray())
                Dim myDuplicates As JObject = JObject.Parse(myCalls.Single(Function(r) r.Path.EndsWith("/duplicates")).Body)
                Assert.Equal("inv.pdf", CStr(myDuplicates("fileNames")(0)))
                Assert.Equal(9, CInt(myDuplicates("parentID")))

                ' The purge call is left out. The four updates are F1, F2, F4 and F5; F3 and F6
                ' get no update row.
                Dim lstUpdates As List(Of String) = myDb.Requests.Where(Function(s) s.Contains("pfAcSSPFileSyncUpdate") AndAlso Not s.Contains("Purge")).ToList()
                Assert.Equal(4, lstUpdates.Count)
                Assert.Contains(lstUpdates, Function(s) s.Contains("'F1'") AndAlso s.Contains("'Deleted'") AndAlso s.Contains("In the SSP trash since 2024-05-01 10:00:00"))
                Assert.Contains(lstUpdates, Function(s) s.Contains("'F2'") AndAlso s.Contains("'Live'"))
                Assert.Contains(lstUpdates, Function(s) s.Contains("'F4'") AndAlso s.Contains("'Deleted'") AndAlso s.Contains("permanently deleted"))
                ' F5's update carries the entry ID and the hash that the name search returned.
                Assert.Contains(lstUpdates, Function(s) s.Contains("'F5'") AndAlso s.Contains("'Live'") AndAlso s.Contains("205") AndAlso s.Contains("'MjA1'"))
            End Using
        End Using
    End Function

End Class
