' Polls a SAP Business One queue table and hands each queued document event to the Avatax logic
' library, then removes or re-queues the row. Process makes sure a company connection exists
' through ConnectSBOCompany, loads settings and the retry limit, then reads rows with GetQueueList
' and passes each to ProcessDocument. Finished rows are deleted together by DeleteQueueList after
' the loop, while QueueRecordUpdate stores the raised retry count. State is shared through
' Globals: the connected company, maxRetries and DbRes, whose SQL templates are set by a
' successful connect and are needed by every queue query.
Imports SAPbobsCOM
Imports System.Configuration
Imports Valrabex.AvataxLogic
Imports System.Resources

Public Class ProcessMessages
    ''' <summary>
    ''' Stores the event log in the shared Log field, so every Log call writes to it; until this
    ''' runs, Log calls fail inside their own Try and write nothing.
    ''' </summary>
    Public Sub New(ByVal pEventLog As EventLog)
        Log.gEventLog = pEventLog
    End Sub

    Public Sub Process()
        Try
            ' A missing or disconnected company triggers a new connection; if that fails, the pass
            ' ends without touching the queue and the next call tries again.
            If Not Globals.oCompany Is Nothing Then
                If Not Globals.oCompany.Connected Then
                    If Not ConnectSBOCompany() Then
                        Exit Sub
                    End If
                End If
            Else
                'Make the DB connection
                If Not ConnectSBOCompany() Then
                    Exit Sub
                End If
            End If

            ' Reloaded on every call before GetQueueList, which puts maxRetries into its query; a
            ' missing or non-numeric MaxRetries throws here and the whole pass is logged and
            ' skipped.
            Globals.avaSettings.Load()
            Globals.maxRetries = Int32.Parse(ConfigurationManager.AppSettings("MaxRetries"))

            'Get the list of documents to process
            Dim docsIds As New List(Of Integer)
            Dim queueList As List(Of QueueRecord) = GetQueueList()
            ' Example with MaxRetries 3: a row read with retries 1 becomes 2 and, if it fails, is
            ' updated to 2; a row read with 3 becomes 4 and is deleted whatever the result.
            ' Because Or is not short-circuit, ProcessDocument still runs for a row already over
            ' the limit.
            For Each queueRecord As QueueRecord In queueList
                'Increase the number of retries for current document
                queueRecord.Retries = queueRecord.Retries + 1
                'Process current document and add it to the list of processed docs or update the number of retries if it was not processed
                If ProcessDocument(queueRecord) Or queueRecord.Retries > Globals.maxRetries Then
                    docsIds.Add(queueRecord.Id)
                Else
                    'If the document has not surpased the retry limit, the retry count will be increased in the queue
                    QueueRecordUpdate(queueRecord.Id, queueRecord.Retries)
                End If
            Next

            'Delete queue records for processed documents
            DeleteQueueList(docsIds)
        Catch ex As Exception
            ' An exception that reaches here skips DeleteQueueList, so rows handled earlier in
            ' this pass stay queued and are processed again next time.
            Log.LogError("ProcessMessages.Process", ex)
        End Try
    End Sub

    Private Function ConnectSBOCompany() As Boolean
        ConnectSBOCompany = False
        Dim errorMsg As String = ""
        Dim errorNumber As Integer
        Try
            ' Each connection uses a new Company object whose settings all come from the app
            ' config.
            Globals.oCompany = New SAPbobsCOM.Company
            Globals.oCompany.SLDServer = ConfigurationManager.AppSettings("SLDServer")
            Globals.oCompany.Server = ConfigurationManager.AppSettings("DatabaseServerName")
            ' The setting is converted implicitly to the enum, so it has to hold the enum's
            ' numeric value.
            Globals.oCompany.DbServerType = ConfigurationManager.AppSettings("DatabaseServerType")
            Globals.oCompany.DbUserName = ConfigurationManager.AppSettings("DatabaseUserName")
            Globals.oCompany.DbPassword = ConfigurationManager.AppSettings("DatabaseUserPassword")
            Globals.oCompany.LicenseServer = ConfigurationManager.AppSettings("SBOLicenseServer") & ":" & ConfigurationManager.AppSettings("SBOLicenseServerPort")


            Globals.oCompany.CompanyDB = ConfigurationManager.AppSettings("SBOCompanyDBName")
            Globals.oCompany.UserName = ConfigurationManager.AppSettings("SBOCompanyUserName")
            Globals.oCompany.Password = ConfigurationManager.AppSettings("SBOCompanyUserPassword")
            Globals.oCompany.UseTrusted = Convert.ToBoolean(ConfigurationManager.AppSettings("UseTrusted"))
            Globals.oCompany.language = BoSuppLangs.ln_English

            Log.LogData("Connecting to SAP BO Company. DB Server: " + Globals.oCompany.Server + " - ServerType: " + Globals.oCompany.DbServerType.ToString + " - DB User Name: " + Globals.oCompany.DbUserName + " - LicenseServer: " + Globals.oCompany.LicenseServer + " - Company DB: " + Globals.oCompany.CompanyDB + " - Company User: " + Globals.oCompany.UserName, EventLogEntryType.Information)
            ' Connect returns 0 on success; on failure the object is set to Nothing so the next
            ' Process call takes the Nothing branch, and the function returns its initial False.
            If (Globals.oCompany.Connect <> 0) Then
                Globals.oCompany.GetLastError(errorNumber, errorMsg)
                Log.LogData("Error Connecting to SBO. Code: " & errorNumber & ". Msg: " & errorMsg, EventLogEntryType.Warning)
                Globals.oCompany.Disconnect()
                Globals.oCompany = Nothing
                Exit Function
            End If

            ' HANA servers get the HANA resource set and every other server type the SQL one; the
            ' queue methods read their query templates from it by key.
            If Globals.oCompany.DbServerType = BoDataServerTypes.dst_HANADB Then
                Globals.DbRes = New ResourceManager("Rentevio.AvataxEventService.HANA", MyBase.GetType().Assembly)
            Else
                Globals.DbRes = New ResourceManager("Rentevio.AvataxEventService.SQL", MyBase.GetType().Assembly)
            End If

            Log.LogData("Connected to database: " & ConfigurationManager.AppSettings("DatabaseServerName") & "\" & ConfigurationManager.AppSettings("SBOCompanyDBName") & vbCrLf & "Service version: " & Me.GetType().Assembly.GetName().Version.ToString() & vbCrLf & "Post Created Invoices To Avatax: " & ConfigurationManager.AppSettings("PostCreatedInvoicesToAvatax"), EventLogEntryType.Information)

            ' The library is only initialised once the connection has succeeded.
            Valrabex.AvataxLogic.Globals.Init(Globals.oCompany)
            ConnectSBOCompany = True
        Catch ex As Exception
            Log.LogError("ProcessMessages.ConnectSBOCompany", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the source app is excluded, otherwise the Avatax result; it returns False
    ''' when the event document is not to be processed or an exception occurs, so the row's retry
    ''' count grows.
    ''' </summary>
    Private Function ProcessDocument(ByVal record As QueueRecord) As Boolean
        Dim eventService As New AvataxBiz
        Dim eventDocument As New SapEventDocumentVO
        ' Called outside the Try, so a missing ExcludeApps setting throws into Process and ends
        ' the pass.
        Dim appListToExclude As List(Of String) = GetAppListToExclude()
        Try
            eventDocument.ObjectType = record.ObjectType
            eventDocument.TransactionType = record.TranType
            eventDocument.KeysList = record.KeyCols
            eventDocument.ValuesList = record.ColVals
            eventDocument.SourceApplication = record.AppName

            'Set DocEntry
            If eventDocument.KeysList = "DocEntry" Then
                eventDocument.DocEntry = eventDocument.ValuesList
            End If

            ' Both sides are trimmed and lowercased, and AppName has already been cut to its file
            ' name by GetQueueList.
            If appListToExclude.Contains(record.AppName.Trim.ToLower) Then
                Log.gEventLog.WriteEntry(String.Format("Document type {0}. Entry {1}. Was created by App {2} which is configured not to be processed by AES", record.ObjectType, record.ColVals, record.AppName), EventLogEntryType.Information)
                ProcessDocument = True
                Exit Function
            End If
            ' When Process is False the function keeps its default False.
            If eventDocument.Process Then
                ProcessDocument = eventService.ProcessDocument(eventDocument)
            End If
        Catch ex As Exception
            Log.LogError("ProcessMessages.ProcessDocument", ex)
            ProcessDocument = False
        End Try
    End Function

    ''' <summary>Get the list to AddOns to exclude from  config file.</summary>
    ''' <returns>List of AddOns to exclude</returns>
    Private Function GetAppListToExclude() As List(Of String)
        ' Example: "AppA; appB" gives "appa" and "appb"; an empty setting gives a list with one
        ' empty string.
        Dim appList As String = ConfigurationManager.AppSettings("ExcludeApps")
        Dim apps As String() = appList.Split(";")
        Dim list As New List(Of String)
        For Each app In apps
            list.Add(app.Trim.ToLower)
        Next
        Return list
    End Function

    Private Shared Function GetQueueList() As List(Of QueueRecord)
        Dim respList As New List(Of QueueRecord)
        Dim oRs As Recordset = Nothing
        Try
            oRs = Globals.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' The QueueGetTop template gets the retry limit as its {0} argument.
            Dim sql As String = String.Format(Globals.DbRes.GetString("QueueGetTop"), Globals.maxRetries)
            oRs.DoQuery(sql)
            oRs.MoveFirst()
            Do While Not oRs.EoF
                Dim record As New QueueRecord
                record.AppName = oRs.Fields.Item("app_name").Value.ToString.Trim
                record.ColVals = oRs.Fields.Item("list_of_cols_val_tab_del").Value.ToString.Trim
                record.Id = oRs.Fields.Item("ID").Value.ToString.Trim
                record.KeyCols = oRs.Fields.Item("list_of_key_cols_tab_del").Value.ToString.Trim
                record.ObjectType = oRs.Fields.Item("object_type").Value.ToString.Trim
                record.Retries = oRs.Fields.Item("retries").Value.ToString.Trim
                record.TranType = oRs.Fields.Item("transaction_type").Value.ToString.Trim
                ' Example: "C:\Apps\MyAddOn.exe" becomes "MyAddOn.exe" and then "MyAddOn"; an
                ' extension is only removed when the name had a backslash.
                If record.AppName.Contains("\") Then
                    record.AppName = record.AppName.Substring(record.AppName.LastIndexOf("\") + 1, record.AppName.Length - record.AppName.LastIndexOf("\") - 1)
                    If record.AppName.Contains(".") Then
                        record.AppName = record.AppName.Substring(0, record.AppName.LastIndexOf("."))
                    End If
                End If
                respList.Add(record)
                oRs.MoveNext()
            Loop

            GetQueueList = respList
        Catch ex As Exception
            Log.LogError("GetQueueList", ex)
            ' On error the rows read before the failure are still returned and processed.
            GetQueueList = respList
        Finally
            ' The recordset is released in every case, even when the query fails.
            Globals.Util_ReleaseObject(oRs)
        End Try
    End Function

    Private Shared Sub DeleteQueueList(ByVal ids As List(Of Integer))
        Dim oRs As Recordset = Nothing
        Dim sql As String
        Try
            oRs = Globals.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' One delete query per id through the same recordset; an error stops the remaining
            ' deletes, and those rows are processed again next pass.
            For Each Id As Integer In ids
                sql = String.Format(Globals.DbRes.GetString("QueueDelete"), Id)
                oRs.DoQuery(sql)
            Next
        Catch ex As Exception
            Log.LogError("DeleteQueueList", ex)
        Finally
            Globals.Util_ReleaseObject(oRs)
        End Try

    End Sub
    Private Shared Sub QueueRecordUpdate(ByVal id As Integer, ByVal retries As Integer)
        Dim oRs As Recordset = Nothing
        Dim sql As String
        Try
            oRs = Globals.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' The QueueRecordUpdate template takes the id as {0} and the retry count as {1}.
            sql = String.Format(Globals.DbRes.GetString("QueueRecordUpdate"), id, retries)
            oRs.DoQuery(sql)
        Catch ex As Exception
            Log.LogError("QueueRecordUpdate", ex)
        Finally
            Globals.Util_ReleaseObject(oRs)
        End Try
    End Sub
End Class

Public Class Log
#Region "Props"
    Public Shared gEventLog As EventLog
#End Region

#Region "Methods"
    Public Shared Sub LogError(ByVal pSource As String, ByVal pEx As Exception)
        Try
            ' Writes only when the Log setting is "true" in any case; a missing setting or a write
            ' error is swallowed, so logging never breaks the caller.
            If ConfigurationManager.AppSettings("Log").ToLower = "true" Then
                gEventLog.WriteEntry(pSource + " /Source/" + pEx.Source + ". Message " + pEx.Message + ". Stack " + pEx.StackTrace + ". Data " + pEx.Data.ToString, EventLogEntryType.Error)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Logs a message.</summary>
    ''' <param name="pData">Message to log.</param>
    ''' <param name="pType">Event type.</param>
    Public Shared Sub LogData(ByVal pData As String, ByVal pType As EventLogEntryType)
        Try
            If ConfigurationManager.AppSettings("Log").ToLower = "true" Then
                gEventLog.WriteEntry(pData, pType)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
''' <summary>
''' Every field is a string; Process converts Id and Retries to numbers implicitly when it counts
''' retries and collects ids.
''' </summary>
Public Class QueueRecord
    Public Property Id As String
    Public Property ObjectType As String
    Public Property KeyCols As String
    Public Property Time As String
    Public Property TranType As String
    Public Property AppName As String
    Public Property ColVals As String
    Public Property Retries As String
End Class
