' Stand-in for the report program RepPdv.exe, which can't be had here: it writes a one-page PDF that
' states the report, the branch and the SQL Server it was given, where the page reads it.
' Usage: RepPdv.exe <report number> <branch> [<printer server>] <SQL server>
Module RepPdv
    Sub Main(ByVal args As String())
        Dim strNom As String
        Select Case args(0)
            Case "11" : strNom = "AltoMovPluPorCantidad"
            Case "16" : strNom = "CortesiasDescuentos"
            Case "17" : strNom = "Cancelaciones"
            Case "27" : strNom = "VentasDelDia"
            Case "30" : strNom = "EstadisticaDeVentas"
            Case Else : strNom = "Reporte"
        End Select
        Dim strPath As String = Mid(CurDir, 1, 2) & "\SierraDocs\Pdv\Pdf\Reps\"
        Directory.CreateDirectory(strPath)

        Dim strTexto As String = "BT /F1 14 Tf 72 720 Td (" & Pdf("Reporte " & args(0) & " " & strNom) & ") Tj " &
            "0 -24 Td (" & Pdf("Sucursal: " & args(1)) & ") Tj " &
            "0 -24 Td (" & Pdf("Servidor: " & args(args.Length - 1)) & ") Tj ET"
        Dim strObjs As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & strTexto.Length & " >>" & vbLf & "stream" & vbLf & strTexto & vbLf & "endstream"}

        ' the body, then the table of each object's byte offset
        Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
        Dim strXref As String = "xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf
        For intI As Integer = 0 To strObjs.Length - 1
            strXref &= sb.Length.ToString("0000000000") & " 00000 n " & vbLf
            sb.Append((intI + 1) & " 0 obj" & vbLf & strObjs(intI) & vbLf & "endobj" & vbLf)
        Next
        sb.Append(strXref & "trailer << /Size 6 /Root 1 0 R >>" & vbLf & "startxref" & vbLf & sb.Length & vbLf & "%%EOF" & vbLf)
        File.WriteAllBytes(strPath & args(0) & "_" & strNom & ".pdf", Encoding.GetEncoding(1252).GetBytes(sb.ToString()))
    End Sub

    ' A PDF string literal: ( ) and \ escaped
    Private Function Pdf(ByVal str As String) As String
        Return str.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
    End Function
End Module
