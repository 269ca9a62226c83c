' Stand-in for SAP Business One's DI API (SAPbobsCOM), a COM library of the host program that can't be had here.
' Only the members that this product calls. Connect opens the PostgreSQL database CompanyDB on host Server as
' DbUserName/DbPassword; SAP's own licensing belongs to the host program, so no licence server is contacted.
Imports Npgsql

Public Enum BoObjectTypes
    oInvoices = 13
    oOrders = 17
    BoRecordset = 300
End Enum

Public Enum BoDataServerTypes
    dst_HANADB = 9
End Enum

Public Enum BoSuppLangs
    ln_English = 3
End Enum

Public Class Company
    Public Property SLDServer As String
    Public Property Server As String
    Public Property DbServerType As BoDataServerTypes
    Public Property DbUserName As String
    Public Property DbPassword As String
    Public Property LicenseServer As String
    Public Property CompanyDB As String
    Public Property UserName As String
    Public Property Password As String
    Public Property UseTrusted As Boolean
    Public Property language As BoSuppLangs
    Friend Connection As NpgsqlConnection
    Private lastErrorCode As Integer
    Private lastErrorMessage As String = ""

    Public ReadOnly Property Connected As Boolean
        Get
            Return Connection IsNot Nothing AndAlso Connection.State = Data.ConnectionState.Open
        End Get
    End Property

    ''' <summary>Returns 0 when connected, else an error code that GetLastError gives back.</summary>
    Public Function Connect() As Integer
        Try
            Dim builder As New NpgsqlConnectionStringBuilder With {.Host = Server, .Database = CompanyDB, .Username = DbUserName, .Password = DbPassword}
            Connection = New NpgsqlConnection(builder.ConnectionString)
            Connection.Open()
            Return 0
        Catch ex As Exception
            Connection = Nothing
            Return SetLastError(ex)
        End Try
    End Function

    Friend Function SetLastError(ex As Exception) As Integer
        lastErrorCode = -1
        lastErrorMessage = ex.Message
        Return lastErrorCode
    End Function

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = lastErrorCode
        errMsg = lastErrorMessage
    End Sub

    Public Sub Disconnect()
        If Connection IsNot Nothing Then Connection.Dispose()
        Connection = Nothing
    End Sub

    Public Function GetBusinessObject(objectType As BoObjectTypes) As Object
        If objectType = BoObjectTypes.BoRecordset Then Return New Recordset(Me)
        Return New Documents(Me, objectType)
    End Function
End Class
