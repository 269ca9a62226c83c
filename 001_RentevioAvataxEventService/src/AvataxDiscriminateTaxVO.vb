' Holds one tax amount together with the AvaTax jurisdiction type it belongs to.
Imports Avalara.AvaTax.Adapter.TaxService

Public Class AvataxDiscriminateTaxVO
    Private oJurisdiction As JurisdictionType
    ''' <summary>
    ''' Starts at zero, so a Tax that is never set reads as 0.
    ''' </summary>
    Private oTax As Decimal = 0.0

    Public Property Jurisdiction() As JurisdictionType
        Get
            Return oJurisdiction
        End Get
        Set(ByVal Value As JurisdictionType)
            oJurisdiction = Value
        End Set
    End Property

    Public Property Tax() As Decimal
        Get
            Return oTax
        End Get
        Set(ByVal Value As Decimal)
            oTax = Value
        End Set
    End Property
End Class
