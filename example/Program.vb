' Example: sends the predefined test request as a caller would, and prints its label if asked.
' Arguments: USPS user ID, unlock key, proxy host, proxy port [, printer name].
Imports USPSSignatureConfirmationTool

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: USPSSignatureConfirmationExample.exe USERID KEY PROXYHOST PROXYPORT [PRINTER]")
            Return 2
        End If
        Dim service As New USPSSignatureConfirmationService
        service.USPSUserID = args(0)
        service.ProxyEnabled = True
        service.ProxyAddress = args(2)
        service.ProxyPort = CInt(args(3))
        service.UnlockComponent(args(1))
        Console.WriteLine("IsUnlocked: " & service.IsUnlocked)
        Console.WriteLine("Version: " & service.Version)

        Dim response As USPSLabelResponse = service.PreDefinedSignatureConfirmationTestRequest2()
        Console.WriteLine("TransactionSuccessful: " & response.TransactionSuccessful)
        Console.WriteLine("TransactionErrorMessage: " & response.TransactionErrorMessage)
        Console.WriteLine("TrackingNumber: " & response.TrackingNumber)
        Console.WriteLine("Consignee: " & String.Join(" | ", response.ConsigneeName, response.ConsigneeCompany, response.ConsigneeSuiteOrApartment,
            response.ConsigneeStreetAddress, response.ConsigneeCity, response.ConsigneeState, response.ConsigneeZip5, response.ConsigneeZip4))

        If args.Length > 4 AndAlso response.TransactionSuccessful Then
            service.AssignPrinter(args(4))
            Dim message As String = ""
            Console.WriteLine("Printed on " & args(4) & ": " & service.PrintGraphicLabelImage(response, message) & " " & message)
        End If
        Return 0
    End Function
End Module
