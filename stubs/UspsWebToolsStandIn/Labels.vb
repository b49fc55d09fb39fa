' Part of the USPS Web Tools stand-in: draws a label page as a TIFF with System.Drawing, or
' writes it as a one-page PDF, and returns it in base64 as the service sends it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text

Friend Module Labels
    Friend Function Encode(imageType As String, title As String, lines As List(Of String)) As String
        Dim page As New List(Of String) From {title}
        page.AddRange(lines)
        Return Convert.ToBase64String(If(imageType = "PDF", WritePdf(page), DrawTiff(page)))
    End Function

    Private Function DrawTiff(lines As List(Of String)) As Byte()
        Using page As New Bitmap(600, 40 + 22 * lines.Count), drawing As Graphics = Graphics.FromImage(page),
              font As New Font(FontFamily.GenericSansSerif, 12), buffer As New MemoryStream
            drawing.Clear(Color.White)
            drawing.DrawRectangle(Pens.Black, 5, 5, page.Width - 11, page.Height - 11)
            For i As Integer = 0 To lines.Count - 1
                drawing.DrawString(lines(i), font, Brushes.Black, 20, 20 + 22 * i)
            Next
            page.Save(buffer, ImageFormat.Tiff)
            Return buffer.ToArray()
        End Using
    End Function

    Private Function WritePdf(lines As List(Of String)) As Byte()
        Dim content As New StringBuilder("BT /F1 12 Tf 16 TL 50 750 Td")
        For Each line As String In lines
            content.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
        Next
        content.Append(" ET")
        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Length - 1
            offsets.Add(pdf.Length)
            pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            pdf.Append(offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(pdf.ToString())
    End Function
End Module
