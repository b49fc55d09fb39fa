Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.CompilerServices
Imports System.Drawing

#Region "USPSSignatureConfirmationService Public Class"
''' <summary>
''' Public entry point. Each instance owns its own license record, key manager, request processor
''' and printer. Proxy and timeout settings, however, are read and written through the
''' ShippingUtilities type rather than through this instance, so one setting applies to every
''' instance.
''' </summary>
Public Class USPSSignatureConfirmationService
    Private mAccountInformation As ShippingLicense
    Private mKeyManager As LicenseChecker
    Private mLabelRequestManager As LabelRequestProcessor
    Private mVersion As String

    Private Const REGISTRY_ROOT As String = "SOFTWARE\USPSSignatureConfirmationTool\Settings"
    Private Const VALIDATION_STRING As String = "VALIDATION_KEY_PLACEHOLDER"

    Private mLabelPrinter As LabelPrinter

    ' ===============================================================================
    ' Default Constructor
    ' ===============================================================================
    Public Sub New()
        mAccountInformation = New ShippingLicense
        ' This one key manager is passed to printing and to every label request, so all of them
        ' share the same unlock state.
        mKeyManager = New LicenseChecker(VALIDATION_STRING, REGISTRY_ROOT)
        mLabelRequestManager = New LabelRequestProcessor
        mVersion = ShippingUtilities.GetAssemblyVersion()
        mLabelPrinter = New LabelPrinter
    End Sub

#Region "Printer Related Code"
    Public Function PrintGraphicLabelImage(ByVal LabelResponse As USPSLabelResponse, ByRef ErrorMessage As String) As Boolean
        Return mLabelPrinter.PrintLabel(LabelResponse, ErrorMessage, mKeyManager)
    End Function

    Public Function GetListOfAvailablePrinters() As String()
        Return mLabelPrinter.GetInstalledPrinters()
    End Function

    Public Sub UnAssignPrinter()
        mLabelPrinter.AssignedPrinter = ""
    End Sub

    Public Sub AssignPrinter(ByVal PrinterNameToAssign As String)
        ' Unlock status is refreshed before the printer name is stored. UnAssignPrinter does not
        ' refresh it.
        mKeyManager.RefreshUnlockStatus()
        mLabelPrinter.AssignedPrinter = PrinterNameToAssign
    End Sub

    Public ReadOnly Property IsAssignedPrinterValid() As Boolean
        Get
            Return mLabelPrinter.IsAssignedPrinterValid
        End Get
    End Property

    Public ReadOnly Property GetAssignedPrinterName() As String
        Get
            Return mLabelPrinter.GetAssignedPrinterName
        End Get
    End Property

    Public ReadOnly Property IsPrinterAssigned() As Boolean
        Get
            Return mLabelPrinter.IsPrinterAssigned
        End Get
    End Property
#End Region

#Region "REQUEST SIG-CONF LABEL FUNCTIONS"
    Public Function SignatureConfirmationLabelRequest(ByVal TheShippingTransaction As USPSShippingTransaction) As USPSLabelResponse
        ' Mode is passed as the enum member's name. The message builder compares it with the text
        ' "Certify" and "Production", so renaming those members would send requests to the test
        ' endpoint.
        Return mLabelRequestManager.ProcessRequest(TheShippingTransaction, mAccountInformation, mKeyManager, USPSLabelMode.Production.ToString)
    End Function

    Public Function SignatureConfirmationCertifyLabelRequest(ByVal TheShippingTransaction As USPSShippingTransaction) As USPSLabelResponse
        Return mLabelRequestManager.ProcessRequest(TheShippingTransaction, mAccountInformation, mKeyManager, USPSLabelMode.Certify.ToString)
    End Function

    ''' <summary>
    ''' Fixed sample request sent in Test mode. It still has to pass field validation, needs a user
    ''' ID and needs an unlocked component, because ProcessRequest checks all three before anything
    ''' is sent. No consignee Zip5 is given here, unlike the second sample.
    ''' </summary>
    Public Function PreDefinedSignatureConfirmationTestRequest1() As USPSLabelResponse
        Dim mShippingTransaction As New USPSShippingTransaction
        mShippingTransaction.LabelOption = USPSShippingTransaction.LabelOptions.LabelWithCustomerReceipt

        mShippingTransaction.ShipFromAddressInformation.Name = "John Smith"
        mShippingTransaction.ShipFromAddressInformation.StreetAddress = "475 L'Enfant Plaza, SW"
        mShippingTransaction.ShipFromAddressInformation.City = "Washington"
        mShippingTransaction.ShipFromAddressInformation.State = "DC"
        mShippingTransaction.ShipFromAddressInformation.Zip5 = "20260"

        mShippingTransaction.ConsigneeAddressInformation.Name = "Joe Customer"
        mShippingTransaction.ConsigneeAddressInformation.SuiteOrApartment = "STE 201"
        mShippingTransaction.ConsigneeAddressInformation.StreetAddress = "6060 PRIMACY PKWY"
        mShippingTransaction.ConsigneeAddressInformation.City = "MEMPHIS"
        mShippingTransaction.ConsigneeAddressInformation.State = "TN"

        mShippingTransaction.WeightInOunces = 2
        mShippingTransaction.Service = USPSShippingTransaction.Services.Priority
        mShippingTransaction.LabelImageType = USPSSignatureConfirmationService.ImageTypes.TIFF

        Return mLabelRequestManager.ProcessRequest(mShippingTransaction, mAccountInformation, mKeyManager, USPSLabelMode.Test.ToString)
    End Function

    Public Function PreDefinedSignatureConfirmationTestRequest2() As USPSLabelResponse
        Dim mShippingTransaction As New USPSShippingTransaction
        mShippingTransaction.LabelOption = USPSShippingTransaction.LabelOptions.LabelWithCustomerReceipt

        mShippingTransaction.ShipFromAddressInformation.Name = "John Smith"
        mShippingTransaction.ShipFromAddressInformation.Company = "U.S. Postal Headquarters"
        mShippingTransaction.ShipFromAddressInformation.StreetAddress = "475 L'Enfant Plaza, SW"
        mShippingTransaction.ShipFromAddressInformation.City = "Washington"
        mShippingTransaction.ShipFromAddressInformation.State = "DC"
        ' A nine-digit value is placed in Zip5. What reaches the request depends on what
        ' _AddressBase.NormalizeFields does with it during validation.
        mShippingTransaction.ShipFromAddressInformation.Zip5 = "202600004"

        mShippingTransaction.ConsigneeAddressInformation.Name = "Joe Customer"
        mShippingTransaction.ConsigneeAddressInformation.Company = "U.S. Postal Service NCSC"
        mShippingTransaction.ConsigneeAddressInformation.SuiteOrApartment = "STE 201"
        mShippingTransaction.ConsigneeAddressInformation.StreetAddress = "6060 PRIMACY PKWY"
        mShippingTransaction.ConsigneeAddressInformation.City = "MEMPHIS"
        mShippingTransaction.ConsigneeAddressInformation.State = "TN"
        mShippingTransaction.ConsigneeAddressInformation.Zip5 = "381195718"

        mShippingTransaction.WeightInOunces = 2
        mShippingTransaction.Service = USPSShippingTransaction.Services.Priority
        mShippingTransaction.LabelImageType = USPSSignatureConfirmationService.ImageTypes.TIFF
        ' The setter reduces recognised ZIP forms to five digits before storing them.
        mShippingTransaction.AlternateShipFromZipCode = "20260"
        ' CType from text to Date parses using the current culture, so the day and month read from
        ' this literal depend on the machine's regional settings.
        mShippingTransaction.PostDateLabelDate = CType("08/07/2004", Date)
        mShippingTransaction.CustomerReferenceNumber = "A45-3928"
        mShippingTransaction.AddressServiceRequestedFlag = True
        Return mLabelRequestManager.ProcessRequest(mShippingTransaction, mAccountInformation, mKeyManager, USPSLabelMode.Test.ToString)
    End Function
#End Region

    ' ===============================================================================
    ' Public read-only property that returns the version of the DLL
    ' ===============================================================================
    Public ReadOnly Property Version() As String
        Get
            ' Captured once in the constructor.
            Return mVersion
        End Get
    End Property

    ' ===============================================================================
    ' This Function is to unlock the component for deployed usage
    ' ===============================================================================
    Public Function UnlockComponent(ByVal Key As String) As Boolean
        ' Returns the result of this validation attempt. IsUnlocked reads the state held by the
        ' key manager.
        Return mKeyManager.ValidateLicenseKey(Key)
    End Function

    ' ===============================================================================
    ' This read-only True/False property is used to determine of the component is 
    '   unlocked.
    ' This property is to be checked after trying to unlock the component
    ' ===============================================================================
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            Return mKeyManager.IsDLLUnlocked
        End Get
    End Property

#Region "USPS USER ID Related Code"

    ''' <summary>
    ''' Only TIFF and PDF cause the response label and receipt to be decoded. With None, the request
    ''' sends the text None as the image type, and no image is read back.
    ''' </summary>
    Public Enum ImageTypes
        TIFF
        PDF
        None
    End Enum

    Public Property ConnectionTimeout() As Integer
        Get
            ' Stored in milliseconds and read back in seconds, e.g. 30000 reads as 30.
            Return CInt(ShippingUtilities._timeoutMilliseconds / 1000)
        End Get
        Set(ByVal value As Integer)
            If IsNothing(value) = False Then
                ' Values outside 5 to 100 seconds are ignored without any error, and the previous
                ' timeout stays in effect.
                If value >= 5 AndAlso value <= 100 Then
                    ShippingUtilities._timeoutMilliseconds = value * 1000
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Proxy values live on ShippingUtilities, not on this instance, so changing them affects every
    ''' instance.
    ''' </summary>
    Public Property ProxyPort() As Integer
        Get
            Return ShippingUtilities._proxySettings.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            ShippingUtilities._proxySettings.ProxyPort = Value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return ShippingUtilities._proxySettings.ProxyPassword
        End Get
        Set(ByVal Value As String)
            ShippingUtilities._proxySettings.ProxyPassword = Value
        End Set
    End Property

    Public Property ProxyID() As String
        Get
            Return ShippingUtilities._proxySettings.ProxyID
        End Get
        Set(ByVal Value As String)
            ShippingUtilities._proxySettings.ProxyID = Value
        End Set
    End Property

    Public Property ProxyEnabled() As Boolean
        Get
            Return ShippingUtilities._proxySettings.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            ShippingUtilities._proxySettings.ProxyEnabled = Value
        End Set
    End Property

    Public Property ProxyDomain() As String
        Get
            Return ShippingUtilities._proxySettings.ProxyDomain
        End Get
        Set(ByVal Value As String)
            ShippingUtilities._proxySettings.ProxyDomain = Value
        End Set
    End Property

    Public Property ProxyAddress() As String
        Get
            Return ShippingUtilities._proxySettings.ProxyAddress
        End Get
        Set(ByVal Value As String)
            ShippingUtilities._proxySettings.ProxyAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' The license setter trims the value and ignores Nothing.
    ''' </summary>
    Public Property USPSUserID() As String
        Get
            Return mAccountInformation.USPSUserID
        End Get
        Set(ByVal value As String)
            mAccountInformation.USPSUserID = value
        End Set
    End Property

    ''' <summary>
    ''' These names are sent as text through ToString. Only "Certify" and "Production" are matched
    ''' by name, and any other value uses the test endpoint.
    ''' </summary>
    Private Enum USPSLabelMode
        Production
        Certify
        Test
    End Enum

#End Region
 
End Class
#End Region
