' Shared helpers that read single values for AvaTax from the SAP Business One company through DI
' API recordsets, using SQL templates fetched from DbRes and filled in with String.Format. Most
' methods follow one pattern: get a Recordset from the shared oCompany, run the query, read a
' field of the first row, and release the recordset in Finally. Errors are logged through
' Log.LogError and turned into Nothing, False or an empty string, depending on the method.
' Defaults come from the shared avaSettings. CheckDocumentUsesAvataxDI instead scans a loaded
' document's lines and then its expenses for the AvaTax tax code.
Imports Avalara.AvaTax.Adapter.AddressService

Public Class AvataxCommonBiz

    Public Shared Function GetBpField(field As String, cardCode As String) As String
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String
        Try
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Only cardCode has its single quotes doubled to fit inside a quoted SQL literal;
            ' field is put into the template as given.
            sSql = String.Format(DbRes.GetString("OCRDGetField"), field, Replace(cardCode, "'", "''"))
            oRs.DoQuery(sSql)
            ' No matching row gives an empty string, but an exception gives Nothing, so callers
            ' can tell the two apart.
            If oRs.RecordCount < 1 Then Return ""
            Return oRs.Fields.Item(0).Value.ToString.Trim

        Catch ex As Exception
            Log.LogError("GetBpField", ex)
            Return Nothing
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

    Public Shared Function CompanyUseBranches() As Boolean
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String
        Try
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sSql = DbRes.GetString("CompanyUseBranches")
            oRs.DoQuery(sSql)

            ' The first row is read without checking RecordCount; any error ends in the Catch and
            ' reads as "branches off".
            If oRs.Fields.Item("MltpBrnchs").Value.ToString.Trim.ToUpper = "Y" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Log.LogError("CompanyUseBranches", ex)
            Return False
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

    Public Shared Function ItemGetSendCode(pItemCode As String) As String
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String = ""
        Try
            ' When the setting names ItemCode itself, no query is run and the item code is
            ' returned unchanged.
            If avaSettings.ItemCodeField = "ItemCode" Then Return pItemCode
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sSql = String.Format(DbRes.GetString("ItemGetField"), avaSettings.ItemCodeField, Replace(pItemCode, "'", "''"))
            oRs.DoQuery(sSql)
            ' Unlike GetBpField, a missing item returns Nothing here, not an empty string.
            If oRs.RecordCount < 1 Then Return Nothing
            Return oRs.Fields.Item(0).Value.ToString.Trim

        Catch ex As Exception
            Log.LogError("ItemGetField", ex)
            Return Nothing
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

    Public Shared Function GetFreightForBranch(BPLId As String) As String
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String
        Dim freightName As String
        Try

            ' A Nothing BPLId throws on Trim and ends in the Catch, returning Nothing rather than
            ' the default freight code.
            If BPLId.Trim = "" Then
                Return avaSettings.avataxFreightCode
            End If
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sSql = String.Format(DbRes.GetString("FreightForBranchGet"), Replace(BPLId, "'", "''"))
            oRs.DoQuery(sSql)
            ' The default freight code is used both when the branch has no row and when its
            ' U_ExpnsName is blank. Only an exception yields Nothing.
            If oRs.RecordCount < 1 Then Return avaSettings.avataxFreightCode

            freightName = oRs.Fields.Item("U_ExpnsName").Value.ToString.Trim
            If freightName = "" Then
                Return avaSettings.avataxFreightCode
            End If

            Return freightName

        Catch ex As Exception
            Log.LogError("GetFreightForBranch", ex)
            Return Nothing
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function


    ''' <summary>
    ''' Without a default ship-to row this returns Nothing and sets succeed to False. logMissing
    ''' only decides whether that case is logged.
    ''' </summary>
    Public Shared Function GetBpDefaultShipToAddress(cardCode As String, Optional ByVal logMissing As Boolean = True, Optional ByRef succeed As Boolean = True) As Address
        Dim newAddress As New Address
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String
        Try
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sSql = String.Format(DbRes.GetString("GetBPDefaultShipToAddress"), Replace(cardCode, "'", "''"))
            oRs.DoQuery(sSql)
            If oRs.RecordCount < 1 Then
                If logMissing Then
                    Log.LogData(String.Format("BP {0} doesn't have a default ship-to address. Cannot load", cardCode), EventLogEntryType.Error)
                End If
                succeed = False
                Return Nothing
            End If
            ' Only five Address properties are filled: State goes to Region, ZipCode to PostalCode
            ' and Street to Line1. Other lines stay unset.
            newAddress.City = oRs.Fields.Item("City").Value.ToString.Trim
            newAddress.Region = oRs.Fields.Item("State").Value.ToString.Trim
            newAddress.Country = oRs.Fields.Item("Country").Value.ToString.Trim
            newAddress.PostalCode = oRs.Fields.Item("ZipCode").Value.ToString.Trim
            newAddress.Line1 = oRs.Fields.Item("Street").Value.ToString.Trim
            succeed = True
            Return newAddress
        Catch ex As Exception
            Log.LogError("GetBpDefaultShipToAddress", ex)
            succeed = False
            Return Nothing
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

    Public Shared Function GetTaxAccountData(dataType As String) As String
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim sSql As String
        Try
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sSql = DbRes.GetString("GetTaxAccountData")
            oRs.DoQuery(sSql)

            If oRs.RecordCount < 1 Then
                Log.LogData("Settings for AvaTax not found. Restart the add-on.", EventLogEntryType.Error)
            Else
                ' The value is lowercased before it is returned, so for example "_SYS00000123"
                ' comes back as "_sys00000123". A blank value is logged but still returned as an
                ' empty string.
                If oRs.Fields.Item(dataType).Value.ToString.Trim.ToLower = "" Then
                    Log.LogData("Tax account not defined in Avatax settings.", EventLogEntryType.Error)
                End If
                Return oRs.Fields.Item(dataType).Value.ToString.Trim.ToLower
            End If

        Catch ex As Exception
            Log.LogError("GetTaxAccountData", ex)
        Finally
            Util_ReleaseObject(oRs)
        End Try
        ' This line is reached when no settings row exists or the query fails. Either way the
        ' caller gets an empty string.
        Return ""
    End Function

    Public Shared Function CheckDocumentUsesAvataxDI(pTargetDoc As SAPbobsCOM.Documents) As Boolean
        Try
            Dim i As Integer
            Dim taxCode As String = avaSettings.avataxTaxCode
            Dim foundOne As Boolean = False
            For i = 0 To pTargetDoc.Lines.Count - 1
                pTargetDoc.Lines.SetCurrentLine(i)
                ' The comparison is case-sensitive, and only the document's code is trimmed. A
                ' line code of "AVATAX " matches a setting of "AVATAX", but "avatax" does not.
                If String.Compare(pTargetDoc.Lines.TaxCode.Trim, taxCode) = 0 Then
                    foundOne = True
                    Exit For
                End If
            Next
            ' Expenses are scanned only when no item line matched. The first match on either list
            ' ends the search.
            If Not foundOne Then
                For i = 0 To pTargetDoc.Expenses.Count - 1
                    pTargetDoc.Expenses.SetCurrentLine(i)
                    If String.Compare(pTargetDoc.Expenses.TaxCode.Trim, taxCode) = 0 Then
                        foundOne = True
                        Exit For
                    End If
                Next
            End If

            Return foundOne

        Catch ex As Exception
            Log.LogError("CheckDocumentUsesAvataxDI", ex)
            Return False
        End Try

    End Function

End Class
