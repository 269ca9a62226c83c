Imports System.Configuration
Imports SAPbobsCOM
Imports Avalara.AvaTax.Adapter
Imports Avalara.AvaTax.Adapter.TaxService
Imports Rentevio.AvataxEventService

Namespace Global.Valrabex.AvataxLogic
    ''' <summary>Keeps the connected company that the logic works through.</summary>
    Public Module Globals
        Public oCompany As SAPbobsCOM.Company

        ''' <summary>
        ''' Only stores the reference; it neither opens nor checks the connection, so the caller
        ''' connects the company first.
        ''' </summary>
        Public Sub Init(company As SAPbobsCOM.Company)
            oCompany = company
        End Sub
    End Module

    ''' <summary>A document event read from the queue.</summary>
    Public Class SapEventDocumentVO
        Public Property ObjectType As String
        Public Property TransactionType As String
        Public Property KeysList As String
        Public Property ValuesList As String
        Public Property SourceApplication As String
        Public Property DocEntry As Integer

        ''' <summary>True for an added ("A") A/R invoice (13) or sales order (17), the documents whose tax is calculated.</summary>
        Public ReadOnly Property Process As Boolean
            Get
                ' The comparisons are exact and case-sensitive: TransactionType "A" with
                ' ObjectType "13" gives True, while "a", "U" or ObjectType "14" give False.
                Return TransactionType = "A" AndAlso (ObjectType = "13" OrElse ObjectType = "17")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Has no fields, so each ProcessDocument call stands alone: it loads the document, sends one
    ''' GetTax request built from its taxed lines and expenses, then writes the tax back and saves
    ''' the document.
    ''' </summary>
    Public Class AvataxBiz
        ''' <summary>
        ''' Has AvaTax calculate the document's tax and writes it onto the document, by the AvaTax mode. Returns True
        ''' when done or when there is nothing to calculate, False when it failed.
        ''' </summary>
        Public Function ProcessDocument(pEvent As SapEventDocumentVO) As Boolean
            Dim oDoc As Documents = Nothing
            ' Starts every log message for this document, e.g. "Document type 13. Entry 1", and
            ' the tests match on that text.
            Dim docName As String = String.Format("Document type {0}. Entry {1}", pEvent.ObjectType, pEvent.DocEntry)
            Try
                Dim isInvoice As Boolean = pEvent.ObjectType = "13"
                ' Any ObjectType other than "13" loads a sales order, so callers filter events
                ' with Process first.
                oDoc = oCompany.GetBusinessObject(If(isInvoice, BoObjectTypes.oInvoices, BoObjectTypes.oOrders))
                ' From here on, False means the document failed, while the early True returns
                ' below mean there is nothing to calculate.
                If Not oDoc.GetByKey(pEvent.DocEntry) Then
                    Log.LogData(docName & " not found", EventLogEntryType.Error)
                    Return False
                End If
                If Not AvataxCommonBiz.CheckDocumentUsesAvataxDI(oDoc) Then Return True
                Dim shipTo = AvataxCommonBiz.GetBpDefaultShipToAddress(oDoc.CardCode)
                If shipTo Is Nothing Then Return False
                ' enablestates holds "Country,Region" pairs such as "US,NY"; the match is exact,
                ' so a US/NY ship-to is taxed and a US/TX one returns True untouched.
                If Not avaSettings.enablestates.Contains(shipTo.Country & "," & shipTo.Region) Then Return True

                ' The expense that carries the tax in Freight mode; it is not sent as a line.
                Dim taxExpenseCode As Integer = -1
                If avaSettings.avataxMode = "Freight" Then
                    Dim freightName As String = avaSettings.avataxFreightCode
                    If avaSettings.UseFreightByBranch AndAlso AvataxCommonBiz.CompanyUseBranches() Then
                        freightName = AvataxCommonBiz.GetFreightForBranch(oDoc.BPL_IDAssignedToInvoice)
                    End If
                    ' A freight name missing from freightExpenseCodes throws KeyNotFoundException,
                    ' which the Catch turns into False.
                    taxExpenseCode = avaSettings.freightExpenseCodes(freightName)
                End If

                ' DocCode joins type and entry, e.g. "13-1". Only invoices are committed, and only
                ' when the app setting reads True; a missing key converts to False, while text
                ' other than True or False throws and ends in False.
                Dim request As New GetTaxRequest With {
                    .CompanyCode = avaSettings.companyCode,
                    .DocCode = pEvent.ObjectType & "-" & pEvent.DocEntry,
                    .DocDate = oDoc.DocDate,
                    .CustomerCode = If(avaSettings.CustomerCodeField = "", oDoc.CardCode, AvataxCommonBiz.GetBpField(avaSettings.CustomerCodeField, oDoc.CardCode)),
                    .DestinationAddress = shipTo,
                    .DocType = If(isInvoice, DocumentType.SalesInvoice, DocumentType.SalesOrder),
                    .Commit = isInvoice AndAlso Convert.ToBoolean(ConfigurationManager.AppSettings("PostCreatedInvoicesToAvatax"))}
                For i = 0 To oDoc.Lines.Count - 1
                    oDoc.Lines.SetCurrentLine(i)
                    If oDoc.Lines.TaxCode.Trim = avaSettings.avataxTaxCode Then
                        request.Lines.Add(New Line With {.No = request.Lines.Count + 1, .ItemCode = AvataxCommonBiz.ItemGetSendCode(oDoc.Lines.ItemCode),
                                          .Qty = oDoc.Lines.Quantity, .Amount = oDoc.Lines.LineTotal})
                    End If
                Next
                If avaSettings.sendFreight Then
                    For i = 0 To oDoc.Expenses.Count - 1
                        oDoc.Expenses.SetCurrentLine(i)
                        ' Leaves out the expense that holds the tax, so a document processed again
                        ' doesn't have its earlier tax taxed.
                        If oDoc.Expenses.TaxCode.Trim = avaSettings.avataxTaxCode AndAlso oDoc.Expenses.ExpenseCode <> taxExpenseCode Then
                            request.Lines.Add(New Line With {.No = request.Lines.Count + 1, .ItemCode = oDoc.Expenses.ExpenseCode, .Qty = 1, .Amount = oDoc.Expenses.LineTotal})
                        End If
                    Next
                End If

                Dim taxSvc As New TaxSvc With {.Url = avaSettings.accountURL, .Account = avaSettings.accountNumber, .License = avaSettings.accountLicenseCode}
                Dim result As GetTaxResult = taxSvc.GetTax(request)
                ' On failure nothing is written to the document; each AvaTax message is logged.
                If result.ResultCode <> SeverityLevel.Success Then
                    For Each message In result.Messages
                        Log.LogData(docName & ". AvaTax: " & message.Summary, EventLogEntryType.Error)
                    Next
                    Return False
                End If

                Dim found As Boolean = False
                ' Reuses the tax expense if the document has one, else adds it; either way that
                ' row is left current (by Exit For or by Add), so the LineTotal write lands on it.
                If avaSettings.avataxMode = "Freight" Then
                    For i = 0 To oDoc.Expenses.Count - 1
                        oDoc.Expenses.SetCurrentLine(i)
                        If oDoc.Expenses.ExpenseCode = taxExpenseCode Then found = True : Exit For
                    Next
                    If Not found Then
                        oDoc.Expenses.Add()
                        oDoc.Expenses.ExpenseCode = taxExpenseCode
                    End If
                    oDoc.Expenses.LineTotal = result.TotalTax
                ElseIf avaSettings.avataxMode = "Item" Then
                    For i = 0 To oDoc.Lines.Count - 1
                        oDoc.Lines.SetCurrentLine(i)
                        If oDoc.Lines.ItemCode = avaSettings.avataxLineItem Then found = True : Exit For
                    Next
                    If Not found Then
                        oDoc.Lines.Add()
                        oDoc.Lines.ItemCode = avaSettings.avataxLineItem
                    End If
                    oDoc.Lines.Quantity = 1
                    oDoc.Lines.Price = result.TotalTax
                End If
                ' Sums each jurisdiction's tax over all lines, e.g. state 4.00 + 2.00 + 0.80 =
                ' 6.80; a jurisdiction absent from the result leaves its user field as stored.
                If avaSettings.discriminateTaxes Then
                    Dim taxes As New Dictionary(Of JurisdictionType, AvataxDiscriminateTaxVO)
                    For Each taxLine In result.TaxLines
                        For Each detail In taxLine.TaxDetails
                            If Not taxes.ContainsKey(detail.JurisType) Then taxes.Add(detail.JurisType, New AvataxDiscriminateTaxVO With {.Jurisdiction = detail.JurisType})
                            taxes(detail.JurisType).Tax += detail.Tax
                        Next
                    Next
                    For Each tax In taxes.Values
                        ' A user field name the document lacks throws, ending in False with
                        ' nothing saved.
                        oDoc.UserFields.Fields.Item(New AvataxJuriType().GetMyUdf(tax.Jurisdiction)).Value = tax.Tax
                    Next
                End If

                If oDoc.Update() <> 0 Then
                    Dim errorNumber As Integer
                    Dim errorMsg As String = ""
                    ' Read straight after the failed Update so the error is the one it left.
                    oCompany.GetLastError(errorNumber, errorMsg)
                    Log.LogData(docName & ". Error saving the tax. Code: " & errorNumber & ". Msg: " & errorMsg, EventLogEntryType.Error)
                    Return False
                End If
                Log.LogData(docName & ". Tax " & result.TotalTax & " saved. AvaTax document status: " & result.DocStatus.ToString, EventLogEntryType.Information)
                Return True
            Catch ex As Exception
                Log.LogError("AvataxBiz.ProcessDocument", ex)
                Return False
            Finally
                ' Runs on every return, early ones included, so the document object is released
                ' however the call ends.
                Util_ReleaseObject(oDoc)
            End Try
        End Function
    End Class
End Namespace
