' Stand-in for the Codecrete.SwissQRBill.Generator library, which is not served here: only the
' members that RalbeRa calls. The data of one Swiss QR-bill as its QR code carries it.
Public Enum AddressType
    ''' <summary>Address type S: street, house number, postal code and town apart.</summary>
    Structured
    ''' <summary>Address type K: two free address lines.</summary>
    CombinedElements
End Enum

Public Class Address
    Public Property Type As AddressType
    Public Property Name As String = ""
    Public Property AddressLine1 As String = ""
    Public Property AddressLine2 As String = ""
    Public Property Street As String = ""
    Public Property HouseNo As String = ""
    Public Property PostalCode As String = ""
    Public Property Town As String = ""
    Public Property CountryCode As String = ""
End Class

Public Class Bill
    Public Property Account As String = ""
    Public Property Creditor As Address
    ''' <summary>Nothing when the bill leaves the amount open.</summary>
    Public Property Amount As Decimal?
    Public Property Currency As String = ""
    ''' <summary>Nothing when the bill names no debtor.</summary>
    Public Property Debtor As Address
    ''' <summary>QRR, SCOR or NON.</summary>
    Public Property ReferenceType As String = ""
    Public Property Reference As String = ""
    Public Property UnstructuredMessage As String = ""
    Public Property BillInformation As String = ""
End Class

Public Class ValidationResult
    Friend ReadOnly Messages As New List(Of String)

    Public ReadOnly Property IsValid As Boolean
        Get
            Return Messages.Count = 0
        End Get
    End Property
End Class

Public Class QRBillValidationException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
