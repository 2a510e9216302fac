''' <summary>
''' Defines plain data containers with no logic, so every value comes straight from whoever sets the
''' properties. Rootobject wraps exactly one Ordre through Property1, and Ordre holds the flat
''' record of text, numbers, dates and flags. Nothing checks or ties the members together: the
''' integer Status and the text OrdreStatus, for example, can disagree freely.
''' </summary>
Public Class RsRepairTabel
    Public Class Rootobject
        ''' <summary>
        ''' Stays Nothing until assigned, so code reading through Rootobject must check it before
        ''' touching any Ordre member.
        ''' </summary>
        Public Property Property1 As Ordre
    End Class

    Public Class Ordre
        Public Property Ordrenummer As Integer
        Public Property ButikKundeNummer As String
        Public Property Butik As String
        Public Property AltButikNr As String
        Public Property ButikAdresse As String
        Public Property ButikAdresse2 As String
        Public Property BytikCo As String
        Public Property ButikPost As String
        Public Property ButikBy As String
        Public Property ButikLandeKode As String
        Public Property ButikEmail As String
        Public Property ButikOrdreNummer As String
        Public Property AltButikReference As String
        Public Property AftaleNr As String
        Public Property Levertil As String
        Public Property LeverTilAdresse As String
        Public Property LeverTilAdresse2 As String
        Public Property LeverTilCo As String
        Public Property LeverTilPost As String
        Public Property LeverTilBy As String
        Public Property LeverTilLandekode As String
        Public Property EjerNavn As String
        Public Property EjerAdresse As String
        Public Property EjerAdresse2 As String
        Public Property EjerPost As String
        Public Property EjerBy As String
        Public Property EjerLandekode As String
        Public Property EjerMobil As String
        Public Property EjerEmail As String
        Public Property LeveringsForm As String
        Public Property Producent As String
        Public Property Model As String
        Public Property Type As String
        Public Property ProductKode As String
        Public Property ImeiInd As String
        Public Property ImeiUd As String
        Public Property SerialnrInd As String
        Public Property SerialnrUd As String
        Public Property Komentar As String
        Public Property Fejlbeskrivelse As String
        Public Property Udførtarb As String
        ''' <summary>
        ''' DateTime is a value type, so this and the other date members read as DateTime.MinValue
        ''' rather than Nothing when never set; callers can't tell "unset" apart from a real date
        ''' without comparing to that value.
        ''' </summary>
        Public Property Salgsdato As DateTime
        Public Property BetalingsForm As String
        Public Property OpretDato As DateTime
        Public Property AfslutDato As DateTime
        Public Property LastupDate As DateTime
        Public Property OrdreStatus As String
        Public Property Status As Integer
        Public Property PakkenrInd As String
        Public Property PakkenrUd As String
        Public Property Policenr As String
        Public Property PoliceDato As DateTime
        Public Property OpretteAF As String
        Public Property Tekniker As String
        Public Property BoxNR As String
        Public Property Afdeling As Integer
        ''' <summary>
        ''' Single is binary single precision, so amounts such as 0.1 are stored inexactly and sums
        ''' like Totalpris may differ slightly from adding the parts by hand.
        ''' </summary>
        Public Property ArbejdesLøn As Single
        Public Property ResDelePris As Single
        Public Property FragtPris As Single
        Public Property OptagetAfBruger As String
        ''' <summary>
        ''' Integer rather than Boolean, so the default is 0 and any other number is accepted.
        ''' </summary>
        Public Property Laast As Integer
        Public Property Totalpris As Single
        Public Property Externkundenr As String
        Public Property Maxpris As String
        Public Property SkadeAarsag As String
        Public Property KundeBem As String
        Public Property Tilbehor As String
        Public Property Operatør As String
        Public Property OprettetAfMail As String
        Public Property EAN As String
        Public Property Forsikring As Boolean
        Public Property FirstAidType As String
        Public Property oprettetAfBruger As String
        Public Property Forsikringselskab As String
        Public Property Betalesaf As String
        Public Property Selvrisiko As Single
        Public Property Repfuldfort As Boolean
        Public Property HDRetur As Boolean
        Public Property laasekode As String
        Public Property SelvrisikoEjsend As Boolean
        Public Property UrlsID As String
        Public Property GSXSoldTo As String
        ''' <summary>
        ''' Typed Object, so it may hold any value or Nothing, and readers must cast it before use.
        ''' </summary>
        Public Property Liquid As Object
        Public Property Xpos As String
    End Class

End Class

''' <summary>
''' Separate from Ordre, whose Tekniker member is a String rather than this class; every member here
''' is a public field typed Object, so reflection that lists only properties finds none of them.
''' </summary>
Public Class Tekniker
        Public Navn As Object
        Public Initialer As Object
        Public Niveau As Object
        Public Afdeling As Object
        Public GSXBrugernavn As Object
        Public GSXTekId As Object
        Public Password As Object
    End Class
