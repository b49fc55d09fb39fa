Option Strict On
Option Explicit On


Imports System.Xml
Imports System

#Region "LabelRequestProcessor Private Class"
''' <summary>
''' Builds the request URL with its XML, sends it, checks for a service Error element, and then
''' copies the tracking number, images and returned consignee address into a USPSLabelResponse.
''' </summary>
Friend Class LabelRequestProcessor

    ''' <summary>
    ''' Certify and production use the secure host with different API names. Test uses a separate
    ''' plain http host. The request XML is appended directly after XML=.
    ''' </summary>
    Private Const CERTIFY_REQUEST_URL As String = "https://secure.shippingapis.com/ShippingAPI.dll?API=SignatureConfirmationCertifyV3&XML="
    Private Const PRODUCTION_REQUEST_URL As String = "https://secure.shippingapis.com/ShippingAPI.dll?API=SignatureConfirmationV3&XML="
    Private Const TEST_REQUEST_URL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=SignatureConfirmationV3&XML="


    ''' <summary>
    ''' Replaces any partly filled response with a new one that carries only the error message.
    ''' Fields read before a failure are therefore never returned.
    ''' </summary>
    Private Sub CreateErrorResponse(ByVal TransactionToProcess As ServiceResponse, ByRef ReturnedResponse As USPSLabelResponse)
        'always return the error message from the transaction
        ReturnedResponse = New USPSLabelResponse
        ReturnedResponse._transactionErrorMessage = TransactionToProcess.TransactionErrorMessage
    End Sub

    ' ===============================================================================
    'GATEKEPER FUNCTION FOR GETTING SIGNATURE CONFIRMATION LABELS
    '   START OF
    ' ===============================================================================
    Friend Function ProcessRequest(ByRef ShippingTransaction As USPSShippingTransaction, ByVal TheAccountInformation As ShippingLicense, ByVal TheKeyManager As LicenseChecker, ByVal Mode As String) As USPSLabelResponse
        ' Checks run in order: missing transaction, field validation, user ID, then unlock. The
        ' first failure sets IsError and its message, and no request is sent.
        Dim ReturnResponse As USPSLabelResponse
        Dim ReturnedTransaction As ServiceResponse
        Dim RequestName As String

        ReturnedTransaction = New ServiceResponse
        RequestName = ""
        ' Refreshed before IsDLLUnlocked is checked below, so that check sees the current state.
        TheKeyManager.RefreshUnlockStatus()

        ' Validate the Mail Image Label transaction object
        If IsNothing(ShippingTransaction) Then
            ReturnedTransaction.TransactionErrorMessage = "INVALID USPS SHIPPING TRANSACTION OBJECT"
            ReturnedTransaction.IsError = True
        ElseIf ShippingTransaction.ValidateFields(ReturnedTransaction.TransactionErrorMessage) = False Then
            ReturnedTransaction.IsError = True
        ElseIf TheAccountInformation.ValidateUserId(ReturnedTransaction.TransactionErrorMessage) = False Then
            ReturnedTransaction.IsError = True
        ElseIf TheKeyManager.IsDLLUnlocked = False Then
            ReturnedTransaction.IsError = True
            ReturnedTransaction.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
        Else
            ' Order matters. The builder fills SB and sets RequestName. The send reads SB. The
            ' error check and the extraction act only while IsError is still False. The extraction
            ' also needs the RequestName set here to form its XPath.
            LabelRequestManagerMessageBuilder(ShippingTransaction, ReturnedTransaction, Mode, RequestName, TheAccountInformation)
            ShippingUtilities.SendUspsGetRequest(ReturnedTransaction)
            CheckForMailImageLabelErrors(ReturnedTransaction)
            RetrieveMailImageLabel(ReturnedTransaction, RequestName, ReturnResponse, ShippingTransaction)
        End If

        ' On any error the response comes from CreateErrorResponse, and _transactionSuccessful
        ' stays at its default.
        If ReturnedTransaction.IsError = True Then
            'errored transaction, create error response
            Me.CreateErrorResponse(ReturnedTransaction, ReturnResponse)
        Else
            ReturnResponse._transactionSuccessful = True
        End If

        'Complete processing of the response object
        ReturnResponse._requestXml = ReturnedTransaction.SB.ToString
        ' The request text and response XML are attached on both paths. After a validation failure
        ' nothing was sent, so they hold only what ServiceResponse was created with.
        ReturnResponse._responseXml = ReturnedTransaction.XMLResponse.OuterXml

        'return the USPSLabelResponse object
        Return ReturnResponse
    End Function

    ''' <summary>
    ''' Appends the whole request in a fixed element order. Any Mode text other than Certify or
    ''' Production falls through to the test URL.
    ''' </summary>
    Private Sub LabelRequestManagerMessageBuilder(ByVal ShippingTransaction As USPSShippingTransaction, ByVal TheTransaction As ServiceResponse, ByVal Mode As String, ByRef RequestName As String, ByVal TheAccountInformation As ShippingLicense)
        'based on the mode, which is the type of the service being used, set the url and request name
        If Mode = "Certify" Then
            TheTransaction.SB.Append(CERTIFY_REQUEST_URL)
            ' Certify uses a different root name. The same name followed by "Response" is the
            ' XPath root used when reading the reply, so it must match what the service returns.
            RequestName = "SigConfirmCertifyV3.0"
        ElseIf Mode = "Production" Then
            TheTransaction.SB.Append(PRODUCTION_REQUEST_URL)
            RequestName = "SignatureConfirmationV3.0"
        Else
            TheTransaction.SB.Append(TEST_REQUEST_URL)
            RequestName = "SignatureConfirmationV3.0"
        End If

        'append the xml, do string concat so that we are only calling append once
        TheTransaction.SB.Append("<" & RequestName & "Request USERID=" & """" & TheAccountInformation.USPSUserID & """" & ">" & vbCrLf)

        ' Set Label Option
        If ShippingTransaction.LabelOption = USPSShippingTransaction.LabelOptions.LabelWithCustomerReceipt Then
            ' Option 1 for LabelWithCustomerReceipt and 2 for anything else, matching the enum
            ' values 1 and 2.
            TheTransaction.SB.Append("<Option>1</Option>")
        Else
            TheTransaction.SB.Append("<Option>2</Option>")
        End If

        'Always otherwise, even if empty add the ImageParameters tag for constitency
        TheTransaction.SB.Append("<ImageParameters />")

#Region "From ADDRESS Information"
        'Appending all XML for the From Address
        TheTransaction.SB.Append("<FromName>" & ShippingTransaction.ShipFromAddressInformation.Name & "</FromName>")
        ' Every address element is sent even when its value is empty. The optional elements
        ' further down are left out when empty.
        TheTransaction.SB.Append("<FromFirm>" & ShippingTransaction.ShipFromAddressInformation.Company & "</FromFirm>")
        ' Address1 carries the suite or apartment and Address2 the street line. The reply is read
        ' back the same way into SuiteOrApartment and StreetAddress.
        TheTransaction.SB.Append("<FromAddress1>" & ShippingTransaction.ShipFromAddressInformation.SuiteOrApartment & "</FromAddress1>")
        TheTransaction.SB.Append("<FromAddress2>" & ShippingTransaction.ShipFromAddressInformation.StreetAddress & "</FromAddress2>")
        TheTransaction.SB.Append("<FromCity>" & ShippingTransaction.ShipFromAddressInformation.City & "</FromCity>")
        TheTransaction.SB.Append("<FromState>" & ShippingTransaction.ShipFromAddressInformation.State & "</FromState>")
        TheTransaction.SB.Append("<FromZip5>" & ShippingTransaction.ShipFromAddressInformation.Zip5 & "</FromZip5>")
        TheTransaction.SB.Append("<FromZip4>" & ShippingTransaction.ShipFromAddressInformation.Zip4 & "</FromZip4>")
#End Region

#Region "TO ADDRESS Information"
        'appending all XML for the To Address
        TheTransaction.SB.Append("<ToName>" & ShippingTransaction.ConsigneeAddressInformation.Name & "</ToName>")
        TheTransaction.SB.Append("<ToFirm>" & ShippingTransaction.ConsigneeAddressInformation.Company & "</ToFirm>")
        TheTransaction.SB.Append("<ToAddress1>" & ShippingTransaction.ConsigneeAddressInformation.SuiteOrApartment & "</ToAddress1>")
        TheTransaction.SB.Append("<ToAddress2>" & ShippingTransaction.ConsigneeAddressInformation.StreetAddress & "</ToAddress2>")
        TheTransaction.SB.Append("<ToCity>" & ShippingTransaction.ConsigneeAddressInformation.City & "</ToCity>")
        TheTransaction.SB.Append("<ToState>" & ShippingTransaction.ConsigneeAddressInformation.State & "</ToState>")
        TheTransaction.SB.Append("<ToZip5>" & ShippingTransaction.ConsigneeAddressInformation.Zip5 & "</ToZip5>")
        TheTransaction.SB.Append("<ToZip4>" & ShippingTransaction.ConsigneeAddressInformation.Zip4 & "</ToZip4>")
#End Region

        'checking if the Weight in oounces fields have been completed, if not appending nothing
        If ShippingTransaction.WeightInOunces = 0 Then
            ' A weight of zero, which is the default and also what negative input becomes, is sent
            ' as an empty element rather than omitted.
            TheTransaction.SB.Append("<WeightInOunces />")
        Else
            TheTransaction.SB.Append("<WeightInOunces>" & CType(ShippingTransaction.WeightInOunces, String) & "</WeightInOunces>")
        End If

        'add the service information to the XML
        If ShippingTransaction.Service = USPSShippingTransaction.Services.FirstClass Then
            TheTransaction.SB.Append("<ServiceType>First Class</ServiceType>")
        ElseIf ShippingTransaction.Service = USPSShippingTransaction.Services.Priority Then
            TheTransaction.SB.Append("<ServiceType>Priority</ServiceType>")
        ElseIf ShippingTransaction.Service = USPSShippingTransaction.Services.BoundPrintedMatter Then
            TheTransaction.SB.Append("<ServiceType>Bound Printed Matter</ServiceType>")
        ElseIf ShippingTransaction.Service = USPSShippingTransaction.Services.LibraryMail Then
            TheTransaction.SB.Append("<ServiceType>Library Mail</ServiceType>")
        ElseIf ShippingTransaction.Service = USPSShippingTransaction.Services.MediaMail Then
            TheTransaction.SB.Append("<ServiceType>Media Mail</ServiceType>")
        Else
            ' Any service not matched above, including ParcelPost, is sent as Parcel Post. A new
            ' Services member needs its own branch.
            TheTransaction.SB.Append("<ServiceType>Parcel Post</ServiceType>")
        End If

        'adding the waiver of signature
        If ShippingTransaction.WaiverOfSignatureFlag = True Then
            TheTransaction.SB.Append("<WaiverOfSignature>TRUE</WaiverOfSignature>")
        End If

        'Adding SeperateReceiptPageRequested to response
        If ShippingTransaction.SeperateReceiptPageRequestedFlag = True Then
            TheTransaction.SB.Append("<SeparateReceiptPage>TRUE</SeparateReceiptPage>")
        End If

        ' Add Alternate ShipFromZipCode, if Alternate shipFromZipCode is used except if it is ""
        If ShippingTransaction.AlternateShipFromZipCode <> "" Then
            ' Recognised ZIP forms were already cut to five digits by the setter. Any other
            ' non-empty text is sent as trimmed.
            TheTransaction.SB.Append("<POZipCode>" & ShippingTransaction.AlternateShipFromZipCode & "</POZipCode>")
        End If

        'Check and see if they want the Tiff image as the image
        If ShippingTransaction.LabelImageType = USPSSignatureConfirmationService.ImageTypes.TIFF Then
            'set it to tif for when the request is being sent.
            TheTransaction.SB.Append("<ImageType>TIF</ImageType>")
        Else
            'Not a TIFF, so using the name of the image type
            TheTransaction.SB.Append("<ImageType>" & ShippingTransaction.LabelImageType.ToString & "</ImageType>")
        End If

        'adding PostDateLabelDate if it is entered
        If ShippingTransaction.HasPostDateLabelDateBeenEntered = True Then
            ' Sent only when the stored date differs from Date's default. It is formatted day
            ' first by BuildLabelDate.
            TheTransaction.SB.Append("<LabelDate>" & ShippingTransaction.BuildLabelDate() & "</LabelDate>")
        End If

        'adding customer reference number if entered
        If ShippingTransaction.CustomerReferenceNumber <> "" Then
            ' The reference number and the four email fields had markup stripped in ValidateFields
            ' before this point.
            TheTransaction.SB.Append("<CustomerRefNo>" & ShippingTransaction.CustomerReferenceNumber & "</CustomerRefNo>")
        End If

        'adding the Address Service Requested
        If ShippingTransaction.AddressServiceRequestedFlag = True Then
            TheTransaction.SB.Append("<AddressServiceRequested>TRUE</AddressServiceRequested>")
        End If

        ' Adding sender email friendly name if not empty
        If ShippingTransaction.SenderEmailFriendlyName <> "" Then
            TheTransaction.SB.Append("<SenderName>" & ShippingTransaction.SenderEmailFriendlyName & "</SenderName>")
        End If

        ' Adding sender email address if not empty
        If ShippingTransaction.SenderEmailAddress <> "" Then
            ' A valid address was passed through ExtractEmail during validation. If that call
            ' failed, the trimmed original is sent instead.
            TheTransaction.SB.Append("<SenderEMail>" & ShippingTransaction.SenderEmailAddress & "</SenderEMail>")
        End If

        ' Adding Recipient email friendly name if not empty
        If ShippingTransaction.ReceipientEmailFriendlyName <> "" Then
            TheTransaction.SB.Append("<RecipientName>" & ShippingTransaction.ReceipientEmailFriendlyName & "</RecipientName>")
        End If

        ' Adding Recipient email Address if not empty
        If ShippingTransaction.RecipientEmailAddress <> "" Then
            TheTransaction.SB.Append("<RecipientEMail>" & ShippingTransaction.RecipientEmailAddress & "</RecipientEMail>")
        End If

        'completing the XML
        TheTransaction.SB.Append("</" & RequestName & "Request>")
    End Sub

    ''' <summary>
    ''' Does nothing once an error is set. Each element is read only if present, so a missing
    ''' element leaves that response field at its default. Every XPath is "//" plus RequestName plus
    ''' "Response/...", so RequestName must be the one used when building the request.
    ''' </summary>
    Private Sub RetrieveMailImageLabel(ByVal TheTransaction As ServiceResponse, ByRef RequestName As String, ByRef ReturnedResponse As USPSLabelResponse, ByVal theShippingTransaction As USPSShippingTransaction)
        'Only process the reponse if there were no errors on the transaction object
        If TheTransaction.IsError = False Then
            'instantiating the return response object 
            ReturnedResponse = New USPSLabelResponse

#Region "Getting the information from the XML Response document"
            Try
                ' The image type comes from the request, not from the reply.
                ReturnedResponse._imageType = theShippingTransaction.LabelImageType

                ' Checking if the label image was requested to be a PDF, if so extracting the pdf data
                If ReturnedResponse._imageType = USPSSignatureConfirmationService.ImageTypes.PDF Then
                    'flagging the response object for PDF
                    ReturnedResponse._pdfRecord.USPSResponseActivatedImageTypePage = True
                ElseIf ReturnedResponse._imageType = USPSSignatureConfirmationService.ImageTypes.TIFF Then
                    'flagging the response object for TIFF
                    ReturnedResponse._graphicRecord.USPSResponseActivatedImageTypeImage = True
                End If

                ' Getting Signature Confirmation Number out of the response and saving it in the return label request object
                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/SignatureConfirmationNumber").Count <> 0 Then
                    ' The tracking number is trimmed. The name, firm, street and city fields go
                    ' through UnescapeXml, while state and ZIP fields are copied as they are.
                    ReturnedResponse._trackingNumber = TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/SignatureConfirmationNumber").InnerText.Trim
                End If

                ' Getting Signature Confirmation Label out of the response and saving it in the return label request object
                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/SignatureConfirmationLabel").Count <> 0 Then
                    If ReturnedResponse._imageType = USPSSignatureConfirmationService.ImageTypes.PDF Then
                        ' PDF is kept as raw bytes and TIFF is decoded into an Image. A bad base64
                        ' string or image data throws into the Catch below.
                        ReturnedResponse._pdfRecord.PDFPreshippedPackageLabel = Convert.FromBase64String(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/SignatureConfirmationLabel").InnerText)
                    ElseIf ReturnedResponse._imageType = USPSSignatureConfirmationService.ImageTypes.TIFF Then
                        ' Image.FromStream needs its stream to stay open while the image is in
                        ' use, so the stream is left to live with the image.
                        ReturnedResponse._graphicRecord.imgShippingLabelPage = System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/SignatureConfirmationLabel").InnerText)))
                    End If
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToName").Count <> 0 Then
                    ReturnedResponse._address.Name = ShippingUtilities.UnescapeXml(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToName").InnerText)
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToFirm").Count <> 0 Then
                    ReturnedResponse._address.Company = ShippingUtilities.UnescapeXml(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToFirm").InnerText)
                End If


                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToAddress1").Count <> 0 Then
                    ReturnedResponse._address.SuiteOrApartment = ShippingUtilities.UnescapeXml(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToAddress1").InnerText)
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToAddress2").Count <> 0 Then
                    ReturnedResponse._address.StreetAddress = ShippingUtilities.UnescapeXml(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToAddress2").InnerText)
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToCity").Count <> 0 Then
                    ReturnedResponse._address.City = ShippingUtilities.UnescapeXml(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToCity").InnerText)
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToState").Count <> 0 Then
                    ' Unlike the name and street fields, this value is not passed through
                    ' UnescapeXml.
                    ReturnedResponse._address.State = TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToState").InnerText
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToZip5").Count <> 0 Then
                    ReturnedResponse._address.Zip5 = TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToZip5").InnerText
                End If

                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/ToZip4").Count <> 0 Then
                    ReturnedResponse._address.Zip4 = TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/ToZip4").InnerText
                End If

                ' Extracting the postnet ID from the the response
                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/Postnet").Count <> 0 Then
                    ReturnedResponse._postnet = TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/Postnet").InnerText.Trim
                End If

                ' Getting Signature Confirmation Receipt out of the response and saving it in the return label request object
                If TheTransaction.XMLResponse.SelectNodes("//" & RequestName & "Response/SignatureConfirmationReceipt").Count <> 0 Then
                    If ReturnedResponse._imageType = USPSSignatureConfirmationService.ImageTypes.PDF Then
                        ReturnedResponse._pdfRecord.PDFCustomerReceipt = Convert.FromBase64String(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/SignatureConfirmationReceipt").InnerText)
                        ReturnedResponse._pdfRecord.CustomerReceiptPageFound = True
                    ElseIf ReturnedResponse._imageType = USPSSignatureConfirmationService.ImageTypes.TIFF Then
                        ' For TIFF the receipt is decoded into an Image, whereas for PDF it is
                        ' kept as bytes.
                        ReturnedResponse._graphicRecord.imgCustomerReceiptPage = System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(TheTransaction.XMLResponse.SelectSingleNode("//" & RequestName & "Response/SignatureConfirmationReceipt").InnerText)))
                        ReturnedResponse._graphicRecord.CustomerReceiptPageFound = True
                    End If
                End If
            Catch ex As Exception
                ' Any exception while reading, including decoding, makes the whole transaction an
                ' error. ProcessRequest then discards this partly filled response.
                TheTransaction.IsError = True
                TheTransaction.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
            End Try
#End Region
        End If
    End Sub

#Region "Common USPS LABEL Related Code"
    ''' <summary>
    ''' The XPath is relative to XMLResponse, so an Error element is found only as a direct child of
    ''' that node. Only the first Description found becomes the message.
    ''' </summary>
    Private Sub CheckForMailImageLabelErrors(ByVal TheTransaction As ServiceResponse)
        'If no errors at this point, checking the response from USPS for errors
        If TheTransaction.IsError = False AndAlso TheTransaction.XMLResponse.SelectNodes("./Error").Count <> 0 Then
            TheTransaction.IsError = True

            'at least one Error node was found, look for the description
            If TheTransaction.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
                ' Used when an Error element exists but carries no Description.
                TheTransaction.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
            Else
                'Error description node was found, getting the text of the description node for the error message
                TheTransaction.TransactionErrorMessage = TheTransaction.XMLResponse.SelectSingleNode("./Error/Description").InnerText
            End If
        End If
    End Sub
#End Region

End Class
#End Region
