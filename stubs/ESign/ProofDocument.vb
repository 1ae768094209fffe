' The proof of signing that the replacement service makes for a completed sign request: a
' one-page PDF listing the request, its documents and who signed when.
Imports System.Text

Public Module ProofDocument
    Public Function Make(request As SignRequest) As Byte()
        Dim lines As New List(Of String) From {"Proof of signing", "", "Sign request " & request.Id & ": " & request.Title, "Reference: " & request.ExternalKey, ""}
        For Each d In request.Documents
            lines.Add("Document: " & d.FileName & " (" & d.Data.Length & " bytes)")
        Next
        lines.Add("")
        For Each s In request.Signers
            lines.Add(String.Format("{0} <{1}> {2}: {3}", s.Name, s.Email, s.Role, If(s.SignedAt.HasValue, "signed " & s.SignedAt.Value.ToString("yyyy-MM-dd HH:mm:ss"), "did not sign")))
            For Each f In s.Fields.Where(Function(x) Not String.IsNullOrEmpty(x.Value))
                lines.Add("    " & f.Name & ": " & f.Value)
            Next
        Next
        Dim text As New StringBuilder("BT /F1 11 Tf 50 790 Td 14 TL")
        For Each l In lines
            text.Append(" (" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
        Next
        text.Append(" ET")
        Dim objects = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<< /Length " & Encoding.ASCII.GetByteCount(text.ToString()) & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            offsets.Add(Encoding.ASCII.GetByteCount(pdf.ToString()))
            pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = Encoding.ASCII.GetByteCount(pdf.ToString())
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            pdf.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer << /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        Return Encoding.ASCII.GetBytes(pdf.ToString())
    End Function
End Module
