' Part of the USPS Web Tools stand-in: checks a Signature Confirmation request and answers it as
' the service would, with a new number, the destination read back in upper case and the label.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq

Friend Module WebToolsService
    Private ReadOnly RequestRoots As New Dictionary(Of String, String) From {
        {"SignatureConfirmationV3", "SignatureConfirmationV3.0Request"},
        {"SignatureConfirmationCertifyV3", "SigConfirmCertifyV3.0Request"}}
    Private ReadOnly ServiceTypes As String() = {"First Class", "Priority", "Parcel Post", "Bound Printed Matter", "Media Mail", "Library Mail"}
    Private ReadOnly AddressFields As String() = {"ToName", "ToFirm", "ToAddress1", "ToAddress2", "ToCity", "ToState", "ToZip5", "ToZip4"}
    Private serial As Long

    ' Answers a request target such as /ShippingAPI.dll?API=...&XML=... with the reply's XML.
    Friend Function Answer(target As String) As String
        Dim query As String = target.Substring(target.IndexOf("?"c) + 1)
        Dim xmlAt As Integer = query.IndexOf("XML=")
        If xmlAt < 0 Then Return ErrorDocument("The XML parameter is missing.")
        Dim api As String = ""
        For Each pair As String In query.Substring(0, xmlAt).Split("&"c)
            If pair.StartsWith("API=") Then api = pair.Substring(4)
        Next
        Dim request As XElement
        Try
            request = XElement.Parse(Uri.UnescapeDataString(query.Substring(xmlAt + 4)))
        Catch ex As Exception
            Return ErrorDocument("The XML parameter is not well-formed: " & ex.Message)
        End Try
        Dim problem As String = CheckRequest(api, request)
        If problem <> "" Then Return ErrorDocument(problem)
        Return LabelDocument(request)
    End Function

    Private Function Field(request As XElement, name As String) As String
        Return If(request.Element(name)?.Value, "").Trim()
    End Function

    Private Function CheckRequest(api As String, request As XElement) As String
        Dim root As String = Nothing
        If Not RequestRoots.TryGetValue(api, root) Then Return "API '" & api & "' is not served."
        If request.Name.LocalName <> root Then Return "The root element " & request.Name.LocalName & " does not belong to API " & api & "."
        If If(request.Attribute("USERID")?.Value, "").Trim() = "" Then Return "The USERID attribute is empty."
        Dim weight As Integer
        If Not Integer.TryParse(Field(request, "WeightInOunces"), NumberStyles.None, CultureInfo.InvariantCulture, weight) OrElse weight <= 0 Then
            Return "WeightInOunces must be a positive whole number."
        End If
        If Array.IndexOf(ServiceTypes, Field(request, "ServiceType")) < 0 Then Return "ServiceType '" & Field(request, "ServiceType") & "' is not valid."
        If Array.IndexOf({"TIF", "PDF", "None"}, Field(request, "ImageType")) < 0 Then Return "ImageType '" & Field(request, "ImageType") & "' is not valid."
        If Not Regex.IsMatch(Field(request, "FromZip5"), "^\d{5}$") Then Return "FromZip5 must be five digits."
        If Not Regex.IsMatch(Field(request, "ToZip5"), "^\d{5}$") AndAlso (Field(request, "ToCity") = "" OrElse Field(request, "ToState") = "") Then
            Return "The destination needs ToZip5 of five digits, or ToCity with ToState."
        End If
        Return ""
    End Function

    Private Function ErrorDocument(description As String) As String
        Return New XElement("Error", New XElement("Number", "-2147219401"), New XElement("Source", "USPS Web Tools stand-in"),
            New XElement("Description", description)).ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function LabelDocument(request As XElement) As String
        Dim root As String = request.Name.LocalName
        Dim reply As New XElement(root.Substring(0, root.Length - "Request".Length) & "Response")
        Dim zip5 As String = Field(request, "ToZip5")
        Dim number As String = TrackingNumber(zip5)
        Dim imageType As String = Field(request, "ImageType")
        Dim lines As New List(Of String) From {"SIGNATURE CONFIRMATION - " & Field(request, "ServiceType").ToUpperInvariant()}
        AddAddressLines(lines, request, "From")
        AddAddressLines(lines, request, "To")
        lines.Add("SIGNATURE CONFIRMATION NUMBER " & number)

        reply.Add(New XElement("SignatureConfirmationNumber", number))
        If imageType <> "None" Then reply.Add(New XElement("SignatureConfirmationLabel", Labels.Encode(imageType, "SHIPPING LABEL", lines)))
        For Each name As String In AddressFields
            reply.Add(New XElement(name, Field(request, name).ToUpperInvariant()))
        Next
        reply.Add(New XElement("Postnet", Postnet(zip5 & Field(request, "ToZip4"))))
        If imageType <> "None" AndAlso Field(request, "Option") = "1" Then
            reply.Add(New XElement("SignatureConfirmationReceipt", Labels.Encode(imageType, "CUSTOMER RECEIPT", lines)))
        End If
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & reply.ToString(SaveOptions.DisableFormatting)
    End Function

    ' The label's lines for the From or To address: a heading, then the parts that are given.
    Private Sub AddAddressLines(lines As List(Of String), request As XElement, side As String)
        lines.Add(side.ToUpperInvariant() & ":")
        For Each part As String In {"Name", "Firm", "Address1", "Address2"}
            If Field(request, side & part) <> "" Then lines.Add("  " & Field(request, side & part).ToUpperInvariant())
        Next
        lines.Add(("  " & Field(request, side & "City") & " " & Field(request, side & "State") & " " & Field(request, side & "Zip5") & " " & Field(request, side & "Zip4")).TrimEnd().ToUpperInvariant())
    End Sub

    ' 91, the destination ZIP (zeros when none), a running serial of 14 digits and a check digit.
    Private Function TrackingNumber(zip5 As String) As String
        Dim digits As String = "91" & If(zip5 = "", "00000", zip5) & Interlocked.Increment(serial).ToString("D14")
        Dim sum As Integer = 0
        For i As Integer = 0 To digits.Length - 1
            sum += CInt(Val(digits(digits.Length - 1 - i))) * If(i Mod 2 = 0, 3, 1)
        Next
        Return digits & ((10 - sum Mod 10) Mod 10).ToString()
    End Function

    ' The POSTNET digits: the ZIP digits followed by the digit that makes their sum a multiple of ten.
    Private Function Postnet(zipDigits As String) As String
        If zipDigits = "" Then Return ""
        Dim sum As Integer = 0
        For Each digit As Char In zipDigits
            sum += CInt(Val(digit))
        Next
        Return zipDigits & ((10 - sum Mod 10) Mod 10).ToString()
    End Function
End Module
