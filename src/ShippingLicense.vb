#Region "ShippingLicense Private Class"
''' <summary>
''' Holds the user ID sent as the USERID attribute of every request.
''' </summary>
Friend Class ShippingLicense
    Dim mUSPSUserID As String

    ' Default Constructor
    Public Sub New()
        mUSPSUserID = ""
    End Sub

    ''' <summary>
    ''' Markup is stripped from the stored ID before the empty check, so an ID that becomes empty
    ''' after stripping fails here.
    ''' </summary>
    Friend Function ValidateUserId(ByRef ErrorMessage As String) As Boolean
        'setting temp variable to hold state during the check
        Dim ReturnResult As Boolean

        'setting the initial return value to valid
        ReturnResult = True

        ' Trimming all members
        Call ShippingUtilities.StripMarkupChars(mUSPSUserID)

        'Checking the USPS user id
        If mUSPSUserID = "" Then
            ErrorMessage = "INVALID USPS USER ID IN LICENSE OBJECT"
            ReturnResult = False
            'return back by the normal exit function at function end
        End If

        'returning the return result
        Return ReturnResult
    End Function

    '---USPS USER ID---
    Public Property USPSUserID() As String
        Get
            Return mUSPSUserID
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored and the previous ID is kept. Any other value is stored trimmed.
            If IsNothing(value) = False Then
                mUSPSUserID = value.Trim
            End If
        End Set
    End Property
End Class
#End Region
