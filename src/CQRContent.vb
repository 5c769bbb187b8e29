Imports Codecrete.SwissQRBill.Generator

''' <summary>
''' One QR code read from an invoice: its text as read and, when the text is laid out as a Swiss
''' QR-bill, the bill decoded from it. The bill's members are read only after
''' CQRCodeReader.validateQRContent accepted the content.
''' </summary>
Public Class CQRContent

    Public Sub New(qrText As String, bill As Bill)
        Me.qrText = qrText
        Me.bill = bill
    End Sub

    Public ReadOnly Property qrText As String

    ''' <summary>
    ''' Nothing when the text is no QR-bill.
    ''' </summary>
    Public ReadOnly Property bill As Bill

    Public ReadOnly Property creditor As Address
        Get
            Return bill.Creditor
        End Get
    End Property

    Public ReadOnly Property debitor As Address
        Get
            Return bill.Debtor
        End Get
    End Property

    Public ReadOnly Property creditorText As String
        Get
            Return addressText(creditor)
        End Get
    End Property

    Public ReadOnly Property debitorText As String
        Get
            Return addressText(debitor)
        End Get
    End Property

    Public ReadOnly Property name As String
        Get
            Return creditor.Name
        End Get
    End Property

    Public ReadOnly Property billingInformationen As String
        Get
            Return bill.BillInformation
        End Get
    End Property

    Public ReadOnly Property unstructuredMessage As String
        Get
            Return bill.UnstructuredMessage
        End Get
    End Property

    Public ReadOnly Property iban As String
        Get
            Return bill.Account
        End Get
    End Property

    Public ReadOnly Property currency As String
        Get
            Return bill.Currency
        End Get
    End Property

    Public ReadOnly Property reference As String
        Get
            Return bill.Reference
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the bill leaves the amount open.
    ''' </summary>
    Public ReadOnly Property amount As Double?
        Get
            If bill.Amount.HasValue Then
                Return CDbl(bill.Amount.Value)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The address as it stands on the bill: name, street and house number or the first line,
    ''' postal code and town or the second line, country. "" when there is no address.
    ''' </summary>
    Private Shared Function addressText(address As Address) As String
        If address Is Nothing Then
            Return ""
        End If

        Dim lines As New List(Of String) From {address.Name}
        If address.Type = AddressType.Structured Then
            lines.Add((address.Street & " " & address.HouseNo).Trim())
            lines.Add(address.PostalCode & " " & address.Town)
        Else
            lines.Add(address.AddressLine1)
            lines.Add(address.AddressLine2)
        End If
        lines.Add(address.CountryCode)

        Return String.Join(vbCrLf, lines.Where(Function(line) line <> ""))
    End Function
End Class
