Namespace nordebex.objects
''' <summary>
''' Groups the freight data shapes. Request is a flat, all-String form with receiver (Modtager) and
''' sender (Afsender) fields, while GLS nests Addresses, a list of Parcel and Services, and PN
''' carries only pnnr and label.
''' </summary>
Public Class FragtClass

    ''' <summary>
    ''' Every field, zip codes and phone numbers included, is plain text with no validation or
    ''' defaults, so unset fields are Nothing.
    ''' </summary>
    Public Class Request
        Public Property fragtfirma As String
        Public Property Modtager As String
        Public Property ModtagerStreet As String
        Public Property ModtagerZip As String
        Public Property ModtagerCity As String
        Public Property ModtagerLand As String
        Public Property ModtagerEmail As String
        Public Property ModtagerMobil As String
        Public Property Afsender As String
        Public Property AfsenderStreet As String
        Public Property AfsenderZip As String
        Public Property AfsenderCity As String
        Public Property AfsenderLand As String
        Public Property AfsenderEmail As String
        Public Property AfsenderMobil As String
        Public Property Services As String
        Public Property erhverv As String
        Public Property omdeling As String
        Public Property kundenr As String
        Public Property Afdeling As String
        Public Property Tekniker As String
        Public Property akuttype As String
        Public Property ordrenr As String
    End Class
    ''' <summary>
    ''' Addresses and Services start as new instances and Parcels as an empty list, so a fresh GLS
    ''' can be filled through nested paths such as Addresses.Delivery.City without null checks.
    ''' </summary>
    Public Class GLS
        Public Property UserName As String
        Public Property Password As String
        Public Property Customerid As String
        Public Property Contactid As String
        Public Property ShipmentDate As String
        Public Property Reference As String
        Public Property System As String
        Public Property LabelSize As String
        Public Property Addresses As Addresses = New Addresses
        Public Property Parcels As New List(Of FragtClass.Parcel)
        Public Property Services As Services = New Services
    End Class
    ''' <summary>
    ''' All three addresses share the Delivery type and are pre-created, so each can be set without
    ''' creating it first.
    ''' </summary>
    Public Class Addresses
        Public Property Pickup As Delivery = New Delivery
        Public Property AlternativeShipper As Delivery = New Delivery
        Public Property Delivery As Delivery = New Delivery
    End Class
    Public Class Delivery

        Public Property Name1 As String
        Public Property Name2 As String
        Public Property Name3 As String
        Public Property Street1 As String
        Public Property CountryNum As String
        Public Property ZipCode As String
        Public Property City As String
        Public Property Contact As String
        Public Property Email As String
        Public Property Mobile As String
    End Class
    ''' <summary>
    ''' Each service option is a String, not a Boolean, with no default, so an unset option stays
    ''' Nothing.
    ''' </summary>
    Public Class Services


        Public Property ShopDelivery As String
        Public Property NotificationEmail As String
        Public Property Deposit As String
        Public Property ShopReturn As String
        Public Property PickAndReturn As String
        Public Property Express10 As String
        Public Property Express12 As String
        Public Property AddresseeOnly As String
        Public Property DirectShop As String
        Public Property PrivateDelivery As String
        Public Property G24 As String
        Public Property FlexDelivery As String
        Public Property ThinkGreen As String
        Public Property SameDay As String
    End Class
    ''' <summary>
    ''' Weight is text, while Cashservice and AddOnLiabilityService are Single and default to 0 when
    ''' not set.
    ''' </summary>
    Public Class Parcel
        Public Property Weight As String
        Public Property Reference As String
        Public Property Comment As String
        Public Property Cashservice As Single
        Public Property AddOnLiabilityService As Single
    End Class
    ''' <summary>
    ''' A plain pair of strings, pnnr and label, with no defaults.
    ''' </summary>
    Public Class PN
        Public Property pnnr As String
        Public Property label As String
    End Class
End Class
End Namespace
