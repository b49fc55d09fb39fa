Imports System.IO
Imports Xunit

' These tests reach the USPS Web Tools stand-in that stubs/start.sh starts, through the proxy
' settings, as a caller behind a proxy would.
Public Class LabelRequestTests
    Implements IDisposable

    Friend Shared ReadOnly StandInPort As Integer = CInt(If(Environment.GetEnvironmentVariable("USPS_STAND_IN_PORT"), "8931"))
    Private ReadOnly service As USPSSignatureConfirmationService = TestUnlock.UnlockedService()

    Public Sub New()
        UseStandIn(service)
    End Sub

    Friend Shared Sub UseStandIn(target As USPSSignatureConfirmationService)
        target.USPSUserID = "TESTUSER"
        target.ProxyEnabled = True
        target.ProxyAddress = "127.0.0.1"
        target.ProxyPort = StandInPort
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        service.ProxyEnabled = False
    End Sub

    Friend Shared Function Transaction(imageType As USPSSignatureConfirmationService.ImageTypes) As USPSShippingTransaction
        Dim shipment As New USPSShippingTransaction With {.LabelImageType = imageType, .WeightInOunces = 12, .Service = USPSShippingTransaction.Services.MediaMail}
        shipment.ShipFromAddressInformation.Name = "Ann Sender"
        shipment.ShipFromAddressInformation.StreetAddress = "1 Main St"
        shipment.ShipFromAddressInformation.City = "Springfield"
        shipment.ShipFromAddressInformation.State = "IL"
        shipment.ShipFromAddressInformation.Zip5 = "62701"
        shipment.ConsigneeAddressInformation.Name = "Pierre L'Enfant"
        shipment.ConsigneeAddressInformation.Company = "Plans & Maps"
        shipment.ConsigneeAddressInformation.StreetAddress = "475 L'Enfant Plaza SW"
        shipment.ConsigneeAddressInformation.City = "Washington"
        shipment.ConsigneeAddressInformation.State = "dc"
        shipment.ConsigneeAddressInformation.Zip5 = "20260-0004"
        Return shipment
    End Function

    <Fact>
    Public Sub ProductionRequestReturnsTifLabelReceiptAndAddress()
        Dim response = service.SignatureConfirmationLabelRequest(Transaction(USPSSignatureConfirmationService.ImageTypes.TIFF))
        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.Matches("^9120260\d{15}$", response.TrackingNumber)
        Assert.True(response.GraphicLabelImageResponse.ActiveImageResponse)
        Assert.True(response.GraphicLabelImageResponse.ShippingLabelPage.Width > 0)
        Assert.True(response.GraphicLabelImageResponse.CustomerReceiptPageFoundFlag)
        Assert.True(response.GraphicLabelImageResponse.CustomerReceiptPage.Height > 0)
        Assert.False(response.PDFLabelImageResponse.ActiveImageResponse)
        Assert.Equal("PIERRE L'ENFANT", response.ConsigneeName)
        Assert.Equal("PLANS   MAPS", response.ConsigneeCompany)
        Assert.Equal("475 L'ENFANT PLAZA SW", response.ConsigneeStreetAddress)
        Assert.Equal("WASHINGTON", response.ConsigneeCity)
        Assert.Equal("DC", response.ConsigneeState)
        Assert.Equal("20260", response.ConsigneeZip5)
        Assert.Equal("0004", response.ConsigneeZip4)
        Assert.Equal("2026000046", response.Postnet)
        Assert.StartsWith("https://secure.shippingapis.com/ShippingAPI.dll?API=SignatureConfirmationV3&XML=<SignatureConfirmationV3.0Request USERID=""TESTUSER"">", response.RequestXMLDoc)
        Assert.Contains("<SignatureConfirmationV3.0Response>", response.ResponseXMLDoc)
    End Sub

    <Fact>
    Public Sub CertifyRequestReturnsPdfPagesThatSaveToFiles()
        Dim response = service.SignatureConfirmationCertifyLabelRequest(Transaction(USPSSignatureConfirmationService.ImageTypes.PDF))
        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.Contains("<SigConfirmCertifyV3.0Response>", response.ResponseXMLDoc)
        Assert.False(response.GraphicLabelImageResponse.ActiveImageResponse)
        Dim label = Path.GetTempFileName(), receipt = Path.GetTempFileName()
        Try
            Assert.True(response.PDFLabelImageResponse.SaveShippingLabelPage(label))
            Assert.True(response.PDFLabelImageResponse.SaveCustomerReceiptPage(receipt))
            Assert.Equal(response.PDFLabelImageResponse.ShippingLabelPage, File.ReadAllBytes(label))
            Assert.Equal(response.PDFLabelImageResponse.CustomerReceiptPage, File.ReadAllBytes(receipt))
            Assert.StartsWith("%PDF-", Text.Encoding.ASCII.GetString(File.ReadAllBytes(label)))
        Finally
            File.Delete(label)
            File.Delete(receipt)
        End Try
    End Sub

    <Fact>
    Public Sub PredefinedTestRequestsReachTheTestServer()
        Dim first = service.PreDefinedSignatureConfirmationTestRequest1()
        Assert.True(first.TransactionSuccessful, first.TransactionErrorMessage)
        Assert.StartsWith("http://testing.shippingapis.com/ShippingAPITest.dll?", first.RequestXMLDoc)
        Assert.Equal("MEMPHIS", first.ConsigneeCity)
        Assert.Equal("", first.ConsigneeZip5)
        Assert.True(first.GraphicLabelImageResponse.CustomerReceiptPageFoundFlag)

        Dim second = service.PreDefinedSignatureConfirmationTestRequest2()
        Assert.True(second.TransactionSuccessful, second.TransactionErrorMessage)
        Assert.Equal("U.S. POSTAL SERVICE NCSC", second.ConsigneeCompany)
        Assert.Equal("38119", second.ConsigneeZip5)
        Assert.Equal("5718", second.ConsigneeZip4)
        Assert.Contains("<FromZip5>20260</FromZip5><FromZip4>0004</FromZip4>", second.RequestXMLDoc)
        Assert.Matches("^9138119\d{15}$", second.TrackingNumber)
        Assert.NotEqual(first.TrackingNumber, second.TrackingNumber)
    End Sub

    <Fact>
    Public Sub ServiceErrorBecomesTheErrorMessage()
        Dim shipment = Transaction(USPSSignatureConfirmationService.ImageTypes.TIFF)
        shipment.WeightInOunces = 0
        Dim response = service.SignatureConfirmationLabelRequest(shipment)
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("WEIGHTINOUNCES MUST BE A POSITIVE WHOLE NUMBER.", response.TransactionErrorMessage)
        Assert.Equal("", response.TrackingNumber)
    End Sub

    <Fact>
    Public Sub UnreachableServerIsReported()
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        service.ProxyPort = CType(closed.LocalEndpoint, Net.IPEndPoint).Port
        closed.Stop()
        Dim response = service.PreDefinedSignatureConfirmationTestRequest1()
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("ERROR COMMUNICATING WITH USPS", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub NoImageTypeLeavesBothRecordsInactive()
        Dim response = service.SignatureConfirmationLabelRequest(Transaction(USPSSignatureConfirmationService.ImageTypes.None))
        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.NotEqual("", response.TrackingNumber)
        Assert.False(response.GraphicLabelImageResponse.ActiveImageResponse)
        Assert.False(response.PDFLabelImageResponse.ActiveImageResponse)
        Assert.False(response.PDFLabelImageResponse.SaveShippingLabelPage(Path.GetTempFileName()))
    End Sub

    <Fact>
    Public Sub OptionTwoBringsNoReceipt()
        Dim shipment = Transaction(USPSSignatureConfirmationService.ImageTypes.PDF)
        shipment.LabelOption = USPSShippingTransaction.LabelOptions.BarcodeAndPackageIDCode
        Dim response = service.SignatureConfirmationLabelRequest(shipment)
        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.Contains("<Option>2</Option>", response.RequestXMLDoc)
        Assert.NotEmpty(response.PDFLabelImageResponse.ShippingLabelPage)
        Assert.False(response.PDFLabelImageResponse.CustomerReceiptPageFoundFlag)
        Assert.False(response.PDFLabelImageResponse.SaveCustomerReceiptPage(Path.GetTempFileName()))
    End Sub

    <Fact>
    Public Sub RequestCarriesTheOptionalFields()
        Dim shipment = Transaction(USPSSignatureConfirmationService.ImageTypes.TIFF)
        shipment.PostDateLabelDate = New Date(2026, 11, 5)
        shipment.AlternateShipFromZipCode = "62702-1234"
        shipment.CustomerReferenceNumber = "Order <77>"
        shipment.SenderEmailFriendlyName = "Ann"
        shipment.SenderEmailAddress = "Ann <ann@example.com>"
        shipment.ReceipientEmailFriendlyName = "Pierre"
        shipment.RecipientEmailAddress = "pierre@example.org"
        shipment.WaiverOfSignatureFlag = True
        Dim response = service.SignatureConfirmationLabelRequest(shipment)
        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.Contains("<ServiceType>Media Mail</ServiceType><WaiverOfSignature>TRUE</WaiverOfSignature><POZipCode>62702</POZipCode><ImageType>TIF</ImageType>" &
            "<LabelDate>05/11/2026</LabelDate><CustomerRefNo>Order 77</CustomerRefNo><SenderName>Ann</SenderName><SenderEMail>ann@example.com</SenderEMail>" &
            "<RecipientName>Pierre</RecipientName><RecipientEMail>pierre@example.org</RecipientEMail></SignatureConfirmationV3.0Request>", response.RequestXMLDoc)
    End Sub
End Class
