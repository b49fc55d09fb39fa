Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml

#Region "USPS Label Response"


''' <summary>
''' Code in this assembly fills the Friend fields. Outside callers see only read-only
''' properties.
''' </summary>
<Serializable()> Public Class USPSLabelResponse

    Friend _address As _AddressBase
    Friend _trackingNumber As String = ""
    Friend _transactionErrorMessage As String = ""
    Friend _transactionSuccessful As Boolean = False
    Friend _graphicRecord As _GraphicRecord
    Friend _pdfRecord As _PDFRecord
    Friend _imageType As USPSSignatureConfirmationService.ImageTypes
    Friend _postnet As String = ""
    Friend _requestXml As String
    Friend _responseXml As String

    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return _responseXml
        End Get
    End Property
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return _requestXml
        End Get
    End Property
    'objects
    Public ReadOnly Property PDFLabelImageResponse() As _PDFRecord
        Get
            Return _pdfRecord
        End Get
    End Property
    Public ReadOnly Property GraphicLabelImageResponse() As _GraphicRecord
        Get
            Return _graphicRecord
        End Get
    End Property

    'properties
    Public ReadOnly Property LabelImageType() As USPSSignatureConfirmationService.ImageTypes
        Get
            Return _imageType
        End Get
    End Property
    Public ReadOnly Property ConsigneeName() As String
        Get
            Return _address.Name
        End Get
    End Property
    Public ReadOnly Property ConsigneeCompany() As String
        Get
            Return _address.Company
        End Get
    End Property
    Public ReadOnly Property ConsigneeZip5() As String
        Get
            Return _address.Zip5
        End Get
    End Property
    Public ReadOnly Property ConsigneeZip4() As String
        Get
            Return _address.Zip4
        End Get
    End Property
    Public ReadOnly Property ConsigneeState() As String
        Get
            Return _address.State
        End Get
    End Property
    Public ReadOnly Property ConsigneeCity() As String
        Get
            Return _address.City
        End Get
    End Property
    Public ReadOnly Property ConsigneeSuiteOrApartment() As String
        Get
            Return _address.SuiteOrApartment
        End Get
    End Property
    Public ReadOnly Property ConsigneeStreetAddress() As String
        Get
            Return _address.StreetAddress
        End Get
    End Property
    Public ReadOnly Property Postnet() As String
        Get
            Return _postnet
        End Get
    End Property
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return _transactionSuccessful
        End Get
    End Property
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return _transactionErrorMessage
        End Get
    End Property
    Public ReadOnly Property TrackingNumber() As String
        Get
            Return _trackingNumber
        End Get
    End Property

    ''' <summary>
    ''' Every sub-object is created here, so on a new instance the Consignee getters do not go
    ''' through Nothing, and the record getters return empty records rather than Nothing.
    ''' </summary>
    Public Sub New()

        _address = New _AddressBase
        _graphicRecord = New _GraphicRecord
        _pdfRecord = New _PDFRecord
        _imageType = USPSSignatureConfirmationService.ImageTypes.None
        _requestXml = ""
        _responseXml = ""

    End Sub


End Class

#End Region

#Region "HTTPS Request Response Service"



#Region "Private Class--LicenseChecker"


Friend Class LicenseChecker

    Private blnUnlockCheck, blnDLLUnlocked As Boolean
    Private lngOpenCheck As Integer
    Private mutOpenMutex As Threading.Mutex
    Private strRegistryPath As String
    Private Const PrivateKeyResource As String = "PR.xml"
    Private Const PublicKeyResource As String = "PU.xml"
    Private strHashAddtion As String

    Public Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)

        blnUnlockCheck = True
        blnDLLUnlocked = False
        lngOpenCheck = 0
        mutOpenMutex = New Threading.Mutex
        strRegistryPath = RegistryPath
        strHashAddtion = HashAddition

    End Sub

    ''' <summary>
    ''' This sub can only clear the unlock, never set it. It does work only while the DLL is
    ''' unlocked and blnUnlockCheck is True, which holds after a registry-based unlock. A
    ''' key-based unlock sets blnUnlockCheck False, so this sub then does nothing, and once
    ''' locked only ValidateLicenseKey can unlock again.
    ''' </summary>
    Friend Sub RefreshUnlockStatus()

        'this sub forces a check against the registry
        'for each frequency specified; if frequency is 5
        'it will check registry on every 5th call to this sub
        'once check begins; it will not stop checking
        'until a successful check occurs. Then it will stop
        'checking until the frequency specified is met again

        'once called with hard coded frequency
        'it will be called the number of times
        'before retrying the registry to see if qualification
        'is met

        mutOpenMutex.WaitOne()

        ' The mutex is taken before the Try so the counter and both flags change under one
        ' lock across threads. The Finally releases it on every path.
        Try

            Dim rkyNode As Microsoft.Win32.RegistryKey
            Dim strDate As String

            If blnDLLUnlocked Then
                If blnUnlockCheck Then

                    lngOpenCheck += 1
                    ' The counter advances only on calls made while unlocked with checking on,
                    ' so the registry is read on the 5th, 10th, 15th such call and the counter
                    ' is set back to 0 each time.
                    If lngOpenCheck Mod 5 = 0 Then

                        'reset counter
                        lngOpenCheck = 0

                        'checking on every 5th call
                        'check DLL authentication
                        'check registry for active date

                        'check to see if node has been created
                        rkyNode = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegistryPath, False)

                        If IsNothing(rkyNode) Then
                            'no node, reset to try again
                            blnUnlockCheck = True
                            blnDLLUnlocked = False
                        Else

                            ' GetValue returns Nothing when the value is missing, and in VB
                            ' Nothing = "" is True, so a missing value is handled the same as
                            ' an empty one.
                            strDate = rkyNode.GetValue("KEY")

                            If strDate = "" Then
                                'if key is empty; continue to check registry
                                blnUnlockCheck = True
                                blnDLLUnlocked = False
                            Else

                                'decrypt string
                                'value is today's date at time activated

                                'if date increases by one month
                                'it is no longer unlocked
                                'regardless of whether or not value 
                                'is changed in registry
                                If Date.Compare(Date.Now, Convert.ToDateTime(DecryptData(strDate)).AddDays(30)) > 0 Then
                                    'kill the dll
                                    blnDLLUnlocked = False
                                    blnUnlockCheck = True
                                ElseIf Date.Compare(Date.Now, Convert.ToDateTime(DecryptData(strDate))) < 0 Then
                                    blnDLLUnlocked = False
                                    blnUnlockCheck = True
                                End If

                            End If

                        End If

                    End If

                End If
            End If

        Catch ex As Exception

            ' Any failure here locks the DLL: a missing key resource, bad Base64, a failed
            ' decrypt or a string Convert.ToDateTime cannot parse.
            blnDLLUnlocked = False
            blnUnlockCheck = True

        Finally

            mutOpenMutex.ReleaseMutex()

        End Try

    End Sub

    ''' <summary>
    ''' The resource is looked up as assembly name + "." + AssemblyReference. On any failure
    ''' EncryptionKey is left unchanged (Nothing as the callers pass it), so FromXmlString
    ''' throws and the callers' Catch keeps the DLL locked.
    ''' </summary>
    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)

        Try

            'load from embedded resource
            Dim strAssemblyName As String = Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString()
            Dim strmFile As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strAssemblyName + "." + AssemblyReference)
            Dim rdrFile As New StreamReader(strmFile)

            EncryptionKey = rdrFile.ReadToEnd()
            rdrFile.Close()

        Catch ex As Exception

        End Try

    End Sub

    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return blnDLLUnlocked
        End Get
    End Property


    ''' <summary>
    ''' There are two ways to unlock. A matching key sets blnUnlockCheck False, so
    ''' RefreshUnlockStatus never rechecks. A registry time less than 30 days old leaves
    ''' blnUnlockCheck True, so RefreshUnlockStatus keeps rechecking. The final unlock flag is
    ''' returned.
    ''' </summary>
    Friend Function ValidateLicenseKey(ByVal strKey As String) As Boolean

        Dim strValues() As String
        Dim shaSHA As New SHA1CryptoServiceProvider
        Dim rkyNode As Microsoft.Win32.RegistryKey
        Dim strData As String

        'assume failure until the end
        blnUnlockCheck = True
        ' Both flags are reset before any test, so the early Return False lines and the Catch
        ' all leave the DLL locked.
        blnDLLUnlocked = False

        Try

            If IsNothing(strKey) Then Return False

            strKey = strKey.Trim

            If strKey = "" Then Return False

            ' Splitting on "_" must give exactly two parts. A key with any other number of
            ' underscores skips the hash test and falls through to the registry check.
            strValues = strKey.Split("_")

            'command line parameter
            'KeyParam:SHA1String+"_"+EncryptedDateTimeString

            If strValues.Length = 2 Then

                'first confirm the string matches
                If Convert.ToBase64String(shaSHA.ComputeHash(System.Text.Encoding.UTF8.GetBytes(strValues(0) & System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(strHashAddtion))))) = strValues(1) Then

                    ' The key passes only when the Base64 SHA-1 of part one joined with the
                    ' decoded hash addition equals part two exactly. The comparison is
                    ' case-sensitive.
                    blnUnlockCheck = False
                    blnDLLUnlocked = True

                    ' Exit Try skips the registry check so it cannot change the flags set by a
                    ' matching key.
                    Exit Try

                End If

            End If

            'check to see if registry is valid

            'if still within 30 days, command line is not required
            rkyNode = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegistryPath, False)

            ' With no node or no value, the DLL stays locked from the reset above.
            If IsNothing(rkyNode) Then
            Else

                strData = rkyNode.GetValue("KEY")

                If strData = "" Then
                Else

                    ' Only the 30-day upper bound is tested here. RefreshUnlockStatus also
                    ' locks on a stored time later than Now at its next registry read.
                    If Date.Now < Convert.ToDateTime(DecryptData(strData)).AddDays(30) Then
                        'as long as the date time string is less than 30 days
                        blnDLLUnlocked = True
                        blnUnlockCheck = True
                    End If

                End If

            End If

        Catch ex As Exception

            blnUnlockCheck = True
            blnDLLUnlocked = False

        End Try

        Return blnDLLUnlocked

    End Function

    ''' <summary>
    ''' This decrypts with the key in the PR.xml resource using PKCS#1 v1.5 padding (False).
    ''' EncryptData must use the same padding. The result is read as ASCII and must parse with
    ''' Convert.ToDateTime under the current culture.
    ''' </summary>
    Private Function DecryptData(ByVal EncryptedValue As String) As String

        Dim rsaCrypt As New RSACryptoServiceProvider
        Dim strEncryptionKey As String

        InitializeEncryptionKey(strEncryptionKey, PrivateKeyResource)
        rsaCrypt.FromXmlString(strEncryptionKey)
        DecryptData = System.Text.Encoding.ASCII.GetString(rsaCrypt.Decrypt(Convert.FromBase64String(EncryptedValue), False))

    End Function


    ''' <summary>
    ''' The output is Base64 that DecryptData can read. Input is encoded as ASCII, so any
    ''' non-ASCII character is stored as "?".
    ''' </summary>
    Private Function EncryptData(ByVal ValueToEncrypt As String) As String

        Dim rsaCrypt As New RSACryptoServiceProvider
        Dim strEncryptionKey As String

        InitializeEncryptionKey(strEncryptionKey, PublicKeyResource)
        rsaCrypt.FromXmlString(strEncryptionKey)
        EncryptData = Convert.ToBase64String(rsaCrypt.Encrypt(System.Text.Encoding.ASCII.GetBytes(ValueToEncrypt), False))

    End Function

End Class

#End Region

#Region "Private Class -- ServiceResponse"

''' <summary>
''' One instance carries a request through the send subs. The first failure sets IsError, and
''' the later send subs then exit at once.
''' </summary>
Friend Class ServiceResponse

    'outbound boundary for USPS label only
    'purpose is to hold generated string and respective some
    'error checking (easily)

    'generalized error checking for attributes is
    'handled at class levels
    'make sure all classes set these values

    Private objOutboundSB As Text.StringBuilder
    Private blnError As Boolean = False
    Private objXMLResponse As XmlDocument
    Private strTransactionErrorMessage As String
    Private strTransactionErrorCode As String

    Public Sub New()

        objOutboundSB = New Text.StringBuilder
        blnError = False
        objXMLResponse = New XmlDocument
        strTransactionErrorMessage = ""
        strTransactionErrorCode = ""

    End Sub


    Public Property TransactionErrorCode() As String
        Get
            Return strTransactionErrorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                strTransactionErrorCode = Value.Trim
            End If
        End Set
    End Property
    Public Property TransactionErrorMessage() As String
        Get
            Return strTransactionErrorMessage
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Messages are stored trimmed and upper-cased. Nothing is ignored and the
                ' previous message is kept.
                strTransactionErrorMessage = Value.Trim.ToUpper
            End If
        End Set
    End Property
    Public Property XMLResponse() As XmlDocument
        Get
            Return objXMLResponse
        End Get
        Set(ByVal Value As XmlDocument)
            ' Nothing is ignored, so XMLResponse is never Nothing and the senders can load
            ' straight into it.
            If Not IsNothing(Value) Then
                objXMLResponse = Value
            End If
        End Set
    End Property
    Public Property IsError() As Boolean
        Get
            Return blnError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                blnError = Value
            End If
        End Set
    End Property
    Public Property SB() As Text.StringBuilder
        Get
            Return objOutboundSB
        End Get
        Set(ByVal Value As Text.StringBuilder)
            objOutboundSB = Value
        End Set
    End Property


End Class

#End Region

#Region "Private Class--ProxySettings"


Friend Class ProxySettings

    'boolean
    Private blnProxyEnabled As Boolean
    'strings

    Private strProxyID As String
    Private strProxyPassword As String
    Private strProxyDomain As String
    Private strProxyAddress As String
    'integers
    Private intProxyPort As Integer

    Public Sub New()
        'default values set here
        blnProxyEnabled = False
        strProxyID = ""
        strProxyPassword = ""
        strProxyDomain = ""
        strProxyAddress = ""
        intProxyPort = 0

    End Sub


    Public Property ProxyPort() As Integer
        Get
            Return intProxyPort
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                ' Negative ports are ignored and the previous value kept. 0 means no port, and
                ' the senders then use the address alone.
                If Value >= 0 Then
                    intProxyPort = Value
                End If
            End If
        End Set
    End Property
    Public Property ProxyAddress() As String
        Get
            Return strProxyAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                strProxyAddress = Value.Trim
            End If
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return strProxyDomain
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                strProxyDomain = Value.Trim
            End If
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            Return strProxyPassword
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                strProxyPassword = Value.Trim
            End If
        End Set
    End Property
    Public Property ProxyID() As String
        Get
            Return strProxyID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                strProxyID = Value.Trim
            End If
        End Set
    End Property
    Public Property ProxyEnabled() As Boolean
        Get
            Return blnProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                blnProxyEnabled = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks run in order ID, password, address, and the first missing one is reported.
    ''' ErrorMessage is written only when False is returned. Domain and port are optional.
    ''' </summary>
    Friend Function ValidateProxySettings(ByRef ErrorMessage As String) As Boolean

        'invalid field lead to ValidateProxySettings() to be false

        If Not blnProxyEnabled Then
            Return True

        ElseIf strProxyID = "" Then
            ErrorMessage = "Proxy ID is required when proxy is enabled"

        ElseIf strProxyPassword = "" Then
            ErrorMessage = "Proxy Password is required when proxy is enabled"

        ElseIf strProxyAddress = "" Then
            ErrorMessage = "Proxy Address is required"

        Else
            Return True
        End If

        Return False

    End Function

End Class

#End Region

#End Region

#Region "Public Class--_PDFRecord"

''' <summary>
''' Both page arrays start empty. The save functions refuse unless the active flag is set and
''' the page has bytes.
''' </summary>
<Serializable()> Public Class _PDFRecord

    Friend PDFCustomerReceipt() As Byte
    Friend CustomerReceiptPageFound As Boolean = False
    Friend PDFPreshippedPackageLabel() As Byte
    Friend USPSResponseActivatedImageTypePage As Boolean = False

    'this sub is a bit redundant; see here (comments and all)
    'we are basically spelling-out two different replications for saving images
    'modularity would allow them to pass a file and byte(s) to us
    'we then go ahead and save
    'As it stands, they must first validate that the desired image is active
    'then look at the boolean variable indicating whether or not the
    'particular page is present
    'then they must get the file name
    'then call the save sub below
    'very cumbersome; use shortcut routines
    'two shortcut routines allow them to save the PDF page (which is actually a stream of bytes)
    'to a file of their choice
    'more info in comments on shortcut routines

    Public Sub New()

        ' ReDim(-1) gives zero-length arrays, so the Length checks never run into Nothing.
        ReDim PDFCustomerReceipt(-1)
        ReDim PDFPreshippedPackageLabel(-1)

    End Sub


    Public Function SaveCustomerReceiptPage(ByVal FileName As String) As Boolean

        'end users would be allowed to read valued from within the
        'USPSLabelResponse object and they can save them
        'here we give them the ability to just save the
        'one page of the pdf by calling a function respective to the page
        'we give them here to validate the files length, existence, etc.
        'before trying to save it

        'first make sure image type is actually true
        'make sure file has a length
        'make sure flag has been set 

        If Not USPSResponseActivatedImageTypePage Then Return False
        If Not CustomerReceiptPageFound Then Return False

        If IsNothing(FileName) Then Return False
        ' An empty page returns False before any file is created.
        If PDFCustomerReceipt.Length = 0 Then Return False

        FileName = FileName.Trim
        If FileName = "" Then Return False

        Return SaveFile(FileName, PDFCustomerReceipt)

    End Function


    ''' <summary>
    ''' Unlike SaveCustomerReceiptPage, there is no found-flag test. Only the active flag and a
    ''' non-empty byte array are required.
    ''' </summary>
    Public Function SaveShippingLabelPage(ByVal FileName As String) As Boolean

        'end users would be allowed to read valued from within the
        'USPSLabelResponse object and they can save them
        'here we give them the ability to just save the
        'one page of the pdf by calling a function respective to the page
        'we give them here to validate the files length, existence, etc.
        'before trying to save it

        'first make sure image type is actually true
        'make sure file has a length

        If Not USPSResponseActivatedImageTypePage Then Return False

        If IsNothing(FileName) Then Return False
        If PDFPreshippedPackageLabel.Length = 0 Then Return False

        FileName = FileName.Trim
        If FileName = "" Then Return False

        Return SaveFile(FileName, PDFPreshippedPackageLabel)

    End Function


    Private Function SaveFile(ByVal FileName As String, ByVal PDFImageData As Byte()) As Boolean

        'validate length before calling
        'validate existence


        Dim objStream As FileStream

        'should be safe file name for both
        Try

            ' FileMode.Create replaces an existing file. Any IO error returns False instead of
            ' throwing.
            objStream = New FileStream(FileName, FileMode.Create)
            Using objStream
                objStream.Write(PDFImageData, 0, PDFImageData.Length)
            End Using
            Return True

        Catch exc As Exception

            Return False

        End Try

    End Function


    Public ReadOnly Property ActiveImageResponse() As Boolean
        Get
            Return USPSResponseActivatedImageTypePage
        End Get
    End Property
    Public ReadOnly Property CustomerReceiptPage() As Byte()
        Get
            Return PDFCustomerReceipt
        End Get
    End Property
    Public ReadOnly Property ShippingLabelPage() As Byte()
        Get
            Return PDFPreshippedPackageLabel
        End Get
    End Property
    Public ReadOnly Property CustomerReceiptPageFoundFlag() As Boolean
        Get
            Return CustomerReceiptPageFound
        End Get
    End Property

End Class

#End Region

#Region "Private Class--LabelPrinter"

Friend Class LabelPrinter

    Private WithEvents PrintDocument1 As New System.Drawing.Printing.PrintDocument
    Private strAssignedPrinter As String = ""
    Private printMutex As New System.Threading.Mutex
    Private imgImage As System.Drawing.Image

    ''' <summary>
    ''' This draws whatever imgImage holds when the event fires. Print raises PrintPage before
    ''' it returns, so imgImage has to be assigned before each Print call.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage

        Dim graphPrint As System.Drawing.Graphics = e.Graphics
        graphPrint.DrawImage(imgImage, 0, 0, imgImage.Width, imgImage.Height)

    End Sub

    Private Function IsReadyToPrintImageLabelResponseObject(ByVal ResponseObject As USPSSignatureConfirmationTool.USPSLabelResponse, ByRef ErrorMessage As String) As Boolean

        Dim blnActive As Boolean = False

        If IsNothing(ResponseObject) Then
            ErrorMessage = "INVALID USPS LABEL RESPONSE"
        ElseIf Not ResponseObject.TransactionSuccessful Then
            ErrorMessage = "USPS LABEL RESPONSE WAS NOT SUCCESSFUL"
        ElseIf IsNothing(ResponseObject.GraphicLabelImageResponse) Then
            ErrorMessage = "INVALID GRAPHIC LABEL IMAGE RESPONSE"
        ElseIf Not ResponseObject.GraphicLabelImageResponse.USPSResponseActivatedImageTypeImage Then
            ErrorMessage = "GRAPHIC LABEL IMAGE RESPONSE NOT ACTIVE"
        Else
            blnActive = True
        End If

        Return blnActive

    End Function

    Friend Function PrintLabel(ByVal ResponseObject As USPSSignatureConfirmationTool.USPSLabelResponse, ByRef ErrorMessage As String, ByVal KeyManager As LicenseChecker) As Boolean

        ' False is the default result. ErrorMessage stays "" only when every page printed.
        PrintLabel = False
        ErrorMessage = ""


        'first validate the unlock status
        KeyManager.RefreshUnlockStatus()

        'print shipping label first
        'if a customer receipt was found print that one also

        If IsReadyToPrintImageLabelResponseObject(ResponseObject, ErrorMessage) Then

            ' The printer checks come before the unlock check, so a printer problem is
            ' reported first even when the DLL is locked.
            If Not IsPrinterAssigned Then
                ErrorMessage = "PRINTER IS NOT ASSIGNED"
            ElseIf Not IsAssignedPrinterValid Then
                ErrorMessage = "ASSIGNED PRINTER '" & strAssignedPrinter & "' IS NOT VALID"
            ElseIf Not KeyManager.IsDLLUnlocked Then
                ErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
            Else

                ' Holding the mutex stops another thread from swapping imgImage between its
                ' assignment and Print.
                printMutex.WaitOne()

                Try

                    ' At the printer's default page unit of 1/100 inch, 850 by 1100 is 8.5 by
                    ' 11 inches. GetThumbnailImage stretches the page to that size whatever
                    ' its aspect ratio.
                    imgImage = ResponseObject.GraphicLabelImageResponse.imgShippingLabelPage.GetThumbnailImage(850, 1100, Nothing, Nothing)
                    PrintDocument1.Print()

                    'print customer receipt
                    If ResponseObject.GraphicLabelImageResponse.CustomerReceiptPageFound Then
                        imgImage.Dispose()
                        imgImage = ResponseObject.GraphicLabelImageResponse.imgCustomerReceiptPage.GetThumbnailImage(850, 1100, Nothing, Nothing)
                        PrintDocument1.Print()
                    End If

                    ' Returning inside the Try still runs the Finally, so the mutex is
                    ' released.
                    Return True

                Catch com As System.ComponentModel.Win32Exception
                    ' If the label printed and the receipt then failed, False is still
                    ' returned even though one page has already printed.
                    ErrorMessage = "DOCUMENT FAILED TO PRINT: ERROR COMMUNICATING WITH PRINTER (" & PrintDocument1.PrinterSettings.PrinterName & ")"
                    Exit Try
                Catch exc As Exception
                    ErrorMessage = "DOCUMENT FAILED TO PRINT: " & exc.ToString
                    Exit Try
                Finally
                    If Not IsNothing(imgImage) Then imgImage.Dispose()
                    printMutex.ReleaseMutex()
                End Try

            End If

        End If

    End Function

    Friend ReadOnly Property IsPrinterAssigned() As Boolean
        Get
            Return (strAssignedPrinter <> "")
        End Get
    End Property
    Friend ReadOnly Property IsAssignedPrinterValid() As Boolean
        Get
            If IsPrinterAssigned Then
                ' IsValid applies to the name last written to PrinterSettings by
                ' AssignedPrinter.
                If PrintDocument1.PrinterSettings.IsValid Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property
    Friend ReadOnly Property GetAssignedPrinterName() As String
        Get
            Return strAssignedPrinter
        End Get
    End Property
    Friend Property AssignedPrinter() As String
        Get
            Return strAssignedPrinter
        End Get
        Set(ByVal Value As String)

            ' Nothing is ignored. A value that is blank after trimming clears the stored name
            ' but leaves PrinterSettings on its previous printer. IsPrinterAssigned is then
            ' False, so PrintLabel refuses to print.
            If Not IsNothing(Value) Then
                strAssignedPrinter = Value.Trim
                If strAssignedPrinter <> "" Then
                    Try
                        PrintDocument1.PrinterSettings.PrinterName = strAssignedPrinter
                    Catch ex As NullReferenceException
                        ' Mono throws here for a name that CUPS does not know, after storing
                        ' it, so IsValid then reports that name as not valid.
                    End Try
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' This returns an empty array, never Nothing, when no printers are installed.
    ''' </summary>
    Friend Function GetInstalledPrinters() As String()

        Dim prnCol As System.Drawing.Printing.PrinterSettings.StringCollection
        Dim varPrinters() As String, ndx As Integer

        prnCol = System.Drawing.Printing.PrinterSettings.InstalledPrinters
        If prnCol.Count = 0 Then
            Return New String() {}
        Else

            ReDim varPrinters(prnCol.Count - 1)
            For ndx = 0 To prnCol.Count - 1
                varPrinters(ndx) = prnCol.Item(ndx)
            Next
            Return varPrinters

        End If

    End Function

End Class

#End Region

#Region "Public Class--_GraphicRecord"

''' <summary>
''' Both images are Nothing until set. PrintLabel reads imgShippingLabelPage only when
''' USPSResponseActivatedImageTypeImage is True, and reads the receipt only when
''' CustomerReceiptPageFound is also True.
''' </summary>
<Serializable()> Public Class _GraphicRecord

    'hold both customer receipt version of image and preshipped label as well
    'similiar layout
    Friend imgCustomerReceiptPage As System.Drawing.Image
    Friend CustomerReceiptPageFound As Boolean

    Friend imgShippingLabelPage As System.Drawing.Image
    Friend USPSResponseActivatedImageTypeImage As Boolean


    Public Sub New()

        CustomerReceiptPageFound = False
        USPSResponseActivatedImageTypeImage = False

    End Sub


    Public ReadOnly Property ActiveImageResponse() As Boolean
        Get
            Return USPSResponseActivatedImageTypeImage
        End Get
    End Property
    Public ReadOnly Property CustomerReceiptPage() As System.Drawing.Image
        Get
            Return imgCustomerReceiptPage
        End Get
    End Property
    Public ReadOnly Property ShippingLabelPage() As System.Drawing.Image
        Get
            Return imgShippingLabelPage
        End Get
    End Property
    Public ReadOnly Property CustomerReceiptPageFoundFlag() As Boolean
        Get
            Return CustomerReceiptPageFound
        End Get
    End Property

End Class

#End Region

Friend Module ShippingUtilities

    ''' <summary>
    ''' With no trailing $, this matches the first five digits of a longer string.
    ''' ExtractFiveDigitZip("123456789") gives "12345", and IsValidZip5Pattern is True for it.
    ''' </summary>
    Private Const strFiveDigitPattern As String = "^(\d{5})(?x)"
    Private Const strZip4Pattern As String = "^(\d{4})(?x)$"
    ''' <summary>
    ''' The hyphen is required, as in "12345-6789". strNineDigitPattern takes the same digits
    ''' without it, as "123456789".
    ''' </summary>
    Private Const strZip9Pattern As String = "^(\d{5})-(\d{4})(?x)$"
    Private Const strNineDigitPattern As String = "^(\d{9})(?x)$"
    ''' <summary>
    ''' The pattern is unanchored, so IsValidEmailAddress is True when any part of the text
    ''' matches. ExtractEmail returns the first match, or "" when there is none.
    ''' </summary>
    Private Const strEmailPattern As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    ''' <summary>
    ''' Exactly ten digits with no separators. "012-345-6789" fails, while ExtractDigits on it
    ''' gives "0123456789", which passes.
    ''' </summary>
    Private Const strPhoneNumberPattern As String = "^(\d{10})(?x)$"
    Friend _proxySettings As New ProxySettings
    ''' <summary>
    ''' This is 60 seconds, and all three senders use it.
    ''' </summary>
    Friend _timeoutMilliseconds As Integer = 60000

    Friend Function FormatMonthYear(ByVal DateToFormat As Date) As String

        If IsNothing(DateToFormat) Then Return ""
        ' The result is six characters: the month padded to two digits, then the four-digit
        ' year.
        Return Format(DateToFormat, "MMyyyy")

    End Function

    Friend Function FormatDate(ByVal DateToFormat As Date) As String


        If IsNothing(DateToFormat) Then Return ""
        ' The result is eight characters: year, then month, then day, each padded.
        Return Format(DateToFormat, "yyyyMMdd")

    End Function


    ''' <summary>
    ''' This keeps only characters for which Char.IsDigit is True, in their original order.
    ''' Char.IsDigit also accepts Unicode decimal digits from other scripts. Nothing gives "".
    ''' </summary>
    Friend Function ExtractDigits(ByVal textstr As String) As String
        Dim intIndex As Integer
        Dim chr As Char
        Dim result As String = ""
        ' Iterate through the string of text, adding each digit that is found
        ' to the end of the 'result' string.
        If IsNothing(textstr) Then Return result
        For intIndex = 0 To textstr.Length - 1
            chr = textstr(intIndex)
            If Char.IsDigit(chr) Then
                result += chr
            End If
        Next
        Return result
    End Function

#Region "Validation routines"

    ''' <summary>
    ''' All the Is and Extract properties pass their argument straight to Regex, which throws
    ''' ArgumentNullException on Nothing. The Extract properties return "" when nothing matches.
    ''' </summary>
    Friend ReadOnly Property IsTenDigitNumber(ByVal str As String) As Boolean
        Get
            Return Regex.IsMatch(str, strPhoneNumberPattern)
        End Get
    End Property

    Friend ReadOnly Property ExtractEmail(ByVal str As String) As String
        Get
            Dim mch As Match = Regex.Match(str, strEmailPattern, RegexOptions.IgnoreCase)
            Return mch.ToString
        End Get
    End Property

    Friend ReadOnly Property IsValidEmailAddress(ByVal str As String) As Boolean
        Get
            Return Regex.IsMatch(str, strEmailPattern, RegexOptions.IgnoreCase)
        End Get
    End Property


    Friend ReadOnly Property ExtractNineDigitZip(ByVal str As String) As String
        Get
            Dim mch As Match = Regex.Match(str, strNineDigitPattern)
            Return mch.ToString
        End Get
    End Property

    Friend ReadOnly Property IsValidZip5(ByVal str As String) As Boolean
        Get
            Return Regex.IsMatch(str, strFiveDigitPattern & "$")
        End Get
    End Property


    Friend ReadOnly Property ExtractZipPlus4(ByVal str As String) As String
        Get
            Dim mch As Match

            mch = Regex.Match(str, strZip9Pattern)
            Return mch.ToString
        End Get
    End Property

    Friend ReadOnly Property IsValidZip9(ByVal str As String) As Boolean
        Get
            Return Regex.IsMatch(str, strZip9Pattern)
        End Get
    End Property


    Friend ReadOnly Property IsValidZip5Pattern(ByVal str As String) As Boolean
        Get
            Return Regex.IsMatch(str, strFiveDigitPattern)
        End Get
    End Property

    Friend ReadOnly Property ExtractFiveDigitZip(ByVal str As String) As String
        Get
            Dim mch As Match
            mch = Regex.Match(str, strFiveDigitPattern)
            Return mch.ToString
        End Get
    End Property

    Friend ReadOnly Property ExtractFourDigitZip(ByVal str As String) As String
        Get
            Dim mch As Match
            mch = Regex.Match(str, strZip4Pattern)
            Return mch.ToString
        End Get
    End Property

    Friend ReadOnly Property IsValidZip4(ByVal str As String) As Boolean
        Get
            Return Regex.IsMatch(str, strZip4Pattern)
        End Get
    End Property

#End Region

#Region "HTTP REQUEST AND RESPONSE ROUTINES"


    Friend Sub SendUspsGetRequest(ByVal HTTPSRequestResponse As ServiceResponse)

        'this sub submits a GET based request
        'the string builder holds the whole url and
        'query string information

        Dim objProxyCredentials As NetworkCredential
        Dim reqObject As WebRequest
        Dim sResponse As StreamReader

        ' Once an earlier step has set IsError, this send is skipped. A chain of calls
        ' therefore stops at the first failure and keeps that failure's message.
        If HTTPSRequestResponse.IsError Then Exit Sub

        Try

            'Inbound XMLResponseRecord
            reqObject = WebRequest.Create(HTTPSRequestResponse.SB.ToString)
            ' 60000 ms is 60 seconds by default. It limits both the wait for the request
            ' stream and the wait for the response.
            reqObject.Timeout = _timeoutMilliseconds

            If _proxySettings.ProxyEnabled Then

                'assign credentials 
                If _proxySettings.ProxyDomain <> "" Then
                    objProxyCredentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword, _proxySettings.ProxyDomain)
                Else
                    objProxyCredentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword)
                End If

                'set up proxy
                Dim objProxy As WebProxy

                ' An Integer in an If is True when nonzero, so a port of 0 builds the proxy
                ' from the address alone.
                If _proxySettings.ProxyPort Then
                    objProxy = New WebProxy(_proxySettings.ProxyAddress, _proxySettings.ProxyPort)
                Else
                    objProxy = New WebProxy(_proxySettings.ProxyAddress)
                End If

                'assign proxy info
                objProxy.Credentials = objProxyCredentials

                reqObject.Proxy = objProxy

            End If

            sResponse = New StreamReader(reqObject.GetResponse().GetResponseStream())
            ' LoadXml throws on a reply that is not XML, and that goes to the same Catch as a
            ' network error, after Using has closed the reply.
            Using sResponse
                HTTPSRequestResponse.XMLResponse.LoadXml(sResponse.ReadToEnd())
            End Using

        Catch ex As Exception
            HTTPSRequestResponse.IsError = True
            HTTPSRequestResponse.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
            ' After any failure callers always see an empty document, not partly loaded
            ' content.
            HTTPSRequestResponse.XMLResponse = New XmlDocument
        End Try

    End Sub

    Friend Sub PostXmlToUps(ByVal USPSHTTPSRequestResponse As ServiceResponse, ByVal UPSHostURL As String)


        Dim objProxyCredentials As NetworkCredential
        Dim oWriter As StreamWriter
        Dim reqObject As WebRequest
        Dim sResponse As StreamReader

        'this sub submits a POST based request
        'the string builder holds the posted data

        If USPSHTTPSRequestResponse.IsError Then Exit Sub

        Try


            reqObject = WebRequest.Create(UPSHostURL)
            reqObject.Timeout = _timeoutMilliseconds

            reqObject.Method = "POST"
            ' ContentLength is the UTF-8 byte count, and StreamWriter(Stream) writes UTF-8
            ' without a BOM, so the two agree. For example, "a=é" is 3 characters but 4 bytes.
            ' Changing the writer's encoding would break the declared length.
            reqObject.ContentLength = Text.Encoding.UTF8.GetByteCount(USPSHTTPSRequestResponse.SB.ToString)
            reqObject.ContentType = "application/x-www-form-urlencoded"

            If _proxySettings.ProxyEnabled Then

                'assign credentials 
                If _proxySettings.ProxyDomain <> "" Then
                    objProxyCredentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword, _proxySettings.ProxyDomain)
                Else
                    objProxyCredentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword)
                End If

                'set up proxy
                Dim objProxy As WebProxy

                If _proxySettings.ProxyPort Then
                    objProxy = New WebProxy(_proxySettings.ProxyAddress, _proxySettings.ProxyPort)
                Else
                    objProxy = New WebProxy(_proxySettings.ProxyAddress)
                End If

                'assign proxy info
                objProxy.Credentials = objProxyCredentials

                reqObject.Proxy = objProxy

            End If

            'Push data to server
            oWriter = New StreamWriter(reqObject.GetRequestStream())
            ' The body must be fully written and the writer closed before GetResponse, because
            ' the request declared its length up front.
            Using oWriter
                oWriter.Write(USPSHTTPSRequestResponse.SB.ToString)
            End Using

            sResponse = New StreamReader(reqObject.GetResponse().GetResponseStream)
            Using sResponse
                USPSHTTPSRequestResponse.XMLResponse.LoadXml(sResponse.ReadToEnd())
            End Using

        Catch ex As Exception
            USPSHTTPSRequestResponse.IsError = True
            USPSHTTPSRequestResponse.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
            USPSHTTPSRequestResponse.XMLResponse = New XmlDocument
        End Try

    End Sub

    ''' <summary>
    ''' This follows PostXmlToUps step for step, including the UTF-8 length rule. Only the URL
    ''' and the error text differ.
    ''' </summary>
    Friend Sub PostXmlToDhl(ByVal USPSHTTPSRequestResponse As ServiceResponse, ByVal DHLHostUrl As String)


        Dim objProxyCredentials As NetworkCredential
        Dim oWriter As StreamWriter
        Dim reqObject As WebRequest
        Dim sResponse As StreamReader
        'this sub submits a POST based request
        'the string builder holds the posted data

        If USPSHTTPSRequestResponse.IsError Then Exit Sub


        Try


            reqObject = WebRequest.Create(DHLHostUrl)
            reqObject.Timeout = _timeoutMilliseconds

            reqObject.Method = "POST"
            reqObject.ContentLength = Text.Encoding.UTF8.GetByteCount(USPSHTTPSRequestResponse.SB.ToString)
            reqObject.ContentType = "application/x-www-form-urlencoded"

            If _proxySettings.ProxyEnabled Then

                'assign credentials 
                If _proxySettings.ProxyDomain <> "" Then
                    objProxyCredentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword, _proxySettings.ProxyDomain)
                Else
                    objProxyCredentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword)
                End If

                'set up proxy
                Dim objProxy As WebProxy

                If _proxySettings.ProxyPort Then
                    objProxy = New WebProxy(_proxySettings.ProxyAddress, _proxySettings.ProxyPort)
                Else
                    objProxy = New WebProxy(_proxySettings.ProxyAddress)
                End If

                'assign proxy info
                objProxy.Credentials = objProxyCredentials

                reqObject.Proxy = objProxy

            End If

            'Push data to server
            oWriter = New StreamWriter(reqObject.GetRequestStream())
            Using oWriter
                oWriter.Write(USPSHTTPSRequestResponse.SB.ToString)
            End Using

            sResponse = New StreamReader(reqObject.GetResponse().GetResponseStream)
            Using sResponse
                USPSHTTPSRequestResponse.XMLResponse.LoadXml(sResponse.ReadToEnd())
            End Using

        Catch ex As Exception
            USPSHTTPSRequestResponse.IsError = True
            USPSHTTPSRequestResponse.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
            USPSHTTPSRequestResponse.XMLResponse = New XmlDocument
        End Try

    End Sub


    Friend Function GetAssemblyVersion() As String
        ' Only the product major and minor parts are used, for example "2.1".
        Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductMinorPart
    End Function

    Friend Function UnescapeXml(ByVal XMLString As String) As String
        If IsNothing(XMLString) Then Return ""
        ' This reverses EscapeXmlText for these five entities only. Nothing gives "".
        XMLString = XMLString.Replace("&lt;", "<")
        XMLString = XMLString.Replace("&gt;", ">")
        XMLString = XMLString.Replace("&apos;", "'")
        XMLString = XMLString.Replace("&quot;", """")
        ' "&amp;" goes last, so "&amp;lt;" gives back "&lt;" and not "<".
        XMLString = XMLString.Replace("&amp;", "&")
        Return XMLString
    End Function


    Friend Sub StripMarkupChars(ByRef XMLBasedResponse As String)

        'remove invalid characters

        If Not IsNothing(XMLBasedResponse) Then
            ' "&" becomes a space, so the text keeps its length there, while angle brackets
            ' are dropped. For example, "A&B<C>" becomes "A BC".
            XMLBasedResponse = XMLBasedResponse.Replace("&", " ")
            XMLBasedResponse = XMLBasedResponse.Replace("<", "")
            XMLBasedResponse = XMLBasedResponse.Replace(">", "")
        End If

    End Sub


    Friend Sub StripMarkupCharsSecondary(ByRef XMLBasedResponse As String)

        If Not IsNothing(XMLBasedResponse) Then
            XMLBasedResponse = XMLBasedResponse.Replace("&", " ")
            XMLBasedResponse = XMLBasedResponse.Replace("<", "")
            XMLBasedResponse = XMLBasedResponse.Replace(">", "")
        End If

    End Sub


    Friend Sub EscapeXmlText(ByRef XMLBasedResponse As String)

        If Not IsNothing(XMLBasedResponse) Then
            ' "&" is replaced first so the ampersands added by the later replacements are not
            ' escaped again. "<" becomes "&lt;", not "&amp;lt;".
            XMLBasedResponse = XMLBasedResponse.Replace("&", "&amp;")
            XMLBasedResponse = XMLBasedResponse.Replace("<", "&lt;")
            XMLBasedResponse = XMLBasedResponse.Replace(">", "&gt;")
            XMLBasedResponse = XMLBasedResponse.Replace("'", "&apos;")
            XMLBasedResponse = XMLBasedResponse.Replace("""", "&quot;")
        End If

    End Sub

#End Region

End Module
