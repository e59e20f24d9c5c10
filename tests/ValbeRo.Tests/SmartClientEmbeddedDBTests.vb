''' <summary>
''' The settings file ValbeRo.dat: an older file gets the columns and the setting row that the
''' program reads.
''' </summary>
<Xunit.Collection("SettingsFile")>
Public Class SmartClientEmbeddedDBTests

    ''' <summary>
    ''' A unique temp file per call. WriteSchema keeps the table and column definitions, so the
    ''' upgrade sees exactly the old columns.
    ''' </summary>
    Private Function NewSettingsFile(paramDataSet As DataSet) As String
        Dim myFile As String = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N") & ".dat")
        paramDataSet.WriteXml(myFile, XmlWriteMode.WriteSchema)
        Return myFile
    End Function

    <Fact>
    Public Sub UpgradeSchema_OlderFile_GetsNewColumnsAndOneSettingRow()
        ' An older layout: a connection row without the newer columns, tables with only their ID
        ' columns, and no AcSetting table.
        Dim dsOld As New DataSet
        Dim dtConnection As DataTable = dsOld.Tables.Add("AcDBConnection")
        dtConnection.Columns.Add("AcDBConnectionID", GetType(String))
        dtConnection.Rows.Add("C1")
        dsOld.Tables.Add("AcTask").Columns.Add("AcTaskID", GetType(String))
        dsOld.Tables.Add("AcTaskFixTime").Columns.Add("AcTaskFixTimeID", GetType(String))
        Dim strFile As String = NewSettingsFile(dsOld)

        ' Instance is shared across tests; the SettingsFile collection keeps these tests from
        ' running in parallel against it.
        Dim myDB As SmartClientEmbeddedDB = SmartClientEmbeddedDB.Instance()
        myDB.DatasetFile = strFile
        myDB.UpgradeSchema()
        myDB.RefreshProperty()

        Dim dsNew As DataSet = myDB.MyDataset
        Assert.True(dsNew.Tables("AcDBConnection").Columns.Contains("CustomizeCustomerInsertScript"))
        ' An existing row gets an empty string in the new column, not DBNull.
        Assert.Equal(String.Empty, dsNew.Tables("AcDBConnection").Rows(0)("CustomizeCustomerInsertScript"))
        Assert.True(dsNew.Tables("AcTask").Columns.Contains("TaskDescription"))
        ' The upgrade adds exactly one setting row.
        Assert.Equal(1, dsNew.Tables("AcSetting").Rows.Count)
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub DoSaveXML_AFileThatCannotBeWritten_ThrowsTheError()
        Dim myDB As SmartClientEmbeddedDB = SmartClientEmbeddedDB.Instance()
        ' Kept so the shared instance points back at its earlier file once the test ends.
        Dim strOldFile As String = myDB.DatasetFile
        ' A folder that does not exist: the write fails.
        myDB.DatasetFile = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N"), "ValbeRo.dat")
        Try
            ' ThrowsAny also accepts subclasses, such as the missing-directory error.
            Assert.ThrowsAny(Of IOException)(Sub() myDB.DoSaveXML())
        Finally
            ' Restored in Finally so a failed assertion does not leave the shared instance
            ' pointing at a bad path.
            myDB.DatasetFile = strOldFile
        End Try
    End Sub

End Class
