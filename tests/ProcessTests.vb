Imports SAPbobsCOM

Public Class ProcessTests
    Private ReadOnly processor As ProcessMessages

    Public Sub New()
        ' Reset runs first so each test starts from the same company data.
        TestCompany.Reset()
        processor = New ProcessMessages(New EventLog("Rentevio", ".", "Avatax Event Service"))
    End Sub

    ''' <summary>
    ''' Queues an added-document event in the shape the processor reads: the key column is DocEntry
    ''' and the entry number goes in list_of_cols_val_tab_del as text.
    ''' </summary>
    Private Shared Sub Queue(objectType As String, docEntry As String, Optional appName As String = "C:\SAP\SAP Business One.exe", Optional retries As Integer = 0)
        Execute("SBO_TEST", "INSERT INTO ""AVATAX_EVENT_QUEUE"" (""object_type"", ""transaction_type"", ""list_of_key_cols_tab_del"", " &
                """list_of_cols_val_tab_del"", ""app_name"", ""retries"") VALUES (@p0, 'A', 'DocEntry', @p1, @p2, @p3)", objectType, docEntry, appName, retries)
    End Sub

    Private Shared Function Query(sql As String) As Object
        Return Execute("SBO_TEST", sql)
    End Function

    <Fact>
    Public Sub QueuedInvoiceGetsItsTaxOnTheBranchFreightWithEachJurisdiction()
        Queue("13", "1")
        processor.Process()
        ' 100, 50 and the freight 20 at NY's 4% state, 4.5% city and 0.375% special rates, each rounded to cents.
        Assert.Equal(15.1D, CDec(Query("SELECT ""LineTotal"" FROM ""INV3"" WHERE ""DocEntry"" = 1 AND ""ExpnsCode"" = 3")))
        ' U_TaxCou stays 0, as the 15.10 is made of the three other jurisdictions only.
        Assert.Equal("6.800000 7.650000 0.650000 0.000000", Query("SELECT concat_ws(' ', ""U_TaxSta"", ""U_TaxCty"", ""U_TaxSpc"", ""U_TaxCou"") FROM ""OINV"" WHERE ""DocEntry"" = 1"))
        Assert.Equal(0L, Query("SELECT count(*) FROM ""AVATAX_EVENT_QUEUE"""))
        ' Committed because the invoice is sent with Commit set, and the adapter reports that
        ' status back.
        Assert.Contains(Messages(), Function(m) m.StartsWith("Document type 13. Entry 1. Tax 15") AndAlso m.EndsWith("Committed"))
    End Sub

    <Fact>
    Public Sub QueuedOrderGetsItsTaxOnTheTaxItemWithTheHanaQueries()
        ' Server type 9 is HANA in the DI enum, which selects the HANA query resources checked
        ' below.
        SetSetting("DatabaseServerType", "9")
        Query("UPDATE ""@AVATAX_SETTINGS"" SET ""U_useaddex"" = '2'")
        Queue("17", "1")
        processor.Process()
        Assert.Equal("Rentevio.AvataxEventService.HANA", Globals.DbRes.BaseName)
        ' The tax item gets Quantity 1 and the total tax 5.33 as Price, and the stub's Price
        ' setter makes LineTotal 1 × 5.33.
        Assert.Equal("1.000000 5.330000 5.330000", Query("SELECT concat_ws(' ', ""Quantity"", ""Price"", ""LineTotal"") FROM ""RDR1"" WHERE ""DocEntry"" = 1 AND ""ItemCode"" = 'AVATAXITEM'"))
        Assert.Equal(2.4D, CDec(Query("SELECT ""U_TaxSta"" FROM ""ORDR"" WHERE ""DocEntry"" = 1")))
        Assert.Equal(0L, Query("SELECT count(*) FROM ""AVATAX_EVENT_QUEUE"""))
        ' Temporary because sales orders are sent as SalesOrder documents and never committed.
        Assert.Contains(Messages(), Function(m) m.StartsWith("Document type 17. Entry 1. Tax 5") AndAlso m.EndsWith("Temporary"))
    End Sub

    <Fact>
    Public Sub DocumentsWithoutShipToOrEnabledStateOrAvataxCodeGetNoTax()
        Queue("13", "2")
        Queue("13", "3")
        Queue("13", "4")
        processor.Process()
        ' No ship-to fails and is tried again; a state that is not enabled or no AvaTax tax code is done, with nothing written.
        Assert.Equal("2 1", Query("SELECT string_agg(concat_ws(' ', ""list_of_cols_val_tab_del"", ""retries""), ',') FROM ""AVATAX_EVENT_QUEUE"""))
        ' Documents 3 and 4 get no tax expense row, as neither reached the write step.
        Assert.Equal(0L, Query("SELECT count(*) FROM ""INV3"" WHERE ""DocEntry"" IN (3, 4)"))
        Assert.Contains("BP C3 doesn't have a default ship-to address. Cannot load", Messages())
    End Sub

    <Fact>
    Public Sub FailingRowCountsItsRetriesAndIsDeletedOncePastMaxRetries()
        ' Starts at 2 retries: one failing run (entry 99 is not found) makes it 3, and the next
        ' run deletes the row instead of counting further.
        Queue("13", "99", retries:=2)
        processor.Process()
        Assert.Equal(3, Query("SELECT ""retries"" FROM ""AVATAX_EVENT_QUEUE"""))
        processor.Process()
        Assert.Equal(0L, Query("SELECT count(*) FROM ""AVATAX_EVENT_QUEUE"""))
        Assert.Contains("Document type 13. Entry 99 not found", Messages())
    End Sub

    <Fact>
    Public Sub RowFromAnExcludedAppIsDeletedUnprocessed()
        Queue("13", "1", "C:\Tools\DataTransferWorkbench.exe")
        ' The row goes without processing, so invoice 1 keeps its single freight expense and gets
        ' no tax expense.
        processor.Process()
        Assert.Equal(0L, Query("SELECT count(*) FROM ""AVATAX_EVENT_QUEUE"""))
        Assert.Equal(1L, Query("SELECT count(*) FROM ""INV3"" WHERE ""DocEntry"" = 1"))
        Assert.Contains(Messages(), Function(m) m.EndsWith("which is configured not to be processed by AES"))
    End Sub

    <Fact>
    Public Sub RefusedConnectIsLoggedAndTriedAgainOnTheNextRun()
        ' A wrong password makes the stub's Connect fail with code -1; the company stays unset and
        ' a later run connects once the password is right.
        SetSetting("DatabaseUserPassword", "wrong")
        processor.Process()
        Assert.Null(Globals.oCompany)
        Assert.Contains(Messages(), Function(m) m.StartsWith("Error Connecting to SBO. Code: -1"))
        SetSetting("DatabaseUserPassword", "sboadmin")
        processor.Process()
        Assert.True(Globals.oCompany.Connected)
    End Sub

    <Fact>
    Public Sub SettingsAreLoadedEachRun()
        processor.Process()
        Dim settings = Globals.avaSettings
        Assert.Equal({"USD", "EUR", "Freight", "AVATAX"}, {settings.systemCurrency, settings.mainCurrency, settings.avataxMode, settings.avataxTaxCode})
        Assert.Equal({"US,NY", "US,CA"}, settings.enablestates.Cast(Of String))
        ' 3 is the expense code that the first test's tax lands on.
        Assert.Equal(3, settings.freightExpenseCodes("Branch Tax"))
        ' "y" counts for U_sdfreig, which is upper-cased; U_linetax takes only "Y".
        Assert.True(settings.sendFreight)
        Assert.False(settings.mustSaveLineInfo)
        ' The check below reads the settings object taken before this run, so the new state list
        ' must show through that earlier reference.
        Query("DELETE FROM ""@AVATAX_STATES"" WHERE ""U_StatC"" = 'CA'")
        processor.Process()
        Assert.Equal({"US,NY"}, settings.enablestates.Cast(Of String))
    End Sub

    <Theory>
    <InlineData("10")>
    <InlineData("9")>
    Public Sub CompanyLookUpsAnswerFromBothQuerySets(serverType As String)
        ' 9 picks the HANA queries, as the order test shows, and 10 the other set, so each look-up
        ' is checked against both.
        SetSetting("DatabaseServerType", serverType)
        processor.Process()
        Assert.Equal("Customer NY", AvataxCommonBiz.GetBpField("CardName", "C1"))
        ' An unknown business partner gives an empty string, not Nothing.
        Assert.Equal("", AvataxCommonBiz.GetBpField("CardName", "C9"))
        Assert.Equal("WIDGET", AvataxCommonBiz.ItemGetSendCode("A1"))
        Assert.True(AvataxCommonBiz.CompanyUseBranches())
        ' A branch without its own freight name, or no branch, takes the configured freight.
        Assert.Equal({"Branch Tax", "Sales Tax", "Sales Tax"}, {AvataxCommonBiz.GetFreightForBranch("1"), AvataxCommonBiz.GetFreightForBranch("2"), AvataxCommonBiz.GetFreightForBranch(" ")})
        Dim address = AvataxCommonBiz.GetBpDefaultShipToAddress("C1")
        Assert.Equal("1 Broadway New York NY 10004 US", String.Join(" ", address.Line1, address.City, address.Region, address.PostalCode, address.Country))
        Dim succeed As Boolean
        ' A partner without a default ship-to gives Nothing and sets succeed to False.
        Assert.Null(AvataxCommonBiz.GetBpDefaultShipToAddress("C3", False, succeed))
        Assert.False(succeed)
        Assert.Equal("tax01", AvataxCommonBiz.GetTaxAccountData("U_TaxAcct"))
        ' Invoice 5 has the AvaTax tax code only on its expense; invoice 4 nowhere.
        Dim invoice As Documents = Globals.oCompany.GetBusinessObject(BoObjectTypes.oInvoices)
        invoice.GetByKey(5)
        ' CheckDocumentUsesAvataxDI counts the expenses' tax codes as well as the lines'.
        Assert.True(AvataxCommonBiz.CheckDocumentUsesAvataxDI(invoice))
        ' A fresh object is taken because the stub's GetByKey adds rows onto those already loaded.
        invoice = Globals.oCompany.GetBusinessObject(BoObjectTypes.oInvoices)
        invoice.GetByKey(4)
        Assert.False(AvataxCommonBiz.CheckDocumentUsesAvataxDI(invoice))
    End Sub

    <Fact>
    Public Sub NothingIsLoggedWithLogOff()
        SetSetting("Log", "false")
        Queue("13", "1")
        processor.Process()
        Assert.Equal(15.1D, CDec(Query("SELECT ""LineTotal"" FROM ""INV3"" WHERE ""DocEntry"" = 1 AND ""ExpnsCode"" = 3")))
        ' With logging off the tax is still saved, at the same 15.10 as the first test, and
        ' nothing reaches the log.
        Assert.Empty(Messages())
    End Sub
End Class
