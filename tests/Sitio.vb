' The page as a user reaches it: a copy of src/ behind nginx and fastcgi-mono-server4 (start.sh),
' its BDPdv on one SQL Server stand-in and a second branch server on another.
Public Class Sitio
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own temp folder, which holds the app copy, both SQLite files and the
    ''' run folder; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "siepdvweb-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly App As String = Path.Combine(Raiz, "app")
    ''' <summary>
    ''' PuertoLibre binds port 0 so the system picks a free port, reads that port and releases it.
    ''' </summary>
    Public ReadOnly PtoSql1 As Integer = PuertoLibre()
    Public ReadOnly PtoSql2 As Integer = PuertoLibre()
    Public ReadOnly Url As String
    Private ReadOnly strProyecto As String
    Private ReadOnly lstProcesos As New List(Of Process)

    Public Sub New()
        strProyecto = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs up to the folder holding SiePdvWeb.slnx. TrimEnd is needed because BaseDirectory
        ' ends with '/', and GetDirectoryName of such a path returns the same folder, so without
        ' it the loop would never climb.
        Do Until File.Exists(Path.Combine(strProyecto, "SiePdvWeb.slnx"))
            strProyecto = Path.GetDirectoryName(strProyecto.TrimEnd("/"c))
        Loop
        Dim strSrc As String = Path.Combine(strProyecto, "src")
        Directory.CreateDirectory(Path.Combine(App, "bin"))
        Directory.CreateDirectory(Path.Combine(App, "Sierra"))
        For Each strArc As String In {"Default.aspx", "Web.config"}
            File.Copy(Path.Combine(strSrc, strArc), Path.Combine(App, strArc))
        Next
        For Each strArc As String In Directory.GetFiles(Path.Combine(strSrc, "bin"))
            File.Copy(strArc, Path.Combine(App, "bin", Path.GetFileName(strArc)))
        Next
        File.WriteAllText(Path.Combine(App, "Sierra", "Url.txt"), "127.0.0.1," & PtoSql1 & vbLf)

        For Each intPto As Integer In {PtoSql1, PtoSql2}
            ' Each SQL process gets its own SQLite file named after its port and runs BDPdv.sql
            ' first, so both servers start with the same tables.
            lstProcesos.Add(Process.Start(New ProcessStartInfo("mono", String.Join(" ", Path.Combine(strProyecto, "stubs/SqlSvr/bin/SqlSvr.exe"),
                intPto, Path.Combine(Raiz, intPto & ".db"), Path.Combine(strSrc, "App_Data/BDPdv.sql"))) With {.UseShellExecute = False}))
        Next
        Dim intWeb As Integer = PuertoLibre()
        Url = "http://127.0.0.1:" & intWeb & "/Default.aspx"
        Shell("start", "APP=" & App & " PORT=" & intWeb)

        ' the first request compiles the page
        Dim datFin As Date = Now.AddMinutes(2)
        Do
            Try
                Abrir()
                Exit Do
            Catch ex As Exception When Now < datFin
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ' Folder where the report program writes its PDFs: the server runs in Raiz
    Public ReadOnly Property CarpetaPdf As String
        Get
            ' Takes Raiz's first two characters, as the report program does with its current
            ' directory: a Raiz starting /tmp gives /t/SierraDocs/Pdv/Pdf/Reps/.
            Return Mid(Raiz, 1, 2) & "/SierraDocs/Pdv/Pdf/Reps/"
        End Get
    End Property

    Private Sub Shell(ByVal strArg As String, ByVal strVars As String)
        Dim psi As New ProcessStartInfo("bash", Path.Combine(strProyecto, "start.sh") & " " & strArg) With {.UseShellExecute = False}
        ' Variables arrive as space-separated NAME=VALUE pairs; only the text between the first
        ' and second '=' becomes the value.
        For Each strVar As String In (strVars & " RUN=" & Path.Combine(Raiz, "run") & " NOBUILD=1 NOSQL=1").Split(" "c)
            psi.EnvironmentVariables(strVar.Split("="c)(0)) = strVar.Split("="c)(1)
        Next
        Process.Start(psi).WaitForExit()
    End Sub

    Private Shared Function PuertoLibre() As Integer
        Dim lis As New TcpListener(IPAddress.Loopback, 0)
        lis.Start()
        PuertoLibre = CType(lis.LocalEndpoint, IPEndPoint).Port
        lis.Stop()
    End Function

    ' Empties BDPdv on both servers and gives each the authorised parameter row, then runs the test's SQL
    Public Sub Datos(ByVal strSql1 As String, Optional ByVal strSql2 As String = "")
        For Each intPto As Integer In {PtoSql1, PtoSql2}
            Sql(intPto, "DELETE FROM PdvPrm; DELETE FROM PdvSuc; DELETE FROM PdvCdx; " &
                "INSERT INTO PdvPrm (PdvPrm_Cve, PdvPrm_SisAut, PdvPrm_SisDem, PdvPrm_FecOpe) VALUES ('0001', '1', '0', '2099-12-31')")
        Next
        ' strSql1 runs on the server named in Url.txt, and strSql2 runs on the second server; an
        ' empty string runs nothing.
        If strSql1 <> "" Then Sql(PtoSql1, strSql1)
        If strSql2 <> "" Then Sql(PtoSql2, strSql2)
    End Sub

    Public Sub Sql(ByVal intPto As Integer, ByVal strSql As String)
        ' Pooling=false makes End Using close the real connection rather than keep it for reuse.
        Using cnn As New SqlConnection("Data Source=127.0.0.1," & intPto & ";User ID=sa;Password=x;Initial Catalog=BDPdv;Pooling=false")
            cnn.Open()
            Call New SqlCommand(strSql, cnn).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Abrir() As String
        Using cli As New WebClient With {.Encoding = Encoding.UTF8}
            Return cli.DownloadString(Url)
        End Using
    End Function

    ' Posts the form of a page back with its hidden fields and these fields; gives the content type and the body
    Public Function Enviar(ByVal strPagina As String, ByVal ParamArray strCampos As String()) As Tuple(Of String, String)
        Dim sb As New StringBuilder()
        ' Picks up only hidden inputs whose attributes appear in the order type, name, id, value;
        ' each value is HTML-decoded, then URL-escaped.
        For Each m As Match In Regex.Matches(strPagina, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]+"" value=""([^""]*)""")
            sb.Append(m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value)) & "&")
        Next
        ' strCampos holds name and value pairs; names are sent as they are, and values are
        ' URL-escaped.
        For intI As Integer = 0 To strCampos.Length - 1 Step 2
            sb.Append(strCampos(intI) & "=" & Uri.EscapeDataString(strCampos(intI + 1)) & "&")
        Next
        Using cli As New WebClient With {.Encoding = Encoding.UTF8}
            cli.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Dim bytRes As Byte() = cli.UploadData(Url, Encoding.UTF8.GetBytes(sb.ToString()))
            ' The body is decoded as UTF-8 even when it is a PDF, which is enough for the ASCII
            ' text the tests look for.
            Return Tuple.Create(cli.ResponseHeaders(HttpResponseHeader.ContentType), Encoding.UTF8.GetString(bytRes))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the web server first, then kills both SQL processes, then deletes Raiz.
        Shell("stop", "APP=" & App)
        For Each prc As Process In lstProcesos
            prc.Kill()
        Next
        Directory.Delete(Raiz, True)
    End Sub
End Class
