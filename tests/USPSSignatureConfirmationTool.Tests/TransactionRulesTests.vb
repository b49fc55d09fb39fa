Imports Xunit

Public Class TransactionRulesTests

    Private Shared Function ValidTransaction() As USPSShippingTransaction
        Dim transaction As New USPSShippingTransaction
        transaction.ShipFromAddressInformation.Name = "John Smith"
        transaction.ShipFromAddressInformation.Zip5 = "20260"
        transaction.ConsigneeAddressInformation.Name = "Joe Customer"
        transaction.ConsigneeAddressInformation.Zip5 = "38119"
        transaction.WeightInOunces = 2
        Return transaction
    End Function

    <Fact>
    Public Sub ZipValuesAreSplitIntoFiveAndFourDigits()
        Dim address As _AddressBase = New USPSShippingTransaction().ConsigneeAddressInformation
        address.Zip5 = "12345-6789"
        Assert.Equal("12345", address.Zip5)
        Assert.Equal("6789", address.Zip4)
        address.Zip5 = "381195718"
        Assert.Equal("38119", address.Zip5)
        Assert.Equal("5718", address.Zip4)
        address.Zip5 = "20260"
        Assert.Equal("20260", address.Zip5)
        Assert.Equal("5718", address.Zip4)
        address.Zip4 = "0004"
        Assert.Equal("20260", address.Zip5)
        Assert.Equal("0004", address.Zip4)
        Assert.True(ShippingUtilities.IsValidZip5("20260"))
        Assert.False(ShippingUtilities.IsValidZip5("202600004"))
    End Sub

    <Fact>
    Public Sub AlternateShipFromZipIsReducedToFiveDigits()
        Dim transaction As New USPSShippingTransaction
        transaction.AlternateShipFromZipCode = "20260-0004"
        Assert.Equal("20260", transaction.AlternateShipFromZipCode)
        transaction.AlternateShipFromZipCode = "202600004"
        Assert.Equal("20260", transaction.AlternateShipFromZipCode)
        transaction.AlternateShipFromZipCode = " Main PO "
        Assert.Equal("Main PO", transaction.AlternateShipFromZipCode)
    End Sub

    <Fact>
    Public Sub WeightConvertsBetweenPoundsAndOunces()
        Dim transaction As New USPSShippingTransaction
        transaction.WeightInPounds = 2.5D
        Assert.Equal(40, transaction.WeightInOunces)
        transaction.WeightInOunces = 5
        Assert.Equal(0.31D, transaction.WeightInPounds)
        transaction.WeightInPounds = -1D
        Assert.Equal(5, transaction.WeightInOunces)
        transaction.WeightInOunces = -3
        Assert.Equal(0, transaction.WeightInOunces)
    End Sub

    <Fact>
    Public Sub EmailAddressesAreChecked()
        Dim transaction As New USPSShippingTransaction
        Assert.True(transaction.IsEmailAddressValid("Joe <joe@example.com>"))
        Assert.False(transaction.IsEmailAddressValid("joe at example"))
        Assert.False(transaction.IsEmailAddressValid(Nothing))

        Dim service As New USPSSignatureConfirmationService With {.USPSUserID = "USER"}
        transaction = ValidTransaction()
        transaction.SenderEmailAddress = "sender"
        Dim response = service.SignatureConfirmationLabelRequest(transaction)
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("INVALID SENDER EMAIL ADDRESS", response.TransactionErrorMessage)

        transaction = ValidTransaction()
        transaction.RecipientEmailAddress = "recipient@"
        Assert.Equal("INVALID RECIPIENT EMAIL ADDRESS", service.SignatureConfirmationLabelRequest(transaction).TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub EmptyUserIdFailsTheRequest()
        Dim response = TestUnlock.UnlockedService().SignatureConfirmationLabelRequest(ValidTransaction())
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub LicenceStaysInForce()
        Dim service As New USPSSignatureConfirmationService With {.USPSUserID = "USER"}
        Assert.False(service.UnlockComponent("ABCDEF_GHIJKL"))
        Assert.False(service.IsUnlocked)
        Dim response = service.SignatureConfirmationLabelRequest(ValidTransaction())
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub VersionAndTimeout()
        Dim service As New USPSSignatureConfirmationService
        Assert.Equal("1.0", service.Version)
        service.ConnectionTimeout = 30
        Assert.Equal(30, service.ConnectionTimeout)
        service.ConnectionTimeout = 4
        service.ConnectionTimeout = 101
        Assert.Equal(30, service.ConnectionTimeout)
        service.ConnectionTimeout = 60
    End Sub
End Class
