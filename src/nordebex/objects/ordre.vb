' Defines the order payload as nested classes that only hold data: Rootobject holds Property1,
' whose Request gathers header, order, product, insurance, owner, shop and ship-to sections plus
' free-text general info. Request creates every section object on construction.
' Rootobject.Property1 and Class1.Request start as Nothing, so a caller must create those two
' levels before filling a Request.
Namespace nordebex.objects
Public Class ordre

    Public Class Rootobject
        Public Property Property1 As Class1
    End Class

    Public Class Class1
        Public Property Request As Request
    End Class

    Public Class Request
        Public Property HeaderInfo As New Headerinfo
        Public Property OrderInfo As New Orderinfo
        Public Property ProdInfo As New Prodinfo
        Public Property Insurance As New Insurance
        Public Property OwnerInfo As New Ownerinfo
        Public Property ShopInfo As New Shopinfo
        ''' <summary>
        ''' Ship-to reuses the Shopinfo shape, so it carries an order number field just like the
        ''' shop section.
        ''' </summary>
        Public Property ShipToInfo As New Shopinfo
        Public Property GeneralInfo As String
    End Class

    Public Class Headerinfo
        Public Property DebitorNumber As String
        Public Property ProjectName As String
    End Class

    Public Class Orderinfo
        Public Property CustomerOrderNumber As String
        ''' <summary>
        ''' This date is not nullable, so an unset order date stays at Date's default, the minimum
        ''' value. POP and PurchaseDate are nullable and can be left empty instead.
        ''' </summary>
        Public Property OrderDate As Date
        Public Property POP As Date?
        Public Property DefectDescription As String
        Public Property DefectCode As String
    End Class

    Public Class Prodinfo
        Public Property ModelCode As String
        Public Property ObjectName As String
        Public Property Manufacturer As String
        Public Property ImeiNumber As String
        Public Property SerialNumber As String
        Public Property LockCode As String
        ''' <summary>
        ''' The list starts empty, so accessories can be added without creating the list first.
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
        Public Property PreApprovedAmount As String
        Public Property Deductible As String
    End Class

    Public Class Ownerinfo
        Public Property Name As String
        Public Property Address As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property TelephoneNr As String
        Public Property EmailAddress As String
        Public Property Warranty As String
        Public Property PurchaseDate As Date?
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
