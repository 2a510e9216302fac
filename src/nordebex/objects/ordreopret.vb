Namespace nordebex.objects
''' <summary>
''' Holds only nested data classes with no behaviour; a Rootobject carries a list of Class1, each
''' holding a list of Request, so one root can carry many requests.
''' </summary>
Public Class ordreopret
    Public Class Rootobject
        ''' <summary>
        ''' Starts as an empty list, so items can be added right after construction without a
        ''' Nothing check.
        ''' </summary>
        Public Property Property1 As New List(Of Class1)
    End Class

    Public Class Class1
        Public Property Request As New List(Of Request)
    End Class

    ''' <summary>
    ''' Each nested section is created with the instance, so a new Request exposes empty
    ''' sub-objects, not Nothing; only GeneralInfo starts as Nothing.
    ''' </summary>
    Public Class Request
        Public Property HeaderInfo As New HeaderInfo
        Public Property OrderInfo As New OrderInfo
        Public Property ProdInfo As New ProdInfo
        Public Property Insurance As New Insurance
        Public Property OwnerInfo As New OwnerInfo
        Public Property ShopInfo As New Shopinfo
        ''' <summary>
        ''' Reuses the Shopinfo shape, so the ship-to details have the same fields as the shop,
        ''' OrderNo included.
        ''' </summary>
        Public Property ShiptoInfo As New Shopinfo
        Public Property GeneralInfo As String
    End Class

    Public Class HeaderInfo
        Public Property DebitorNumber As String
        Public Property ProjectName As String
    End Class

    Public Class OrderInfo
        Public Property CustomerOrderNumber As String
        ''' <summary>
        ''' Not nullable, so an unset order date reads as Date.MinValue, unlike POP, which can be
        ''' Nothing.
        ''' </summary>
        Public Property OrderDate As Date
        Public Property POP As Nullable(Of Date)
        Public Property DefectDescription As String
        Public Property DefectCode As String
    End Class

    Public Class ProdInfo
        Public Property ModelCode As String
        Public Property ObjectName As String
        Public Property Manufacturer As String
        Public Property ImeiNumber As String
        Public Property SerialNumber As String
        Public Property LockCode As String
        ''' <summary>
        ''' Starts empty, so an order without accessories has a zero-length list.
        ''' </summary>
        Public Property Accessories As New List(Of Accessory)
    End Class

    Public Class Accessory
        Public Property Type As String
    End Class

    Public Class Insurance
        Public Property InsuranceNr As String
        Public Property Name As String
        Public Property EmailAddress As String
        ''' <summary>
        ''' Amounts are kept as text, and this class does no number parsing or format check.
        ''' </summary>
        Public Property PreApprovedAmount As String
        Public Property Deductible As String
    End Class

    Public Class OwnerInfo
        Public Property Name As String
        Public Property Address As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property TelephoneNr As String
        Public Property EmailAddress As String
        Public Property Warranty As String
        ''' <summary>
        ''' Nullable, so a missing purchase date stays distinct from any real date.
        ''' </summary>
        Public Property PurchaseDate As Nullable(Of Date)
        Public Property DeliveryMethod As String
        Public Property CustomerID As String
    End Class

    Public Class Shopinfo
        Public Property OrderNo As String
        Public Property Name As String
        Public Property Address As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property TelephoneNr As String
        Public Property EmailAddress As String
    End Class

End Class
End Namespace
