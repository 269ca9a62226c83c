' Stand-in for the AvaTax adapter and the AvaTax service that it calls, which can't be had here. Only the members
' that this product calls. TaxSvc.GetTax works out each line's tax per jurisdiction from AvaTaxRates.csv, the rate
' of each jurisdiction of the destination's country and region, kept beside this assembly.
Imports System.IO

Public Enum SeverityLevel
    Success
    [Error]
End Enum

Public Class Message
    Public Property Summary As String
End Class

Namespace AddressService
    Public Class Address
        Public Property Line1 As String
        Public Property City As String
        Public Property Region As String
        Public Property PostalCode As String
        Public Property Country As String
    End Class
End Namespace

Namespace TaxService
    Public Enum JurisdictionType
        Country
        State
        County
        City
        Special
    End Enum

    Public Enum DocumentType
        SalesOrder
        SalesInvoice
    End Enum

    Public Enum DocStatus
        Temporary
        Saved
        Committed
    End Enum

    Public Class Line
        Public Property No As String
        Public Property ItemCode As String
        Public Property Qty As Decimal
        Public Property Amount As Decimal
    End Class

    Public Class GetTaxRequest
        Public Property CompanyCode As String
        Public Property DocCode As String
        Public Property DocDate As Date
        Public Property CustomerCode As String
        Public Property DocType As DocumentType
        Public Property Commit As Boolean
        Public Property DestinationAddress As AddressService.Address
        Public Property Lines As New List(Of Line)
    End Class

    Public Class TaxDetail
        Public Property JurisType As JurisdictionType
        Public Property Rate As Decimal
        Public Property Tax As Decimal
    End Class

    Public Class TaxLine
        Public Property No As String
        Public Property Tax As Decimal
        Public Property TaxDetails As New List(Of TaxDetail)
    End Class

    Public Class GetTaxResult
        Public Property ResultCode As SeverityLevel
        Public Property Messages As New List(Of Message)
        Public Property TaxLines As New List(Of TaxLine)
        Public Property TotalTax As Decimal
        Public Property DocStatus As DocStatus
    End Class

    Public Class TaxSvc
        Public Property Url As String
        Public Property Account As String
        Public Property License As String

        ''' <summary>
        ''' Url, Account and License are never read here, so any values pass; the real AvaTax
        ''' service authenticates with the account and licence key and rejects wrong ones.
        ''' </summary>
        Public Function GetTax(request As GetTaxRequest) As GetTaxResult
            Dim result As New GetTaxResult
            If request.DestinationAddress Is Nothing OrElse request.Lines.Count = 0 Then
                result.ResultCode = SeverityLevel.Error
                result.Messages.Add(New Message With {.Summary = "A destination address and at least one line are required."})
                Return result
            End If
            Dim rates As New List(Of String())
            For Each row In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AvaTaxRates.csv")).Where(Function(r) Not r.StartsWith("#")).Skip(1)
                Dim cells = row.Split(","c)
                If cells(0) = request.DestinationAddress.Country AndAlso cells(1) = request.DestinationAddress.Region Then rates.Add(cells)
            Next
            For Each line In request.Lines
                Dim taxLine As New TaxLine With {.No = line.No}
                For Each jurisdiction In rates
                    Dim detail As New TaxDetail With {.JurisType = [Enum].Parse(GetType(JurisdictionType), jurisdiction(2)),
                        .Rate = Decimal.Parse(jurisdiction(3), Globalization.CultureInfo.InvariantCulture)}
                    detail.Tax = Math.Round(line.Amount * detail.Rate, 2, MidpointRounding.AwayFromZero)
                    taxLine.TaxDetails.Add(detail)
                    taxLine.Tax += detail.Tax
                Next
                result.TaxLines.Add(taxLine)
                result.TotalTax += taxLine.Tax
            Next
            result.DocStatus = If(request.DocType = DocumentType.SalesOrder, DocStatus.Temporary, If(request.Commit, DocStatus.Committed, DocStatus.Saved))
            Return result
        End Function
    End Class
End Namespace
