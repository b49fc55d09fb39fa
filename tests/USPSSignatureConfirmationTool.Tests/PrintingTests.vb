Imports System.IO
Imports Xunit

' These tests print to the CUPS-PDF printer "PDF" that stubs/start.sh sets up; it writes each job
' as a PDF file in the PDF folder of the user's home.
Public Class PrintingTests
    Private Const CupsPdfPrinter As String = "PDF"

    <Fact>
    Public Sub PrinterIsAssignedAndUnassigned()
        Dim service As New USPSSignatureConfirmationService
        Assert.Contains(CupsPdfPrinter, service.GetListOfAvailablePrinters())
        Assert.False(service.IsPrinterAssigned)
        service.AssignPrinter(CupsPdfPrinter)
        Assert.True(service.IsPrinterAssigned)
        Assert.True(service.IsAssignedPrinterValid)
        Assert.Equal(CupsPdfPrinter, service.GetAssignedPrinterName)
        service.UnAssignPrinter()
        Assert.False(service.IsPrinterAssigned)
        Assert.False(service.IsAssignedPrinterValid)
        Assert.Equal("", service.GetAssignedPrinterName)
    End Sub

    <Fact>
    Public Sub PrintingIsRefusedUntilEverythingIsReady()
        Dim service = TestUnlock.UnlockedService()
        Dim message As String = Nothing
        Assert.False(service.PrintGraphicLabelImage(New USPSLabelResponse, message))
        Assert.Equal("USPS LABEL RESPONSE WAS NOT SUCCESSFUL", message)

        Dim response = SuccessfulTifResponse(service)
        Assert.False(service.PrintGraphicLabelImage(response, message))
        Assert.Equal("PRINTER IS NOT ASSIGNED", message)
        service.AssignPrinter("No Such Printer")
        Assert.False(service.PrintGraphicLabelImage(response, message))
        Assert.Equal("ASSIGNED PRINTER 'No Such Printer' IS NOT VALID", message)

        Dim locked As New USPSSignatureConfirmationService
        locked.AssignPrinter(CupsPdfPrinter)
        Assert.False(locked.PrintGraphicLabelImage(response, message))
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", message)
    End Sub

    <Fact>
    Public Sub TifLabelAndReceiptPrint()
        Dim service = TestUnlock.UnlockedService()
        Dim response = SuccessfulTifResponse(service)
        Dim output = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim before = If(Directory.Exists(output), Directory.GetFiles(output, "*.pdf").Length, 0)
        service.AssignPrinter(CupsPdfPrinter)
        Dim message As String = Nothing
        Assert.True(service.PrintGraphicLabelImage(response, message), message)
        Assert.Equal("", message)
        ' The label and the receipt are printed as two jobs; CUPS-PDF writes them in the background.
        Dim deadline = Date.Now.AddSeconds(60)
        Do While Date.Now < deadline AndAlso (Not Directory.Exists(output) OrElse Directory.GetFiles(output, "*.pdf").Length < before + 2)
            Threading.Thread.Sleep(250)
        Loop
        Assert.Equal(before + 2, Directory.GetFiles(output, "*.pdf").Length)
    End Sub

    Private Shared Function SuccessfulTifResponse(service As USPSSignatureConfirmationService) As USPSLabelResponse
        LabelRequestTests.UseStandIn(service)
        Try
            Dim response = service.SignatureConfirmationLabelRequest(LabelRequestTests.Transaction(USPSSignatureConfirmationService.ImageTypes.TIFF))
            Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
            Return response
        Finally
            service.ProxyEnabled = False
        End Try
    End Function
End Class
