''' <summary>
''' Drives the page end to end through one Sitio fixture that xUnit creates once for the class. Each
''' test resets both databases with Datos or restores what it changes, then fetches the page with
''' Abrir. Where needed it posts a branch, password or button back with Enviar. It reads the result
''' from a span by id with Etiqueta or from the raw body. The tests share the servers and Url.txt,
''' and xUnit runs a class's tests one at a time, so each test sees only its own data.
''' </summary>
Public Class PaginaTests
    Implements IClassFixture(Of Sitio)

    Private ReadOnly sit As Sitio
    Private ReadOnly strSucursales As String

    ''' <summary>
    ''' Each branch row's fourth value is the password its reports need. AWrongPasswordGivesNoReport
    ''' shows this: 002's 'xyz' fails for 001.
    ''' </summary>
    Public Sub New(ByVal sitio As Sitio)
        sit = sitio
        ' branch 001 sells on the server of BDPdv, branch 002 on its own
        strSucursales = "INSERT INTO PdvSuc VALUES ('001', 'Centro', '127.0.0.1," & sit.PtoSql1 & "', 'abc'), " &
            "('002', 'Norte Dos', '127.0.0.1," & sit.PtoSql2 & "', 'xyz'); "
    End Sub

    ''' <summary>
    ''' Returns the text of the first span with exactly this id and no inner tag; when nothing
    ''' matches it returns an empty string.
    ''' </summary>
    Private Shared Function Etiqueta(ByVal strPagina As String, ByVal strId As String) As String
        Return Regex.Match(strPagina, "<span id=""" & strId & """>([^<]*)</span>").Groups(1).Value
    End Function

    <Fact>
    Public Sub OpeningThePageShowsTodaysDate()
        sit.Datos("")
        Assert.Equal(Today.ToString("dd-MMM-yyyy", New CultureInfo("es-MX")), Etiqueta(sit.Abrir(), "Label3"))
    End Sub

    <Fact>
    Public Sub WithoutUrlTxtThePageSaysSo()
        Dim strUrl As String = Path.Combine(sit.App, "Sierra", "Url.txt")
        ' Url.txt is moved aside and put back in Finally, because later tests on the shared
        ' fixture need it.
        File.Move(strUrl, strUrl & ".bak")
        Try
            Assert.Equal("No existe archivo Url.txt...", Etiqueta(sit.Abrir(), "lblMsg"))
        Finally
            File.Move(strUrl & ".bak", strUrl)
        End Try
    End Sub

    <Fact>
    Public Sub ListsTheBranchesAndTheFirstOnesTotal()
        sit.Datos(strSucursales & "INSERT INTO PdvCdx VALUES ('100', 100, 16, '0', 'N'), ('101', 0.5, 0.08, '0', 'N')")
        Dim strPagina As String = sit.Abrir()
        Assert.Equal({"001  Centro", "002  Norte Dos"}, Regex.Matches(strPagina, "<option[^>]*>([^<]*)</option>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Assert.Contains("<option selected=""selected"" value=""001  Centro"">", strPagina)
        ' Both rows count for branch 001: 100 + 16 + 0.5 + 0.08 = 116.58, so the total adds the
        ' second and third values of each row.
        Assert.Equal("Ventas Totales: $116.58", Etiqueta(strPagina, "lblAmount"))
    End Sub

    <Fact>
    Public Sub ChoosingABranchShowsItsOwnTotal()
        sit.Datos(strSucursales & "INSERT INTO PdvCdx VALUES ('100', 100, 16, '0', 'N')",
                  "INSERT INTO PdvCdx VALUES ('100', 200.5, 32.08, '0', 'N')")
        ' Setting __EVENTTARGET to DropDownList1 posts back as a list change does. Only 002's
        ' server got the second SQL, so its total is 200.5 + 32.08 = 232.58.
        Dim res = sit.Enviar(sit.Abrir(), "__EVENTTARGET", "DropDownList1", "DropDownList1", "002  Norte Dos")
        Assert.Equal("Ventas Totales: $232.58", Etiqueta(res.Item2, "lblAmount"))
    End Sub

    <Fact>
    Public Sub TheTotalLeavesOutForwardedVoidedAnd88Plus()
        sit.Datos(strSucursales & "INSERT INTO PdvCdx VALUES ('100', 10, 1.6, '0', 'N'), ('101', 1000, 160, '1', 'N'), " &
                  "('102', 2000, 320, '0', 'V'), ('8801', 4000, 640, '0', 'N')")
        ' Only row '100' counts: 10 + 1.6 = 11.60. Any of the excluded rows would add at least a
        ' thousand.
        Assert.Equal("Ventas Totales: $11.60", Etiqueta(sit.Abrir(), "lblAmount"))
    End Sub

    <Fact>
    Public Sub WithoutBranchesThePageSaysSo()
        sit.Datos("")
        Assert.Equal("No existen sucursales...", Etiqueta(sit.Abrir(), "lblMsg"))
    End Sub

    <Fact>
    Public Sub TheLicenceStatesStopThePage()
        For Each strCaso As String() In {
                New String() {"'0', '0', '2099-12-31'", "Reportes Web no autorizados..."},
                New String() {"'1', '0', '2020-01-01'", "La licencia expiró..."},
                New String() {"'1', '1', '2020-01-01'", "La licencia Demo expiró..."}}
            ' Replaces the authorised row that Datos inserts with this case's values.
            sit.Datos(strSucursales & "DELETE FROM PdvPrm; INSERT INTO PdvPrm (PdvPrm_Cve, PdvPrm_SisAut, PdvPrm_SisDem, PdvPrm_FecOpe) " &
                      "VALUES ('0001', " & strCaso(0) & ")")
            Dim strPagina As String = sit.Abrir()
            Assert.Equal(strCaso(1), Etiqueta(strPagina, "lblMsg"))
            Assert.DoesNotContain("<option", strPagina)
        Next
    End Sub

    <Fact>
    Public Sub EachReportButtonAnswersItsPdf()
        sit.Datos(strSucursales)
        For Each strRep As String() In {
                New String() {"btn27", "27_VentasDelDia"}, New String() {"btn30", "30_EstadisticaDeVentas"},
                New String() {"btn16", "16_CortesiasDescuentos"}, New String() {"btn17", "17_Cancelaciones"},
                New String() {"btn11", "11_AltoMovPluPorCantidad"}}
            ' Deleting the old PDF means the answer must come from a file written for this
            ' request.
            File.Delete(sit.CarpetaPdf & strRep(1) & ".pdf")
            Dim res = sit.Enviar(sit.Abrir(), "DropDownList1", "002  Norte Dos", "txtPsw", "xyz", strRep(0), "x")
            Assert.Equal("application/pdf", res.Item1.ToLower())
            Assert.StartsWith("%PDF-", res.Item2)
            Assert.Contains("Reporte " & strRep(1).Replace("_", " "), res.Item2)
            ' The space in the branch name reaches the report as an underscore.
            Assert.Contains("Sucursal: Norte_Dos", res.Item2)
            Assert.Contains("Servidor: 127.0.0.1," & sit.PtoSql2, res.Item2)
        Next
    End Sub

    <Fact>
    Public Sub AWrongPasswordGivesNoReport()
        sit.Datos(strSucursales)
        Dim res = sit.Enviar(sit.Abrir(), "DropDownList1", "001  Centro", "txtPsw", "xyz", "btn17", "x")
        Assert.StartsWith("text/html", res.Item1)
        Assert.Equal("Contraseña inválida...", Etiqueta(res.Item2, "lblMsg"))
        Assert.Contains("alert('Contraseña inválida...')", res.Item2)
    End Sub

    <Fact>
    Public Sub ABranchWhoseServerDoesNotAnswerGivesNoReport()
        ' the second branch's server is a port where nothing listens
        sit.Datos(strSucursales.Replace("," & sit.PtoSql2, ",1"))
        ' Nothing listens on port 1, so the connection to branch 002's server fails.
        Dim res = sit.Enviar(sit.Abrir(), "DropDownList1", "002  Norte Dos", "txtPsw", "xyz", "btn27", "x")
        Assert.Equal("No hay conexión con Servidor...", Etiqueta(res.Item2, "lblMsg"))
    End Sub
End Class
