Option Strict On
Option Explicit On


#Region "USPSShippingTransaction Public Class"
''' <summary>
''' Request data. ValidateFields changes it in place when a request is processed: it strips markup,
''' normalizes the addresses and reduces valid email addresses.
''' </summary>
<Serializable()> _
Public Class USPSShippingTransaction
    Dim mPostDateLabelDate As Date

#Region "Shipping Address Information Related Code"
    Public Enum LabelOptions
        ''' <summary>
        ''' The builder sends Option 1 for the first member and 2 for any other value.
        ''' </summary>
        LabelWithCustomerReceipt = 1
        BarcodeAndPackageIDCode = 2
    End Enum

#End Region

    ' Local variable to hold property data
    Dim mWeightInOunces As Integer

#Region "Form Class Related Code"
    ' Enum that holds the type of class of service that the request is dealing with
    Public Enum Services
        ''' <summary>
        ''' The builder maps these by explicit comparison, and any member it does not name is sent
        ''' as Parcel Post.
        ''' </summary>
        FirstClass         ' 0
        Priority           ' 1
        ParcelPost         ' 2
        BoundPrintedMatter ' 3
        MediaMail          ' 4
        LibraryMail        ' 5
    End Enum

    'Local veriables to hold form and services
    Dim mService As Services
#End Region

    'LOCAL VARIABLE TO HOLD ALTERNATE FROM ZIP CODE THAT HAS TO BE HANDLED
    Dim mAlternateShipFromZipCode As String

    'LOCAL VARIABLE TO HOLD SEPERATE RECEIPT PAGE REQUESTED
    Dim mSeperateReceiptPageRequestedFlag As Boolean

    ' Local variable to hold the requested label image type
    Dim mLabelImageType As USPSSignatureConfirmationService.ImageTypes

    'Local variable to hold the customer reference number
    Dim mCustomerReferenceNumber As String

    ' Local variable to hold Address to Requested Address Loactor
    Dim mAddressServiceRequestedFlag As Boolean

    ' Local variable to hold Sender Email Friendly Name
    Dim mSenderEmailFriendlyName As String

    ' Local variable to hold Sender Email Address
    Dim mSenderEmailAddress As String

    ' Local variable to hold Destination Email Friendly Name
    Dim mDestinationEmailFriendlyName As String

    ' Local variable to hold Destination Email Address
    Dim mDestinationEmailAddress As String

    ' Local variable to hold the To Address Information object
    Private mConsigneeAddressInformation As _AddressBase

    ' Local variable to hold the from Address Information object
    Private mShipFromAddressInformation As _AddressBase

    ' Local variable to hold Waiver of Signature Required flag
    Dim mWaiverOfSignatureFlag As Boolean

    ' NON PUBLIC PROPERTIES
    'local variable holding the default date; mPostDateLabelDate at this date means it hasn't been entered
    Dim HandleSAPostDateLabelDefaultDate As Date

    ' Default Constructor
    Public Sub New()
        mWeightInOunces = 0
        mService = Services.FirstClass
        mSeperateReceiptPageRequestedFlag = False
        mAlternateShipFromZipCode = ""
        ' The image type starts as None. A caller must set TIFF or PDF to get a label image back.
        mLabelImageType = USPSSignatureConfirmationService.ImageTypes.None
        mCustomerReferenceNumber = ""
        mAddressServiceRequestedFlag = False
        mLabelOption = LabelOptions.LabelWithCustomerReceipt
        mSenderEmailFriendlyName = ""
        mSenderEmailAddress = ""
        mDestinationEmailFriendlyName = ""
        mDestinationEmailAddress = ""
        ' Created once and exposed read-only, so callers fill these objects in place and cannot
        ' replace them.
        mConsigneeAddressInformation = New _AddressBase
        mShipFromAddressInformation = New _AddressBase
        mWaiverOfSignatureFlag = False
    End Sub

    '---Waiver of Signature---
    Public Property WaiverOfSignatureFlag() As Boolean
        Get
            Return mWaiverOfSignatureFlag
        End Get
        Set(ByVal value As Boolean)
            If IsNothing(value) = False Then
                mWaiverOfSignatureFlag = value
            End If
        End Set
    End Property


    '---FROM ADDRESS INFORMATION---
    Public ReadOnly Property ShipFromAddressInformation() As _AddressBase
        Get
            Return mShipFromAddressInformation
        End Get
    End Property

    '---CONSIGNEE ADDRESS INFORMATION---
    Public ReadOnly Property ConsigneeAddressInformation() As _AddressBase
        Get
            Return mConsigneeAddressInformation
        End Get
    End Property

    ''' <summary>
    ''' Clears ErrorMessage first. Returns True when both email fields are empty. The recipient
    ''' address is not checked once the sender address has failed.
    ''' </summary>
    Friend Function ValidateFields(ByRef ErrorMessage As String) As Boolean
        'setting temp variable to hold state during the check
        Dim ReturnResult As Boolean

        'setting the initial return value to valid
        ReturnResult = True

        ' init the error message
        ErrorMessage = ""

        ' Trimming all members
        Call ShippingUtilities.StripMarkupChars(mCustomerReferenceNumber)
        Call ShippingUtilities.StripMarkupChars(mSenderEmailFriendlyName)
        Call ShippingUtilities.StripMarkupChars(mSenderEmailAddress)
        Call ShippingUtilities.StripMarkupChars(mDestinationEmailFriendlyName)
        Call ShippingUtilities.StripMarkupChars(mDestinationEmailAddress)
        ' Address normalization happens here, when a request is processed, not in the address
        ' setters.
        Call ConsigneeAddressInformation.NormalizeFields()
        Call ShipFromAddressInformation.NormalizeFields()

        ' Validating Sender Email Address if not empty
        If (mSenderEmailAddress <> "") Then
            ' Checking if email address is Valid
            If Me.IsEmailAddressValid(mSenderEmailAddress) = True Then
                ' Normalizing the email address
                ConvertEmailAddressToFriendlyName(mSenderEmailAddress)
            Else
                'Email address is invalid, setting error message and return result
                ErrorMessage = "INVALID SENDER EMAIL ADDRESS"
                ReturnResult = False
            End If
        End If

        ' Validating Destination Email Address if not empty
        If (ReturnResult = True) AndAlso (mDestinationEmailAddress <> "") Then
            ' Checking if email address is Valid
            If Me.IsEmailAddressValid(mDestinationEmailAddress) = True Then
                ' Normalizing the email address
                ConvertEmailAddressToFriendlyName(mDestinationEmailAddress)
            Else
                'Email address is invalid, setting error message and return result
                ErrorMessage = "INVALID RECIPIENT EMAIL ADDRESS"
                ReturnResult = False
            End If
        End If

        'returning the return result
        Return ReturnResult
    End Function

    ' This Public, Return True/False  checks if an valid email address has been entered
    Default Public ReadOnly Property IsEmailAddressValid(ByVal EmailAddressToCheck As String) As Boolean
        Get
            ' Setting return value to true
            IsEmailAddressValid = True

            ' If Supplied Email address is null
            If IsNothing(EmailAddressToCheck) = True Then
                ' Nothing is invalid. Any exception from the check below also counts as invalid.
                IsEmailAddressValid = False
            Else
                Try
                    ' Checking if Email Address is Valid
                    IsEmailAddressValid = ShippingUtilities.IsValidEmailAddress(EmailAddressToCheck)

                Catch ex As Exception
                    ' Invalid Email Address
                    IsEmailAddressValid = False
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' If extraction throws, the original text stays in place. It has already passed
    ''' IsEmailAddressValid.
    ''' </summary>
    Private Sub ConvertEmailAddressToFriendlyName(ByRef EmailAddressToChange As String)
        Try
            EmailAddressToChange = ShippingUtilities.ExtractEmail(EmailAddressToChange)
        Catch ex As Exception
            ' Ignore error
        End Try

    End Sub

    ' ===============================================================================
    ' Destination Email Address
    ' ===============================================================================
    Public Property RecipientEmailAddress() As String
        Get
            Return mDestinationEmailAddress
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored and the previous value kept. Other values are stored trimmed, as
            ' in the other string setters.
            If IsNothing(value) = False Then
                mDestinationEmailAddress = value.Trim
            End If
        End Set
    End Property

    ' ===============================================================================
    ' Destination Email Friendly Name
    ' ===============================================================================
    Public Property ReceipientEmailFriendlyName() As String
        Get
            Return mDestinationEmailFriendlyName
        End Get
        Set(ByVal value As String)
            If IsNothing(value) = False Then
                mDestinationEmailFriendlyName = value.Trim
            End If
        End Set
    End Property

    ' ===============================================================================
    ' Sender Email Address
    ' ===============================================================================
    Public Property SenderEmailAddress() As String
        Get
            Return mSenderEmailAddress
        End Get
        Set(ByVal value As String)
            If IsNothing(value) = False Then
                mSenderEmailAddress = value.Trim
            End If
        End Set
    End Property

    ' ===============================================================================
    ' Sender Email Friendly Name
    ' ===============================================================================
    Public Property SenderEmailFriendlyName() As String
        Get
            Return mSenderEmailFriendlyName
        End Get
        Set(ByVal value As String)
            If IsNothing(value) = False Then
                mSenderEmailFriendlyName = value.Trim
            End If
        End Set
    End Property

    ' Local variable to hold the label option selection
    Private mLabelOption As LabelOptions

    ' ===============================================================================
    ' Public property that holds the label option
    ' ===============================================================================
    Public Property LabelOption() As LabelOptions
        Get
            Return mLabelOption
        End Get
        Set(ByVal value As LabelOptions)
            If IsNothing(value) = False Then
                mLabelOption = value
            End If
        End Set
    End Property

    Public Property AddressServiceRequestedFlag() As Boolean
        Get
            Return mAddressServiceRequestedFlag
        End Get
        Set(ByVal value As Boolean)
            If IsNothing(value) = False Then
                mAddressServiceRequestedFlag = value
            End If
        End Set
    End Property

    Public Property CustomerReferenceNumber() As String
        Get
            Return mCustomerReferenceNumber
        End Get
        Set(ByVal value As String)
            If IsNothing(value) = False Then
                mCustomerReferenceNumber = value.Trim
            End If
        End Set
    End Property

    Public Property AlternateShipFromZipCode() As String
        Get
            Return mAlternateShipFromZipCode
        End Get
        Set(ByVal value As String)
            'checking to see if the value being passed in is nothing.  
            ' if it is not, then running code below, if it is - exit
            If IsNothing(value) = False Then
                ' Five-digit, ZIP+4 and nine-digit forms are reduced with ExtractFiveDigitZip.
                If ShippingUtilities.IsValidZip5Pattern(value) = True Then
                    mAlternateShipFromZipCode = ShippingUtilities.ExtractFiveDigitZip(value)
                ElseIf ShippingUtilities.IsValidZip9(value) = True Then
                    mAlternateShipFromZipCode = ShippingUtilities.ExtractFiveDigitZip(value)
                ElseIf ShippingUtilities.ExtractNineDigitZip(value) <> "" Then
                    mAlternateShipFromZipCode = ShippingUtilities.ExtractFiveDigitZip(value)
                Else
                    ' Unrecognised text is kept rather than rejected and is sent as POZipCode. An
                    ' empty string leaves that element out.
                    mAlternateShipFromZipCode = value.Trim
                End If
            End If
        End Set
    End Property

    Public Property SeperateReceiptPageRequestedFlag() As Boolean
        Get
            Return mSeperateReceiptPageRequestedFlag
        End Get
        Set(ByVal value As Boolean)
            If IsNothing(value) = False Then
                mSeperateReceiptPageRequestedFlag = value
            End If
        End Set
    End Property

    Public Property LabelImageType() As USPSSignatureConfirmationService.ImageTypes
        Get
            Return mLabelImageType
        End Get
        Set(ByVal value As USPSSignatureConfirmationService.ImageTypes)
            If IsNothing(value) = False Then
                mLabelImageType = value
            End If
        End Set
    End Property

    'returning the service being used to process this transaction
    Public Property Service() As Services
        Get
            Return mService
        End Get
        Set(ByVal Value As Services)
            If IsNothing(Value) = False Then
                mService = Value
            End If
        End Set
    End Property

    '-- Weight (Friendly Interface)--
    Public Property WeightInPounds() As Decimal
        Get
            ' Derived from the stored ounces: 40 oz reads as 2.5, and 5 oz reads as 0.31 (0.3125
            ' rounded to two places).
            Return System.Decimal.Round(Convert.ToDecimal(mWeightInOunces) / 16, 2)
        End Get
        Set(ByVal value As Decimal)

            'checking to see if the value being passed in is nothing.  if it is not, then running code below, if it is - exit
            If IsNothing(value) = False Then
                'checking that the weight being sent is not less than 0
                If value >= 0 Then
                    ' Converted to whole ounces with Decimal.Round, which rounds halves to even:
                    ' 0.09375 lb gives 1.5, which becomes 2 oz, and 0.15625 lb gives 2.5, which
                    ' also becomes 2 oz. Negative pounds are ignored.
                    mWeightInOunces = CInt(Decimal.Round(value * 16, 0))
                End If
            End If
        End Set
    End Property

    '---Physical Dimension Information---
    'Weight in Ounces (Programtic Interface) 
    Public Property WeightInOunces() As Integer
        Get
            WeightInOunces = mWeightInOunces
        End Get
        Set(ByVal value As Integer)
            ' Negative ounces are stored as 0, which the builder sends as an empty weight element.
            If IsNothing(value) = True OrElse value < 0 Then
                mWeightInOunces = 0
            Else
                mWeightInOunces = value
            End If
        End Set
    End Property

    ' Converts the .Net datetime date to USPS DD/MM/YYYY format 
    Friend Function BuildLabelDate() As String
        ' Day first with two-digit padding and an unpadded year: day 5 of month 11 gives "05/11/"
        ' followed by the year.
        BuildLabelDate = mPostDateLabelDate.Day.ToString.PadLeft(2, "0"c) & "/" & mPostDateLabelDate.Month.ToString.PadLeft(2, "0"c) & "/" & CStr(mPostDateLabelDate.Year)
    End Function

    ' has post date label date been entered... compares the default date value with date label value
    Friend ReadOnly Property HasPostDateLabelDateBeenEntered() As Boolean
        Get
            ' Compared as short date text, so the time of day is ignored. The default field is
            ' never assigned, so it holds Date's default value, and a label date on that same day
            ' counts as not entered.
            HasPostDateLabelDateBeenEntered = (mPostDateLabelDate.ToShortDateString <> HandleSAPostDateLabelDefaultDate.ToShortDateString)
        End Get
    End Property


    ' label Post date label Date
    Public Property PostDateLabelDate() As DateTime
        Get
            Return mPostDateLabelDate
        End Get
        Set(ByVal value As DateTime)
            If IsNothing(value) = False Then
                mPostDateLabelDate = value
            End If
        End Set
    End Property
End Class
#End Region
