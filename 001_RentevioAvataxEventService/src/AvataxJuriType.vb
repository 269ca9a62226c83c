' Maps each AvaTax jurisdiction type to the name of the user-defined field that holds its tax
' amount.
Imports Avalara.AvaTax.Adapter.TaxService

Public Class AvataxJuriType
    Public Function GetMyUdf(pType As JurisdictionType) As String

        Select Case pType
            Case JurisdictionType.City
                Return "u_taxcty"
            Case JurisdictionType.Country
                Return "u_taxctr"
            Case JurisdictionType.County
                Return "u_taxcou"
            Case JurisdictionType.Special
                Return "u_taxspc"
            Case JurisdictionType.State
                Return "u_taxsta"
            ' Any other jurisdiction type gives an empty string rather than an error, so callers
            ' must check for it.
            Case Else
                Return ""
        End Select

    End Function

End Class
