Imports Xunit

''' <summary>
''' The program's core rules that need neither WPF nor a database: its encryption with its own keys,
''' the data-set checks that every query result goes through, and a statement that cannot reach a
''' database.
''' </summary>
Public Class CoreRulesTests

    <Fact>
    Public Sub Encryption_RoundTripsWithTheProgramsKeys()
        Dim sSecret As String = "Handler ADM – Ünïcode & *fields*:20240101"
        Dim sCipher As String = Encryption.Encrypt(sSecret)
        Assert.NotEqual(sSecret, sCipher)
        Assert.Equal(sSecret, Encryption.Decrypt(sCipher))
    End Sub

    <Fact>
    Public Sub Encryption_TextEncryptedWithAnotherPassPhraseDecryptsToNothing()
        Dim sCipher As String = Encryption.Encrypt("licence", "another pass phrase", "SALT_PLACEHOLDER")
        Assert.Equal(String.Empty, Encryption.Decrypt(sCipher))
    End Sub

    <Fact>
    Public Sub DataSetChecks_AcceptOnlyWhatIsThere()
        Assert.False(DBCode.HasDataSetTables(Nothing))
        Dim oDS As New DataSet
        Assert.False(DBCode.HasDataSetTables(oDS))
        Dim oTable As DataTable = oDS.Tables.Add("Matters")
        oTable.Columns.Add("MatterCode")
        Assert.True(DBCode.HasDataSetTables(oDS))
        Assert.False(DBCode.HasTableRows(oTable))
        oTable.Rows.Add("M1/1")
        Assert.True(DBCode.HasTableRows(oTable))
        Assert.True(DBCode.HasTableColumn(oTable, "mattercode"))
        Assert.False(DBCode.HasTableColumn(oTable, "ClientCode"))
        Assert.False(DBCode.HasTableColumn(Nothing, "MatterCode"))
    End Sub

    <Fact>
    Public Sub Statement_WithoutADatabaseGivesNothing()
        Assert.Null(DBCode.FillDataSetWithoutTransactionStayConnected("GetCurrentMatterHeader", "M1/1"))
        Assert.Equal(0, DBCode.ExecuteNonQueryStayConnected("SetUserSettings", "ADM", "ClosePrompt", "False"))
    End Sub

End Class
