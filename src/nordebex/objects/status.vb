' Defines the status payload as nested classes that only hold data. Rootobject, Class1 and Request
' are all created on construction, so a new Rootobject can be filled without null checks. Request
' groups status entries, status info, an offer and used parts. Offerreply stands apart, and
' nothing in Request refers to it.
Namespace nordebex.objects
Public Class Status

    Public Class Rootobject
        Public Property Property1 As New Class1
    End Class

    Public Class Class1
        Public Property Request As New Request
    End Class

    Public Class Request
        Public Property Status As New List(Of StatusEntry)
        Public Property Statusinfo As New Statusinfo
        Public Property Offer As New Offer
        Public Property UsedParts As New List(Of Usedpart)
    End Class

    Public Class StatusEntry
        Public Property StatusNo As String
        ''' <summary>
        ''' The status date is kept as text rather than Date, so any date parsing is left to the
        ''' code that reads it.
        ''' </summary>
        Public Property StatusDate As String
        Public Property StatusDescription As String
        Public Property YourOrderNo As String
    End Class

    Public Class Statusinfo
        Public Property WorkDescCode As String
        Public Property WorkDescription As String
        Public Property ParcelNo As String
        Public Property OrderResult As String
        Public Property NewIMEI As String
    End Class

    Public Class Offer
        Public Property Price As String
        Public Property PayBy As String
        Public Property OfferDescription As String
        Public Property ImageLink As New List(Of String)
    End Class

    Public Class Usedpart
        Public Property partNo As String
        Public Property partDescription As String
        Public Property partQty As String
        Public Property Warranty As String
    End Class

    Public Class Offerreply
        Public Property Offerreply As String
        Public Property Price As String
        Public Property DateTime As Date
        Public Property Comment As String
    End Class

End Class
End Namespace
