'''<summary>
''' The address base class.
'''</summary>
<Serializable()> Public Class _AddressBase
    ''' <summary>
    ''' Each backing field starts as an empty string, and every setter skips Nothing, so these
    ''' properties do not hand back Nothing through their own code.
    ''' </summary>
    Private p_StreetAddress As String = ""
    Private p_SuiteOrApartment As String = ""
    Private p_City As String = ""
    Private p_State As String = ""
    Private p_Zip5 As String = ""
    Private p_Zip4 As String = ""
    Private p_Company As String = ""
    Private p_Name As String = ""

    ''' <summary>
    ''' Works on the backing fields directly rather than through the properties, so the setters'
    ''' trimming, upper-casing and ZIP splitting are not applied again here.
    ''' </summary>
    Friend Sub NormalizeFields()
        ShippingUtilities.StripMarkupChars(p_StreetAddress)
        ShippingUtilities.StripMarkupChars(p_SuiteOrApartment)
        ShippingUtilities.StripMarkupChars(p_City)
        ShippingUtilities.StripMarkupChars(p_State)
        ShippingUtilities.StripMarkupChars(p_Company)
        ShippingUtilities.StripMarkupChars(p_Name)
        ShippingUtilities.StripMarkupChars(p_Zip5)
        ShippingUtilities.StripMarkupChars(p_Zip4)
    End Sub

#Region "Property Getters and Setters"

    '''<summary>
    ''' Set to the name of the person or business.
    '''</summary>
    Public Property Name() As String
        Get
            Return p_Name
        End Get
        Set(ByVal Value As String)
            ' A Nothing value is ignored and the earlier name is kept. Name and Company keep their
            ' casing, unlike State, City, SuiteOrApartment and StreetAddress.
            If Not IsNothing(Value) Then
                p_Name = Value.Trim
            End If
        End Set
    End Property

    '''<summary>
    ''' Set to the company name.
    '''</summary>
    Public Property Company() As String
        Get
            Return p_Company
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                p_Company = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' zip5Holder and zip4Holder are passed ByRef to the backing fields, so one call can overwrite
    ''' both ZIP parts. subZip4Value only matters when neither nine-digit check succeeds.
    ''' </summary>
    Private Sub SetAndSeparateZip5Zip4(ByRef inputValue As String, ByRef zip5Holder As String, ByRef zip4Holder As String, ByVal subZip4Value As Boolean)
        'don't know what possibilities we have
        If ShippingUtilities.IsValidZip9(inputValue) Then
            zip5Holder = ShippingUtilities.ExtractFiveDigitZip(inputValue)
            ' Takes the four characters starting at index 6. For "12345-6789" that is "6789",
            ' skipping the five-digit part and its separator.
            zip4Holder = inputValue.Substring(6, 4)
        ElseIf ShippingUtilities.ExtractNineDigitZip(inputValue) <> "" Then
            zip5Holder = ShippingUtilities.ExtractFiveDigitZip(inputValue)
            ' Here the four characters start at index 5. For "123456789" that is "6789".
            zip4Holder = inputValue.Substring(5, 4)

            'nothing was detected, if we're just doing zip5 and he gave zip5-zip4 he screwed up, just remove the dash in the zip5 portion
        Else
            ' Only the field chosen by subZip4Value is assigned. The other ZIP part keeps its
            ' earlier value.
            If Not subZip4Value Then
                If ShippingUtilities.IsValidZip5Pattern(inputValue) Then
                    zip5Holder = ShippingUtilities.ExtractFiveDigitZip(inputValue)
                Else
                    ' Input that fails the pattern check is stored trimmed but otherwise
                    ' unchanged.
                    zip5Holder = inputValue.Trim
                End If
                'we're just doig zip4 to make sure we remove the dash
            Else
                If ShippingUtilities.IsValidZip4(inputValue) Then
                    zip4Holder = ShippingUtilities.ExtractFourDigitZip(inputValue)
                Else
                    zip4Holder = inputValue.Trim
                End If
            End If
        End If
    End Sub
    Public Property Zip5() As String
        Get
            Return p_Zip5
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Setting Zip5 to a nine-digit value also replaces Zip4.
                SetAndSeparateZip5Zip4(Value, p_Zip5, p_Zip4, False)
            End If
        End Set
    End Property
    Public Property Zip4() As String
        Get
            Return p_Zip4
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Setting Zip4 to a nine-digit value also replaces Zip5. So the order in which the
                ' two are assigned decides which value remains.
                SetAndSeparateZip5Zip4(Value, p_Zip5, p_Zip4, True)
            End If
        End Set
    End Property

    '''<summary>
    ''' The State/Province abbreviation. Example: FL
    '''</summary>
    Public Property State() As String
        Get
            Return p_State
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' The value is upper-cased, then trimmed, so " fl " is stored as "FL".
                p_State = Value.ToUpper.Trim
            End If
        End Set
    End Property

    '''<summary>
    ''' The City.
    '''</summary>
    Public Property City() As String
        Get
            Return p_City
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                p_City = Value.ToUpper.Trim
            End If
        End Set
    End Property

    '''<summary>
    ''' Sets/gets the Suite or Apartment number. Example: STE 20
    '''</summary>
    Public Property SuiteOrApartment() As String
        Get
            Return p_SuiteOrApartment
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                p_SuiteOrApartment = Value.ToUpper.Trim
            End If
        End Set
    End Property

    '''<summary>
    ''' Set/get the StreetAddress.
    '''</summary>
    Public Property StreetAddress() As String
        Get
            Return p_StreetAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                p_StreetAddress = Value.ToUpper.Trim
            End If
        End Set
    End Property

#End Region

End Class
