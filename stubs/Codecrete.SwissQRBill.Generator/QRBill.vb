' Stand-in for the Codecrete.SwissQRBill.Generator library, which is not served here: only the
' members that RalbeRa calls. Reads the text of a Swiss QR-bill's QR code (data format 2.x of the
' Swiss Implementation Guidelines) and checks its content against the QR-bill rules.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class QRBill

    ''' <summary>
    ''' Splits the text into its elements. Throws QRBillValidationException when the text is not
    ''' laid out as a QR-bill (header SPC / 02xx / 1, 31 to 34 lines, trailer EPD, an address type
    ''' S or K, a readable amount). The content rules are left to Validate.
    ''' </summary>
    Public Shared Function DecodeQrCodeText(text As String) As Bill
        Dim lines = If(text, "").Replace(vbCr, "").Split(CChar(vbLf))
        If lines.Length < 31 OrElse lines.Length > 34 OrElse lines(0) <> "SPC" Then
            Throw New QRBillValidationException("The text is not a Swiss QR-bill.")
        End If
        If lines(1).Length <> 4 OrElse Not lines(1).StartsWith("02") OrElse lines(2) <> "1" Then
            Throw New QRBillValidationException("Version " & lines(1) & " or coding " & lines(2) & " is not supported.")
        End If
        If lines(30) <> "EPD" Then
            Throw New QRBillValidationException("The trailer EPD is missing.")
        End If

        Dim bill As New Bill With {
            .Account = lines(3),
            .Creditor = decodeAddress(lines, 4),
            .Currency = lines(19),
            .Debtor = decodeAddress(lines, 20),
            .ReferenceType = lines(27),
            .Reference = lines(28),
            .UnstructuredMessage = lines(29),
            .BillInformation = If(lines.Length > 31, lines(31), "")
        }
        If lines(18) <> "" Then
            Dim amount As Decimal
            If Not Decimal.TryParse(lines(18), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, amount) Then
                Throw New QRBillValidationException("The amount " & lines(18) & " is not a number.")
            End If
            bill.Amount = amount
        End If
        Return bill
    End Function

    ''' <summary>
    ''' The seven elements from start on: address type, name, street or line 1, house number or
    ''' line 2, postal code, town, country. Nothing when all are empty.
    ''' </summary>
    Private Shared Function decodeAddress(lines As String(), start As Integer) As Address
        If lines.Skip(start).Take(7).All(Function(element) element = "") Then
            Return Nothing
        End If

        Dim address As New Address With {.Name = lines(start + 1), .Town = lines(start + 5), .CountryCode = lines(start + 6)}
        Select Case lines(start)
            Case "S"
                address.Type = AddressType.Structured
                address.Street = lines(start + 2)
                address.HouseNo = lines(start + 3)
                address.PostalCode = lines(start + 4)
            Case "K"
                address.Type = AddressType.CombinedElements
                address.AddressLine1 = lines(start + 2)
                address.AddressLine2 = lines(start + 3)
            Case Else
                Throw New QRBillValidationException("The address type " & lines(start) & " is neither S nor K.")
        End Select
        Return address
    End Function

    ''' <summary>
    ''' Checks the account (a Swiss or Liechtenstein IBAN), the addresses, the amount, the
    ''' currency, the reference against its type and the account, and the length of the messages.
    ''' </summary>
    Public Shared Function Validate(bill As Bill) As ValidationResult
        Dim result As New ValidationResult
        Dim errors = result.Messages

        Dim account = bill.Account
        If Not Regex.IsMatch(account, "^(CH|LI)\d{7}[A-Z0-9]{12}$") OrElse mod97(account.Substring(4) & account.Substring(0, 4)) <> 1 Then
            errors.Add("The account is no valid CH or LI IBAN.")
        End If
        Dim isQRIBAN = account.Length = 21 AndAlso account.Substring(4, 5) >= "30000" AndAlso account.Substring(4, 5) <= "31999"

        If bill.Creditor Is Nothing Then
            errors.Add("The creditor is missing.")
        Else
            validateAddress(bill.Creditor, "creditor", errors)
        End If
        If bill.Debtor IsNot Nothing Then
            validateAddress(bill.Debtor, "debtor", errors)
        End If

        If bill.Amount.HasValue AndAlso (bill.Amount < 0.01D OrElse bill.Amount > 999999999.99D) Then
            errors.Add("The amount is outside 0.01 to 999999999.99.")
        End If
        If bill.Currency <> "CHF" AndAlso bill.Currency <> "EUR" Then
            errors.Add("The currency is neither CHF nor EUR.")
        End If

        Dim reference = bill.Reference
        Select Case bill.ReferenceType
            Case "QRR"
                If Not isQRIBAN OrElse Not Regex.IsMatch(reference, "^\d{27}$") OrElse mod10Recursive(reference.Substring(0, 26)) <> Val(reference.Substring(26)) Then
                    errors.Add("A QR reference needs a QR-IBAN and 27 digits with a valid check digit.")
                End If
            Case "SCOR"
                If isQRIBAN OrElse Not Regex.IsMatch(reference, "^RF\d{2}[A-Z0-9]{1,21}$") OrElse mod97(reference.Substring(4) & reference.Substring(0, 4)) <> 1 Then
                    errors.Add("A creditor reference needs an IBAN that is no QR-IBAN and a valid ISO 11649 reference.")
                End If
            Case "NON"
                If isQRIBAN OrElse reference <> "" Then
                    errors.Add("Without reference the account must be no QR-IBAN and the reference empty.")
                End If
            Case Else
                errors.Add("The reference type is neither QRR, SCOR nor NON.")
        End Select

        If bill.UnstructuredMessage.Length + bill.BillInformation.Length > 140 Then
            errors.Add("Message and billing information exceed 140 characters.")
        End If
        Return result
    End Function

    Private Shared Sub validateAddress(address As Address, role As String, errors As List(Of String))
        Dim fits = address.Name <> "" AndAlso address.Name.Length <= 70 AndAlso address.CountryCode Like "[A-Z][A-Z]"
        If address.Type = AddressType.Structured Then
            fits = fits AndAlso address.Street.Length <= 70 AndAlso address.HouseNo.Length <= 16 AndAlso
                   address.PostalCode <> "" AndAlso address.PostalCode.Length <= 16 AndAlso address.Town <> "" AndAlso address.Town.Length <= 35
        Else
            fits = fits AndAlso address.AddressLine1.Length <= 70 AndAlso address.AddressLine2 <> "" AndAlso address.AddressLine2.Length <= 70
        End If
        If Not fits Then
            errors.Add("The " & role & "'s address is incomplete or too long.")
        End If
    End Sub

    ''' <summary>
    ''' ISO 7064 MOD 97-10 as IBAN and creditor reference use it: letters count as 10 to 35.
    ''' </summary>
    Private Shared Function mod97(text As String) As Integer
        Dim remainder = 0
        For Each c In text
            Dim value = If(Char.IsDigit(c), AscW(c) - 48, AscW(c) - 55)
            remainder = (remainder * If(value > 9, 100, 10) + value) Mod 97
        Next
        Return remainder
    End Function

    ''' <summary>
    ''' The check digit of the QR reference: modulo 10, recursive.
    ''' </summary>
    Private Shared Function mod10Recursive(digits As String) As Integer
        Dim table = {0, 9, 4, 6, 8, 2, 7, 1, 3, 5}
        Dim carry = 0
        For Each c In digits
            carry = table((carry + AscW(c) - 48) Mod 10)
        Next
        Return (10 - carry) Mod 10
    End Function
End Class
