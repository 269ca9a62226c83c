' Loads one shared set of integration settings from the company database into avaSettings through
' the globally held company connection, and provides a helper that releases the COM recordsets it
' uses. SettingsVO.Load runs three queries on one recordset, taken from DbRes by key: a currency
' row, a list of country and state pairs, and a single settings row. Load also calls
' getFreightExpenseCodes, which uses a second recordset. oCompany and DbRes must both be assigned
' before Load is called, because every query goes through them. BPAddressVO and LineMap are plain
' value holders with no logic of their own.
Imports SAPbobsCOM
Imports System.Runtime.InteropServices
''' <summary>
''' What the processing shares: the connected company, the query set that its server type takes, the retry limit
''' and the one set of integration settings.
''' </summary>
Public Module Globals
    ''' <summary>
    ''' Both Load and getFreightExpenseCodes create recordsets from this connection, so it must be
    ''' set and connected before avaSettings.Load runs; if it is Nothing, the call fails inside
    ''' Load's Try and is only logged.
    ''' </summary>
    Public oCompany As SAPbobsCOM.Company
    ''' <summary>
    ''' Each key looked up here returns SQL text that is passed unchanged to DoQuery; Load needs the
    ''' keys OADMCurrency, AvataxSettings3, AvataxSettings and FreightsGet.
    ''' </summary>
    Public DbRes As Resources.ResourceManager
    Public maxRetries As Integer
    ''' <summary>
    ''' Created when the module is first used, holding an empty state list and an empty accountURL;
    ''' every other setting stays Nothing or False until Load succeeds.
    ''' </summary>
    Public avaSettings As New SettingsVO

    ''' <summary>
    ''' Hands a recordset or document back. Only a COM object holds a reference to release; any object is let go.
    ''' </summary>
    Public Sub Util_ReleaseObject(ByRef obj As Object)
        ' Nothing is accepted here, so Finally blocks can call this even when GetBusinessObject
        ' threw before the variable was assigned.
        If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then Marshal.ReleaseComObject(obj)
        ' Because obj is ByRef, the caller's own variable is cleared, so a released wrapper cannot
        ' be used again through it.
        obj = Nothing
    End Sub
End Module
''' <summary>
''' Plain holder for the integration settings, filled by Load; the properties only store and return
''' values, so any value set from outside lasts until the next Load overwrites it.
''' </summary>
Public Class SettingsVO
    Private _systemCurrency As String
    Private _mainCurrency As String
    Private _accountConnectBy As String
    ''' <summary>
    ''' Starts as an empty string, so the URL is never Nothing even when the settings row is
    ''' missing.
    ''' </summary>
    Private _accountURL As String = ""
    Private _accountNumber As String
    Private _accountLicenseCode As String
    Private _accountUserName As String
    Private _accountPassword As String
    Private _companyCode As String
    Private _avataxMode As String
    Private _mustSaveLineInfo As Boolean
    Private _avataxTaxCode As String
    Private _avataxLineItem As String
    Private _sendFreight As Boolean
    Private _avataxFreightCode As String
    Private _log As Boolean
    Private _defaultServiceCode As String
    Private _discriminateTaxes As Boolean
    Private _useSalesOrderDate As Boolean
    Private _exemptionMode As String
    Private _itemPriceMode As String
    Private _itemPriceList As String
    ''' <summary>
    ''' Each entry is one string holding a country code, a comma and a state code, built in Load.
    ''' </summary>
    Private _enablestates As New ArrayList
    ''' <summary>
    ''' Set only by Load and may be Nothing when the freight query fails, so readers must handle
    ''' both Nothing and an empty dictionary.
    ''' </summary>
    Private _freightExpenseCodes As Dictionary(Of String, Integer)
    Private _UseCompanyCodeFromUDF As Boolean
    Private _SkipServiceDocuments As Boolean
    Private _UseDropShipBPAddress As Boolean
    Private _DropShipBPUDF As String
    Private _UseAddressFromUdf As Boolean
    Private _UseAddressFromUdfLineLevel As Boolean
    Private _AddressUdfLine As String
    Private _AddressUdfCity As String
    Private _AddressUdfState As String
    Private _AddressUdfZip As String
    Private _AddressUdfCountry As String
    Private _UseFreightByBranch As Boolean
    Private _ExemptDocumentUdf As Boolean
    Private _CustomerCodeField As String
    Private _ItemCodeField As String

    Public Property UseCompanyCodeFromUDF As Boolean
        Get
            Return _UseCompanyCodeFromUDF
        End Get
        Set(value As Boolean)
            _UseCompanyCodeFromUDF = value
        End Set
    End Property
    Public Property SkipServiceDocuments As Boolean
        Get
            Return _SkipServiceDocuments
        End Get
        Set(value As Boolean)
            _SkipServiceDocuments = value
        End Set
    End Property
    Public Property UseDropShipBPAddress As Boolean
        Get
            Return _UseDropShipBPAddress
        End Get
        Set(value As Boolean)
            _UseDropShipBPAddress = value
        End Set
    End Property
    Public Property DropShipBPUDF As String
        Get
            Return _DropShipBPUDF
        End Get
        Set(value As String)
            _DropShipBPUDF = value
        End Set
    End Property
    Public Property UseAddressFromUdf As Boolean
        Get
            Return _UseAddressFromUdf
        End Get
        Set(value As Boolean)
            _UseAddressFromUdf = value
        End Set
    End Property
    Public Property UseAddressFromUdfLineLevel As Boolean
        Get
            Return _UseAddressFromUdfLineLevel
        End Get
        Set(value As Boolean)
            _UseAddressFromUdfLineLevel = value
        End Set
    End Property
    Public Property AddressUdfLine As String
        Get
            Return _AddressUdfLine
        End Get
        Set(value As String)
            _AddressUdfLine = value
        End Set
    End Property
    Public Property AddressUdfCity As String
        Get
            Return _AddressUdfCity
        End Get
        Set(value As String)
            _AddressUdfCity = value
        End Set
    End Property
    Public Property AddressUdfState As String
        Get
            Return _AddressUdfState
        End Get
        Set(value As String)
            _AddressUdfState = value
        End Set
    End Property
    Public Property AddressUdfZip As String
        Get
            Return _AddressUdfZip
        End Get
        Set(value As String)
            _AddressUdfZip = value
        End Set
    End Property
    Public Property AddressUdfCountry As String
        Get
            Return _AddressUdfCountry
        End Get
        Set(value As String)
            _AddressUdfCountry = value
        End Set
    End Property
    Public Property UseFreightByBranch As Boolean
        Get
            Return _UseFreightByBranch
        End Get
        Set(value As Boolean)
            _UseFreightByBranch = value
        End Set
    End Property
    Public Property ExemptDocumentUdf As Boolean
        Get
            Return _ExemptDocumentUdf
        End Get
        Set(value As Boolean)
            _ExemptDocumentUdf = value
        End Set
    End Property
    Public Property CustomerCodeField As String
        Get
            Return _CustomerCodeField
        End Get
        Set(value As String)
            _CustomerCodeField = value
        End Set
    End Property
    Public Property ItemCodeField As String
        Get
            Return _ItemCodeField
        End Get
        Set(value As String)
            _ItemCodeField = value
        End Set
    End Property
    ''' <summary>
    ''' Refreshes the settings from the database, reading currencies first, then enabled states,
    ''' then the settings row. Errors are logged, never rethrown, so a failed Load leaves some
    ''' properties holding earlier values.
    ''' </summary>
    Public Sub Load()
        Dim rsGeneral As SAPbobsCOM.Recordset = Nothing
        ' Cleared first, so calling Load again rebuilds the state list instead of adding duplicate
        ' entries to it.
        _enablestates.Clear()
        Try

            rsGeneral = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            rsGeneral.DoQuery(DbRes.GetString("OADMCurrency"))
            ' With no currency row, an error is logged and Load continues; both currency fields
            ' keep their earlier values.
            If (rsGeneral.RecordCount < 1) Then
                AvataxEventService.Log.LogData("OADM registry not found!", EventLogEntryType.Error)
            Else
                _systemCurrency = rsGeneral.Fields.Item("SysCurrncy").Value.ToString.Trim
                _mainCurrency = rsGeneral.Fields.Item("MainCurncy").Value.ToString.Trim
            End If
            rsGeneral.DoQuery(DbRes.GetString("AvataxSettings3"))
            ' Reads exactly RecordCount rows and skips MoveNext after the last one; a query that
            ' returns no rows leaves the list empty.
            For i = 0 To rsGeneral.RecordCount - 1
                ' For a row with U_CtryC "US" and U_StatC "CA", the entry is "US,CA"; the values
                ' are not trimmed, so padding in the columns ends up in the entry.
                _enablestates.Add(rsGeneral.Fields.Item("U_CtryC").Value.ToString & "," & rsGeneral.Fields.Item("U_StatC").Value.ToString)
                If i < rsGeneral.RecordCount - 1 Then
                    rsGeneral.MoveNext()
                End If
            Next
            ' Reuses the same recordset; DoQuery replaces the state rows, and only the first row
            ' of this result is read.
            rsGeneral.DoQuery(DbRes.GetString("AvataxSettings"))
            ' With no settings row, nothing below runs, so every account, mode and UDF property
            ' keeps its earlier value.
            If (rsGeneral.RecordCount < 1) Then
                AvataxEventService.Log.LogData("Settings registry not found.", EventLogEntryType.Error)
            Else
                _accountConnectBy = rsGeneral.Fields.Item("U_byoption").Value.ToString.Trim
                _accountURL = rsGeneral.Fields.Item("U_URL").Value.ToString.Trim
                _accountNumber = rsGeneral.Fields.Item("U_Account").Value.ToString.Trim
                _accountLicenseCode = rsGeneral.Fields.Item("U_License").Value.ToString.Trim
                _accountUserName = rsGeneral.Fields.Item("U_Username").Value.ToString.Trim
                _accountPassword = rsGeneral.Fields.Item("U_Password").Value.ToString.Trim
                _companyCode = rsGeneral.Fields.Item("U_comcode").Value.ToString.Trim


                ' Code "1" gives "Freight", "2" gives "Item", and any other value, including
                ' empty, gives an empty mode.
                Select Case rsGeneral.Fields.Item("U_useaddex").Value.ToString.Trim
                    Case "1"
                        _avataxMode = "Freight"
                    Case "2"
                        _avataxMode = "Item"
                    Case Else
                        _avataxMode = ""
                End Select

                ' This is an exact, case-sensitive match, so "y" counts as False here, unlike the
                ' freight flag below, which is upper-cased first.
                If rsGeneral.Fields.Item("U_linetax").Value.ToString.Trim = "Y" Then
                    _mustSaveLineInfo = True
                Else
                    _mustSaveLineInfo = False
                End If

                _avataxTaxCode = rsGeneral.Fields.Item("U_fTxCod").Value.ToString.Trim
                _avataxLineItem = rsGeneral.Fields.Item("U_lineitem").Value.ToString.Trim

                ' Upper-cased before comparing, so both "Y" and "y" turn freight sending on.
                If rsGeneral.Fields.Item("U_sdfreig").Value.ToString.Trim.ToUpper = "Y" Then
                    _sendFreight = True
                Else
                    _sendFreight = False
                End If
                _avataxFreightCode = rsGeneral.Fields.Item("U_freight").Value.ToString.Trim

                If rsGeneral.Fields.Item("U_log").Value.ToString.Trim = "Y" Then
                    _log = True
                Else
                    _log = False
                End If


                _defaultServiceCode = rsGeneral.Fields.Item("U_DfltSvcCod").Value.ToString.Trim


                If rsGeneral.Fields.Item("U_taxdis").Value.ToString.Trim = "Y" Then
                    _discriminateTaxes = True
                Else
                    _discriminateTaxes = False
                End If


                If rsGeneral.Fields.Item("u_usesodat").Value.ToString.Trim = "Y" Then
                    _useSalesOrderDate = True
                Else
                    _useSalesOrderDate = False
                End If

                ' Only "1" selects "AVATAX"; an empty field or any other code falls back to "SAP".
                If rsGeneral.Fields.Item("U_exOptn").Value.ToString.Trim = "1" Then
                    _exemptionMode = "AVATAX"
                Else
                    _exemptionMode = "SAP"
                End If

                _itemPriceList = rsGeneral.Fields.Item("U_iplist").Value.ToString.Trim
                _itemPriceMode = rsGeneral.Fields.Item("U_ipmode").Value.ToString.Trim

                ' Opens its own recordset while rsGeneral still holds the settings row, so the
                ' fields read after this line still come from that row.
                _freightExpenseCodes = getFreightExpenseCodes()


                ' If reading this field throws, the flag defaults to False and Load goes on to the
                ' next setting instead of jumping to the outer Catch.
                Try
                    If rsGeneral.Fields.Item("U_skipSrvDoc").Value.ToString.Trim.ToUpper = "Y" Then
                        SkipServiceDocuments = True
                    Else
                        SkipServiceDocuments = False
                    End If
                Catch ex As Exception
                    SkipServiceDocuments = False
                End Try
                ' Same fallback as above: if this field cannot be read, company-code lookup
                ' through a UDF stays off.
                Try
                    If rsGeneral.Fields.Item("U_comCodUdf").Value.ToString.Trim.ToUpper = "Y" Then
                        UseCompanyCodeFromUDF = True
                    Else
                        UseCompanyCodeFromUDF = False
                    End If
                Catch ex As Exception
                    UseCompanyCodeFromUDF = False
                End Try
                ' Both values share one Try, so if the flag is set True and then reading the UDF
                ' name throws, the Catch resets the flag to False together with the name.
                Try
                    If rsGeneral.Fields.Item("U_usedsbp").Value.ToString.Trim.ToUpper = "Y" Then
                        UseDropShipBPAddress = True
                    Else
                        UseDropShipBPAddress = False
                    End If
                    DropShipBPUDF = rsGeneral.Fields.Item("U_dshipbpudf").Value.ToString.Trim
                Catch ex As Exception
                    UseDropShipBPAddress = False
                    DropShipBPUDF = ""
                End Try
                ' From here to the end of the row, field reads are not guarded; an exception jumps
                ' to the outer Catch and leaves this property and every later one with its earlier
                ' value.
                If rsGeneral.Fields.Item("U_addrFrUdf").Value.ToString.Trim.ToUpper = "Y" Then
                    UseAddressFromUdf = True
                Else
                    UseAddressFromUdf = False
                End If
                ' Upper-cased like the other flags in this group, so "y" and "Y" both count as
                ' True.
                If rsGeneral.Fields.Item("U_addrFrUdfL").Value.ToString.Trim.ToUpper = "Y" Then
                    UseAddressFromUdfLineLevel = True
                Else
                    UseAddressFromUdfLineLevel = False
                End If
                ' Stored as trimmed text for the five address parts; no value is checked here, so
                ' an empty string passes through unchanged.
                AddressUdfLine = rsGeneral.Fields.Item("U_addrUdfLine").Value.ToString.Trim
                AddressUdfCity = rsGeneral.Fields.Item("U_addrUdfCity").Value.ToString.Trim
                AddressUdfState = rsGeneral.Fields.Item("U_addrUdfState").Value.ToString.Trim
                AddressUdfCountry = rsGeneral.Fields.Item("U_addrUdfCtry").Value.ToString.Trim
                AddressUdfZip = rsGeneral.Fields.Item("U_addrUdfZip").Value.ToString.Trim
                ' Upper-cased like the others, so both cases of "Y" turn freight by branch on.
                If rsGeneral.Fields.Item("U_frbybr").Value.ToString.Trim.ToUpper = "Y" Then
                    UseFreightByBranch = True
                Else
                    UseFreightByBranch = False
                End If
                If rsGeneral.Fields.Item("U_exdocudf").Value.ToString.Trim.ToUpper = "Y" Then
                    ExemptDocumentUdf = True
                Else
                    ExemptDocumentUdf = False
                End If
                ' Both field names are stored trimmed and unchecked, the same as the address
                ' fields above.
                CustomerCodeField = rsGeneral.Fields.Item("U_custcode").Value.ToString.Trim
                ItemCodeField = rsGeneral.Fields.Item("U_itmcodfld").Value.ToString.Trim
            End If
        Catch exc As Exception
            ' Logged and swallowed, so a caller cannot tell from Load itself that the settings are
            ' incomplete.
            AvataxEventService.Log.LogError("SettingsVO.Load", exc)
        Finally
            ' Runs on every path, including the early logging branches and exceptions, so the
            ' recordset is released once per Load.
            Util_ReleaseObject(rsGeneral)
        End Try
    End Sub


    Public Property freightExpenseCodes As Dictionary(Of String, Integer)
        Get
            Return _freightExpenseCodes
        End Get
        Set(value As Dictionary(Of String, Integer))
            _freightExpenseCodes = value
        End Set
    End Property



    Public Property useSalesOrderDate As Boolean
        Get
            Return _useSalesOrderDate
        End Get
        Set(value As Boolean)
            _useSalesOrderDate = value
        End Set
    End Property
    Public Property discriminateTaxes As Boolean
        Get
            Return _discriminateTaxes
        End Get
        Set(value As Boolean)
            _discriminateTaxes = value
        End Set
    End Property
    Public Property log As Boolean
        Get
            Return _log
        End Get
        Set(value As Boolean)
            _log = value
        End Set
    End Property
    Public Property sendFreight As Boolean
        Get
            Return _sendFreight
        End Get
        Set(value As Boolean)
            _sendFreight = value
        End Set
    End Property

    Public Property enablestates As ArrayList
        Get
            Return _enablestates
        End Get
        Set(value As ArrayList)
            _enablestates = value
        End Set
    End Property
    Public Property mustSaveLineInfo As Boolean
        Get
            Return _mustSaveLineInfo
        End Get
        Set(value As Boolean)
            _mustSaveLineInfo = value
        End Set
    End Property
    Public Property avataxMode As String
        Get
            Return _avataxMode
        End Get
        Set(value As String)
            _avataxMode = value
        End Set
    End Property
    Public Property avataxTaxCode As String
        Get
            Return _avataxTaxCode
        End Get
        Set(value As String)
            _avataxTaxCode = value
        End Set
    End Property
    Public Property avataxLineItem As String
        Get
            Return _avataxLineItem
        End Get
        Set(value As String)
            _avataxLineItem = value
        End Set
    End Property
    Public Property companyCode As String
        Get
            Return _companyCode
        End Get
        Set(value As String)
            _companyCode = value
        End Set
    End Property
    Public Property avataxFreightCode As String
        Get
            Return _avataxFreightCode
        End Get
        Set(value As String)
            _avataxFreightCode = value
        End Set
    End Property
    Public Property defaultServiceCode As String
        Get
            Return _defaultServiceCode
        End Get
        Set(value As String)
            _defaultServiceCode = value
        End Set
    End Property
    Public Property systemCurrency As String
        Get
            Return _systemCurrency
        End Get
        Set(value As String)
            _systemCurrency = value
        End Set
    End Property
    Public Property mainCurrency As String
        Get
            Return _mainCurrency
        End Get
        Set(value As String)
            _mainCurrency = value
        End Set
    End Property



    Public Property accountConnectBy As String
        Get
            Return _accountConnectBy
        End Get
        Set(value As String)
            _accountConnectBy = value
        End Set
    End Property
    Public Property accountNumber As String
        Get
            Return _accountNumber
        End Get
        Set(value As String)
            _accountNumber = value
        End Set
    End Property
    Public Property accountLicenseCode As String
        Get
            Return _accountLicenseCode
        End Get
        Set(value As String)
            _accountLicenseCode = value
        End Set
    End Property
    Public Property accountUserName As String
        Get
            Return _accountUserName
        End Get
        Set(value As String)
            _accountUserName = value
        End Set
    End Property
    Public Property accountPassword As String
        Get
            Return _accountPassword
        End Get
        Set(value As String)
            _accountPassword = value
        End Set
    End Property
    Public Property accountURL As String
        Get
            Return _accountURL
        End Get
        Set(value As String)
            _accountURL = value
        End Set
    End Property

    Public Property exemptionMode As String
        Get
            Return _exemptionMode
        End Get
        Set(value As String)
            _exemptionMode = value
        End Set
    End Property
    Public Property itemPriceMode As String
        Get
            Return _itemPriceMode
        End Get
        Set(value As String)
            _itemPriceMode = value
        End Set
    End Property
    Public Property itemPriceList As String
        Get
            Return _itemPriceList
        End Get
        Set(value As String)
            _itemPriceList = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a map from trimmed expense name to numeric expense code using the FreightsGet query.
    ''' It returns an empty map when there are no rows and Nothing when any row fails.
    ''' </summary>
    Private Function getFreightExpenseCodes() As Dictionary(Of String, Integer)
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim sql As String
        Try
            Dim freightsCodes As New Dictionary(Of String, Integer)
            rs = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            sql = Globals.DbRes.GetString("FreightsGet")

            rs.DoQuery(sql)

            ' With no rows, an empty dictionary comes back rather than Nothing, so callers can
            ' tell "no freight codes" apart from "query failed".
            If (rs.RecordCount < 1) Then Return freightsCodes
            ' Moves to the first row before looping on EoF, so every row is read once from the
            ' start.
            rs.MoveFirst()
            While (Not rs.EoF)


                ' Add throws on a repeated expense name, and Integer.Parse throws on a code that
                ' is not a whole number; either one abandons the whole map through the Catch
                ' below.
                freightsCodes.Add(rs.Fields.Item("ExpnsName").Value.ToString.Trim, Integer.Parse(rs.Fields.Item("ExpnsCode").Value.ToString.Trim))
                rs.MoveNext()
            End While
            Return freightsCodes
        Catch exc As Exception
            AvataxEventService.Log.LogError("globals.getFreightExpenseCodes    ", exc)
            ' Nothing here means the query or a row failed, and the partly built dictionary is
            ' discarded.
            Return Nothing
        Finally
            ' Runs even after the Return statements above, so the recordset is released on the
            ' empty, success and failure paths alike.
            Util_ReleaseObject(rs)
        End Try
    End Function
End Class
''' <summary>
''' Carries one business partner address as separate text parts, with no checks or defaults, so
''' every part starts as Nothing.
''' </summary>
Public Class BPAddressVO

    Private _Address As String
    Private _CardCode As String
    Private _Street As String
    Private _Block As String
    Private _ZipCode As String
    Private _City As String
    Private _County As String
    Private _Country As String
    Private _State As String

    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            _Address = value
        End Set
    End Property

    Public Property CardCode As String
        Get
            Return _CardCode
        End Get
        Set(ByVal value As String)
            _CardCode = value
        End Set
    End Property

    Public Property Street As String
        Get
            Return _Street
        End Get
        Set(ByVal value As String)
            _Street = value
        End Set
    End Property

    Public Property Block As String
        Get
            Return _Block
        End Get
        Set(ByVal value As String)
            _Block = value
        End Set
    End Property

    Public Property ZipCode As String
        Get
            Return _ZipCode
        End Get
        Set(ByVal value As String)
            _ZipCode = value
        End Set
    End Property

    Public Property City As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            _City = value
        End Set
    End Property

    Public Property County As String
        Get
            Return _County
        End Get
        Set(ByVal value As String)
            _County = value
        End Set
    End Property

    Public Property Country As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            _Country = value
        End Set
    End Property

    Public Property State As String
        Get
            Return _State
        End Get
        Set(ByVal value As String)
            _State = value
        End Set
    End Property

End Class
''' <summary>
''' Pairs an external line number with the matching document line number and records what kind of
''' line it is, so results can be mapped back to that line.
''' </summary>
Public Class LineMap
    Private _avataxLineNo As Integer
    Private _sapLineNo As Integer
    ''' <summary>
    ''' The members take the values 0, 1 and 2 in order, so a new LineMap whose Type is never set
    ''' counts as Item.
    ''' </summary>
    Public Enum LineType
        Item
        Service
        Expense
    End Enum
    Private _type As LineType
    Public Property AvataxLineNo As Integer
        Get
            Return _avataxLineNo
        End Get
        Set(value As Integer)
            _avataxLineNo = value
        End Set
    End Property
    Public Property SapLineNo As Integer
        Get
            Return _sapLineNo
        End Get
        Set(value As Integer)
            _sapLineNo = value
        End Set
    End Property
    Public Property Type As LineType
        Get
            Return _type
        End Get
        Set(value As LineType)
            _type = value
        End Set
    End Property

End Class
