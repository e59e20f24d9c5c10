''' <summary>
''' The settings file ValbeRo.dat: what the setup screens save is there after a reload, and an
''' older file gets the columns and the setting row that the program reads.
''' </summary>
<Xunit.Collection("SettingsFile")>
Public Class SmartClientEmbeddedDBTests

    Private Function NewSettingsFile(paramDataSet As DataSet) As String
        Dim myFile As String = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N") & ".dat")
        paramDataSet.WriteXml(myFile, XmlWriteMode.WriteSchema)
        Return myFile
    End Function

    <Fact>
    Public Sub UpgradeSchema_OlderFile_GetsNewColumnsAndOneSettingRow()
        Dim dsOld As New DataSet
        Dim dtConnection As DataTable = dsOld.Tables.Add("AcDBConnection")
        dtConnection.Columns.Add("AcDBConnectionID", GetType(String))
        dtConnection.Rows.Add("C1")
        dsOld.Tables.Add("AcTask").Columns.Add("AcTaskID", GetType(String))
        dsOld.Tables.Add("AcTaskFixTime").Columns.Add("AcTaskFixTimeID", GetType(String))
        Dim strFile As String = NewSettingsFile(dsOld)

        Dim myDB As SmartClientEmbeddedDB = SmartClientEmbeddedDB.Instance()
        myDB.DatasetFile = strFile
        myDB.UpgradeSchema()
        myDB.RefreshProperty()

        Dim dsNew As DataSet = myDB.MyDataset
        Assert.True(dsNew.Tables("AcDBConnection").Columns.Contains("CustomizeCustomerInsertScript"))
        Assert.Equal(String.Empty, dsNew.Tables("AcDBConnection").Rows(0)("CustomizeCustomerInsertScript"))
        Assert.True(dsNew.Tables("AcTask").Columns.Contains("TaskDescription"))
        Assert.Equal(1, dsNew.Tables("AcSetting").Rows.Count)
        Assert.Equal(String.Empty, myDB.NotificationLabel)
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub DoSaveXML_KeepsConnectionsTasksAndFixedTimesAcrossReload()
        Dim dsOld As New DataSet
        dsOld.Tables.Add("AcDBConnection").Columns.Add("AcDBConnectionID", GetType(String))
        dsOld.Tables.Add("AcTask").Columns.Add("AcTaskID", GetType(String))
        dsOld.Tables.Add("AcTaskFixTime").Columns.Add("AcTaskFixTimeID", GetType(String))
        Dim strFile As String = NewSettingsFile(dsOld)

        Dim myDB As SmartClientEmbeddedDB = SmartClientEmbeddedDB.Instance()
        myDB.DatasetFile = strFile
        myDB.UpgradeSchema()
        myDB.RefreshProperty()
        myDB.MyDataset.Tables("AcDBConnection").Rows.Add("C9")
        myDB.MyDataset.Tables("AcTask").Rows.Add("T9")
        myDB.MyDataset.Tables("AcTaskFixTime").Rows.Add("F9")
        myDB.DoSaveXML()

        Dim dsRead As New DataSet
        dsRead.ReadXml(strFile, XmlReadMode.ReadSchema)
        Assert.Equal("C9", myDB.GetDataRow_TableDBConnection("C9")("AcDBConnectionID"))
        Assert.Equal("T9", dsRead.Tables("AcTask").Rows(0)("AcTaskID"))
        Assert.Equal("F9", dsRead.Tables("AcTaskFixTime").Rows(0)("AcTaskFixTimeID"))
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub RetrieveSmartUpdaterPath_ReadsTheApplicationRow_OrGivesEmpty()
        Dim dsWith As New DataSet
        dsWith.Tables.Add("AcApplication").Columns.Add("SmartUpdaterPath", GetType(String))
        dsWith.Tables("AcApplication").Rows.Add("D:\Tools\SmartUpdater.exe")
        Dim dsWithout As New DataSet
        dsWithout.Tables.Add("AcSetting").Columns.Add("NotificationLabel", GetType(String))
        Dim strWith As String = NewSettingsFile(dsWith), strWithout As String = NewSettingsFile(dsWithout)

        Dim myDB As SmartClientEmbeddedDB = SmartClientEmbeddedDB.Instance()
        myDB.DatasetFile = strWith
        Assert.Equal("D:\Tools\SmartUpdater.exe", myDB.retrieveSmartUpdaterPath())
        myDB.DatasetFile = strWithout
        Assert.Equal(String.Empty, myDB.retrieveSmartUpdaterPath())
        File.Delete(strWith)
        File.Delete(strWithout)
    End Sub

End Class
