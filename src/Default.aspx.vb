Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Collections
Imports System.Web
Imports Microsoft.VisualBasic

''' <summary>
''' Page that lists branches in a dropdown, shows the selected branch's sales total and, when a
''' report button is clicked with the branch password, runs an external report program and streams
''' the PDF it produced. A new page object serves each request, so these fields start empty every
''' time. The helper methods pass values to each other through these fields and the m-prefixed
''' variables, not through parameters, so the order of calls matters.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' cnnBDPdv serves only Leer_Prm and cnnBDSuc serves only Exhibe_Suc. Each is closed and
    ''' disposed in that method's Finally block.
    ''' </summary>
    Dim cnnBDPdv As New SqlConnection
    Dim cnnBDSuc As New SqlConnection
    Dim dapPdv As New SqlDataAdapter
    Dim cmdPdv As New SqlCommand
    Dim darPdv As SqlDataReader
    Dim dasPdv As New DataSet
    Dim strPdv As String

    Dim dapSuc As New SqlDataAdapter
    Dim cmdSuc As New SqlCommand
    Dim darSuc As SqlDataReader
    Dim davSuc As New DataView
    Dim datSuc As New DataTable
    Dim dasSuc As New DataSet
    Dim strSuc As String

    ''' <summary>
    ''' intI is the row index into mDavSuc shared by Page_Load's loop and Asignar_Sucursal.
    ''' Asignar_Variables reads it implicitly and writes strCve, strDes, strUrl and strPsw from that
    ''' row.
    ''' </summary>
    Dim bolExiste As Boolean
    Dim intI As Integer
    Dim strCve As String
    Dim strDes As String
    Dim strUrl As String
    Dim strPsw As String

    ''' <summary>
    ''' On the first request this loads the branches into the dropdown. On a postback it repeats the
    ''' file, connection, parameter and license steps but does not reload the branch list, so
    ''' Asignar_Sucursal indexes whatever mDavSuc still holds.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            mBolNew = True

            ' Leer_Url takes the first line of this file as the SQL server name for the initial
            ' connection.
            strPathUrl = Server.MapPath("Sierra") & "\Url.txt"

            If File.Exists(strPathUrl) Then
                lblAmount.Text = ""
                lblMsg.Visible = False
                lblMsg.Text = ""

                Leer_Url()
                Label3.Text = Format(Today.Date, "dd-MMM-yyyy")
                ' Password for the sa login, used by both Asignar_ConexionBD and CalcSalesLabel.
                mstrPswSql = "YOUR_SQL_PASSWORD"
                ' Mid(CurDir, 1, 2) keeps the drive letter and colon of the process's current
                ' directory. For example, a current directory of "D:\web" gives
                ' "D:\SierraDocs\Pdv\Pdf\Reps\". WriteErr also writes its log into this folder.
                mPathPdf = Mid(CurDir, 1, 2) & "\SierraDocs\Pdv\Pdf\Reps\"

                ' The order is required. Asignar_ConexionBD needs mstrSvrSql from Leer_Url,
                ' Leer_Prm needs the connection string, and Autorizar_Sistema needs mSisDem,
                ' mSisAut and mdatFecOpe from Leer_Prm.
                Asignar_ConexionBD()

                Leer_Prm()

                Autorizar_Sistema()
                If bolAut = False Then
                    Exit Sub
                End If

                ' Exhibe_Suc only ever sets bolError to True, on failure. If it succeeds, bolError
                ' still holds what Leer_Prm left, which is False after a successful parameter
                ' read.
                Exhibe_Suc()
                mDavSuc = davSuc
                If mDavSuc.Count = 0 Then
                    Beep()
                    lblMsg.Visible = True
                    lblMsg.Text = "No existen sucursales..."
                    If bolError = True Then lblMsg.Text = "No hay conexión con Servidor..."
                    Exit Sub
                End If

                ' Items are added in view order, so an item's index in the dropdown equals its row
                ' index in mDavSuc. Asignar_Sucursal relies on this. Each item reads as the key,
                ' two spaces, then the description.
                For intI = 0 To mDavSuc.Count - 1
                    Asignar_Variables()
                    DropDownList1.Items.Add(strCve & "  " & strDes)
                Next

                DropDownList1.SelectedIndex = 0
                ' Switches mstrSvrSql from the Url.txt server to the first branch's aUrl and fills
                ' lblAmount with that branch's sales.
                Asignar_Sucursal()

                Up1.Update()
            Else
                Beep()
                lblMsg.Visible = True
                lblMsg.Text = "No existe archivo Url.txt..."
            End If

        Else
            mBolNew = False

            ' Reset first, so that a missing Url.txt leaves the postback unauthorized and it stops
            ' at the check below.
            bolAut = False
            strPathUrl = Server.MapPath("Sierra") & "\Url.txt"
            If File.Exists(strPathUrl) Then
                ' This sets mstrSvrSql back to the Url.txt server. Asignar_Sucursal then points it
                ' at the selected branch again.
                Leer_Url()
                Asignar_ConexionBD()
                Leer_Prm()
                Autorizar_Sistema()
            End If
            If bolAut = False Then
                Exit Sub
            End If

            Asignar_Sucursal()

            Up1.Update()
        End If
    End Sub

    ''' <summary>
    ''' All five report buttons follow the same pattern. Refresh the selected branch, require a
    ''' successful parameter read, compare the typed password with the branch's aPsw, then call
    ''' procStart with a fixed report code and name.
    ''' </summary>
    Protected Sub btn11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn11.Click
        Asignar_Sucursal()

        ' At this point bolError reflects the Leer_Prm call made inside Asignar_Sucursal against
        ' the selected branch's server. CalcSalesLabel does not change it.
        If bolError = False Then
            ' The stored password has been trimmed by Asignar_Variables but the typed one has not.
            ' Leading or trailing spaces in the box therefore cause a mismatch, and the comparison
            ' is case-sensitive.
            If mPswCap = strPsw Then
                bolError = False
                procStart("11", "AltoMovPluPorCantidad")
                Return
            Else
                bolError = True
                Beep()
                lblMsg.Visible = True
                lblMsg.Text = "Contraseña inválida..."
                Exit Sub
            End If
        Else
            Beep()
            lblMsg.Visible = True
            lblMsg.Text = "No hay conexión con Servidor..."
        End If
    End Sub

    Protected Sub btn16_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn16.Click
        Asignar_Sucursal()
        If bolError = False Then
            If mPswCap = strPsw Then
                bolError = False
                procStart("16", "CortesiasDescuentos")
                Return
            Else
                bolError = True
                Beep()
                lblMsg.Visible = True
                lblMsg.Text = "Contraseña inválida..."
                Exit Sub
            End If
        Else
            Beep()
            lblMsg.Visible = True
            lblMsg.Text = "No hay conexión con Servidor..."
        End If
    End Sub

    Protected Sub btn17_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn17.Click
        Asignar_Sucursal()
        If bolError = False Then
            If mPswCap = strPsw Then
                bolError = False
                procStart("17", "Cancelaciones")
                Return
            Else
                bolError = True
                Beep()
                lblMsg.Visible = True
                lblMsg.Text = "Contraseña inválida..."
                ' Only this button also sends a browser script. It shows an alert and then tries
                ' to close the current window.
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Salir", "alert('Contraseña inválida...');window.open('', '_self', '');window.close();", True)
                Exit Sub
            End If
        Else
            Beep()
            lblMsg.Visible = True
            lblMsg.Text = "No hay conexión con Servidor..."
        End If
    End Sub

    Protected Sub btn27_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn27.Click
        Asignar_Sucursal()
        If bolError = False Then
            If mPswCap = strPsw Then
                bolError = False
                procStart("27", "VentasDelDia")
                Return
            Else
                bolError = True
                Beep()
                lblMsg.Visible = True
                lblMsg.Text = "Contraseña inválida..."
                Exit Sub
            End If
        Else
            Beep()
            lblMsg.Visible = True
            lblMsg.Text = "No hay conexión con Servidor..."
        End If
    End Sub

    Protected Sub btn30_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn30.Click
        Asignar_Sucursal()
        If bolError = False Then
            If mPswCap = strPsw Then
                bolError = False
                procStart("30", "EstadisticaDeVentas")
                Return
            Else
                bolError = True
                Beep()
                lblMsg.Visible = True
                lblMsg.Text = "Contraseña inválida..."
                Exit Sub
            End If
        Else
            Beep()
            lblMsg.Visible = True
            lblMsg.Text = "No hay conexión con Servidor..."
        End If

    End Sub

    ''' <summary>
    ''' Uses the dropdown's selected index as the row in mDavSuc, so selecting item 2 reads
    ''' mDavSuc(2). It then reconnects to that branch's server, rereads its parameters and
    ''' recalculates its sales.
    ''' </summary>
    Private Sub Asignar_Sucursal()
        intI = DropDownList1.SelectedIndex
        Asignar_Variables()

        mPswCap = txtPsw.Text

        mstrSvrSql = strUrl
        Asignar_ConexionBD()
        Leer_Prm()

        lblAmount.Text = String.Empty
        CalcSalesLabel()

        ' Formatting uses the current culture's currency pattern with two decimals. When
        ' CalcSalesLabel fails, the total is 0 and the label shows zero.
        lblAmount.Text = "Ventas Totales: " & mDecVentaTotal.ToString("C2")
    End Sub

    ''' <summary>
    ''' Runs RepPdv.exe and blocks the request until the program exits. The arguments are separated
    ''' by spaces, in this order: report code, branch description, mImpSvr and server.
    ''' </summary>
    Sub procStart(ByVal strRep As String, ByVal strNom As String)
        If bolAut = False Then
            Exit Sub
        End If

        ' The longer runs are replaced first, so a gap of up to three spaces becomes a single
        ' underscore. This keeps the description as one argument. For example, "Centro   Norte"
        ' becomes "Centro_Norte", while a four-space gap "a    b" becomes "a__b".
        strDes = Replace(strDes, "   ", "_")
        strDes = Replace(strDes, "  ", "_")
        strDes = Replace(strDes, " ", "_")
        Using proc As Process = Process.Start(Server.MapPath("bin\RepPdv.exe"), strRep & " " & strDes & " " & mImpSvr & " " & mstrSvrSql)
            proc.WaitForExit()
        End Using

        ' For example, code "27" with name "VentasDelDia" gives mPathPdf & "27_VentasDelDia.pdf".
        ' The name must match the file the report program writes.
        strPDFname = mPathPdf & strRep & "_" & strNom & ".pdf"

        If bolError = True Then
            Exit Sub
        End If

        showPdfFile(strPDFname)
    End Sub

    ''' <summary>
    ''' Sends the file inline with its exact length. If the file is missing, nothing happens and the
    ''' page shows no message. Response.End stops any further page processing for this request.
    ''' </summary>
    Sub showPdfFile(ByVal strPDFname As String)
        If System.IO.File.Exists(strPDFname) Then
            Dim pdf As New System.IO.FileInfo(strPDFname)

            Response.ClearContent()
            Response.ClearHeaders()
            Response.Cache.SetCacheability(System.Web.HttpCacheability.Public)
            Response.ContentType = "Application/pdf"
            Response.AddHeader("Content-Length", pdf.Length.ToString())
            Response.AddHeader("Content-Disposition", "inline; filename=" & pdf.Name)
            Response.WriteFile(pdf.FullName)
            Response.Flush()
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Each column is read in its own Try. A missing column, a null mDavSuc or an out-of-range intI
    ''' therefore blanks only that value and does not abort the rest.
    ''' </summary>
    Private Sub Asignar_Variables()
        Try
            strCve = mDavSuc(intI).Item("aCve").ToString.Trim()
        Catch ex As Exception
            strCve = ""
        End Try

        Try
            strDes = mDavSuc(intI).Item("aDes").ToString.Trim()
        Catch ex As Exception
            strDes = ""
        End Try

        Try
            strUrl = mDavSuc(intI).Item("aUrl").ToString.Trim()
        Catch ex As Exception
            strUrl = ""
        End Try

        Try
            strPsw = mDavSuc(intI).Item("aPsw").ToString.Trim()
        Catch ex As Exception
            strPsw = ""
        End Try

    End Sub

    ''' <summary>
    ''' Also sets strBDPdv, which CalcSalesLabel uses in its own connection string, so this must run
    ''' before it. With pooling off, every Open creates a new physical connection.
    ''' </summary>
    Private Sub Asignar_ConexionBD()
        strBDPdv = "BDPdv"
        mstrCnnBDPdv = "Data Source=" & mstrSvrSql & ";" & _
            "User ID=sa;" & _
            "Password=" & mstrPswSql & ";" & _
            "Initial Catalog=" & strBDPdv & ";POOLING=FALSE"
    End Sub

    ''' <summary>
    ''' Resets the parameters to defaults, then reads the PdvPrm row with key '0001' from the
    ''' current server. bolError starts True and becomes False only after that row is read, so a
    ''' failed connection, a missing row or a swallowed exception all leave it True.
    ''' </summary>
    Private Sub Leer_Prm()
        Try
            mdecTc = 1
            mSvrSmtp = ""
            mCveSmtp = ""
            mSegSmtp = ""
            mPtoSmtp = ""
            mDeEmi = ""
            mPswEmi = ""
            mAsuEmi = ""
            mCopia = ""
            mPac = ""
            mUsuario = ""
            mPswUsuario = ""
            ' The default supervisor vector is "44444444", eight characters.
            mVecSup = StrDup(8, "4")
            mStaFecVta = "0"
            mintMin1 = 60
            mintMin2 = 120
            mImpSvr = ""

            bolExiste = False
            bolError = True
            cnnBDPdv.ConnectionString = mstrCnnBDPdv
            cnnBDPdv.Open()

            strPdv = "SELECT * " & _
                     "FROM PdvPrm " & _
                     "WHERE PdvPrm_Cve = " & PreparaStr("0001")
            cmdPdv = New SqlCommand(strPdv, cnnBDPdv)
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            darPdv = cmdPdv.ExecuteReader()

            If darPdv.HasRows Then
                ' Only the first matching row is used.
                If darPdv.Read Then
                    Try
                        ' Fields are read by ordinal, so PdvPrm's column order is part of the
                        ' contract. Ordinals 19, 21 to 23 and 30 to 33 are not read. A NULL or a
                        ' wrong type makes the getter throw, and the Catch supplies the default.
                        ' For example, a NULL in column 1 gives mdecTc = 1.
                        mdecTc = darPdv.GetDecimal(1)
                    Catch ex As Exception
                        mdecTc = 1
                    End Try

                    Try
                        mVecPdv = darPdv.GetString(2)
                    Catch ex As Exception
                        mVecPdv = StrDup(250, "0")
                    End Try
                    ' mExhRep is the first character of mVecPdv. It is "0" when column 2 could not
                    ' be read, because the fallback is 250 zeros.
                    mExhRep = Mid(mVecPdv, 1, 1)

                    Try
                        mSvrSmtp = darPdv.GetString(3).Trim
                    Catch ex As Exception
                        mSvrSmtp = ""
                    End Try

                    Try
                        mCveSmtp = darPdv.GetString(4).Trim
                    Catch ex As Exception
                        mCveSmtp = ""
                    End Try

                    Try
                        mSegSmtp = darPdv.GetString(5).Trim
                    Catch ex As Exception
                        mSegSmtp = ""
                    End Try

                    Try
                        mPtoSmtp = darPdv.GetString(6).Trim
                    Catch ex As Exception
                        mPtoSmtp = ""
                    End Try

                    Try
                        mDeEmi = darPdv.GetString(7).Trim
                    Catch ex As Exception
                        mDeEmi = ""
                    End Try

                    Try
                        mPswEmi = darPdv.GetString(8).Trim
                    Catch ex As Exception
                        mPswEmi = ""
                    End Try

                    Try
                        mAsuEmi = darPdv.GetString(9).Trim
                    Catch ex As Exception
                        mAsuEmi = ""
                    End Try

                    Try
                        mMsgEmi = darPdv.GetString(10).Trim
                    Catch ex As Exception
                        mMsgEmi = ""
                    End Try

                    Try
                        mCopia = darPdv.GetString(11).Trim
                    Catch ex As Exception
                        mCopia = ""
                    End Try

                    Try
                        ' The integer is kept as text, and is empty when it is unreadable.
                        mPac = CStr(darPdv.GetInt32(12))
                    Catch ex As Exception
                        mPac = ""
                    End Try

                    Try
                        mUsuario = darPdv.GetString(13).Trim
                    Catch ex As Exception
                        mUsuario = ""
                    End Try

                    Try
                        mPswUsuario = darPdv.GetString(14).Trim
                    Catch ex As Exception
                        mPswUsuario = ""
                    End Try

                    Try
                        strTabPagGrl = darPdv.GetString(15).Trim
                    Catch ex As Exception
                        strTabPagGrl = ""
                    End Try

                    Try
                        mForNot = darPdv.GetString(16).Trim
                    Catch ex As Exception
                        mForNot = "000"
                    End Try

                    Try
                        mintBtn = darPdv.GetInt32(17)
                    Catch ex As Exception
                        mintBtn = 0
                    End Try

                    Try
                        mVecSup = darPdv.GetString(18)
                    Catch ex As Exception
                        mVecSup = StrDup(8, "4")
                    End Try

                    Try
                        mdecCobExc = darPdv.GetDecimal(20)
                    Catch ex As Exception
                        mdecCobExc = 1000
                    End Try

                    Try
                        strVersionSvr = darPdv.GetString(24)
                    Catch ex As Exception
                        strVersionSvr = ""
                    End Try

                    Try
                        mImpSvr = darPdv.GetString(25).Trim
                    Catch ex As Exception
                        mImpSvr = ""
                    End Try

                    Try
                        mStaFecVta = darPdv.GetString(26)
                    Catch ex As Exception
                        mStaFecVta = "0"
                    End Try

                    Try
                        mintMin1 = darPdv.GetInt32(27)
                    Catch ex As Exception
                        mintMin1 = 60
                    End Try

                    Try
                        mintMin2 = darPdv.GetInt32(28)
                    Catch ex As Exception
                        mintMin2 = 120
                    End Try

                    Try
                        mdecCmsGrl = darPdv.GetDecimal(29)
                    Catch ex As Exception
                        mdecCmsGrl = 0
                    End Try

                    Try
                        mSuc = darPdv.GetString(34)
                    Catch ex As Exception
                        mSuc = "000"
                    End Try

                    Try
                        mSvrCer = darPdv.GetString(35).Trim
                    Catch ex As Exception
                        mSvrCer = ""

                    End Try

                    Try
                        mSvrRec = darPdv.GetString(36).Trim
                    Catch ex As Exception
                        mSvrRec = ""
                    End Try

                    Try
                        mCodSeg = darPdv.GetString(37)
                    Catch ex As Exception
                        mCodSeg = ""
                    End Try

                    Try
                        mPunReq = darPdv.GetInt32(38)
                    Catch ex As Exception
                        mPunReq = 0
                    End Try

                    Try
                        mMetCanjPun = darPdv.GetString(39)
                    Catch ex As Exception
                        mMetCanjPun = "0"
                    End Try

                    Try
                        mMetAcumPun = darPdv.GetString(40)
                    Catch ex As Exception
                        mMetAcumPun = "0"
                    End Try

                    Try
                        strLicSie = darPdv.GetString(41)
                    Catch ex As Exception
                        strLicSie = ""
                    End Try

                    Try
                        mSvrRfc = darPdv.GetString(42).Trim
                    Catch ex As Exception
                        mSvrRfc = ""
                    End Try

                    Try
                        modNombreEmpresa = darPdv.GetString(43).Trim
                    Catch ex As Exception
                        modNombreEmpresa = ""
                    End Try

                    Try
                        mSisAut = darPdv.GetString(44)
                    Catch ex As Exception
                        mSisAut = "0"
                    End Try

                    Try
                        mSisDem = darPdv.GetString(45)
                    Catch ex As Exception
                        mSisDem = "0"
                    End Try

                    Try
                        ' This date drives the license check in Autorizar_Sistema. The fallback of
                        ' today's date counts as not expired.
                        mdatFecOpe = darPdv.GetDateTime(46)
                    Catch ex As Exception
                        mdatFecOpe = Today.Date
                    End Try

                    bolExiste = True

                    bolError = False
                End If

            End If

        Catch ex As Exception

        Finally
            cmdPdv.Dispose()
            dapPdv.Dispose()
            ' The reader is closed before its connection. It may be Nothing if the Open or the
            ' query failed.
            If darPdv IsNot Nothing Then darPdv.Close()
            cnnBDPdv.Close()
            cnnBDPdv.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' bolAut becomes True only when mSisAut is "1" and mdatFecOpe is today or later. Permanent
    ''' ("0") and demo ("1") modes differ only in the expiry message. Any other mSisDem or mSisAut
    ''' value leaves bolAut False with no message. For example, mSisAut "1" with mdatFecOpe
    ''' yesterday shows an expiry message and returns.
    ''' </summary>
    Private Sub Autorizar_Sistema()
        bolAut = False
        Select Case mSisDem
            Case "0"    'Permanente
                Select Case mSisAut
                    Case "0"    'Inactivo
                        Beep()
                        lblMsg.Visible = True
                        lblMsg.Text = "Reportes Web no autorizados..."
                        Exit Sub

                    Case "1"    'Activo
                        If mdatFecOpe < Today.Date Then
                            Beep()
                            lblMsg.Visible = True
                            lblMsg.Text = "La licencia expiró..."
                            Exit Sub
                        Else
                            bolAut = True
                        End If

                End Select

            Case "1"    'Demo
                Select Case mSisAut
                    Case "0"    'Inactivo
                        Beep()
                        lblMsg.Visible = True
                        lblMsg.Text = "Reportes Web no autorizados..."
                        Exit Sub

                    Case "1"    'Activo
                        If mdatFecOpe < Today.Date Then
                            Beep()
                            lblMsg.Visible = True
                            lblMsg.Text = "La licencia Demo expiró..."
                            Exit Sub
                        Else
                            bolAut = True
                        End If
                End Select

        End Select
    End Sub

    Private Sub Leer_Url()
        ' strUrl is reused here for the file path and is later overwritten with a branch address
        ' by Asignar_Variables. An empty file makes the (0) index throw.
        strUrl = Server.MapPath("Sierra") & "\Url.txt"
        mstrSvrSql = Me.FileToArray(strUrl)(0)
    End Sub

    ''' <summary>
    ''' Reads every line until Peek reports end of stream. A read error is logged through WriteErr,
    ''' and the lines gathered so far are returned. The StreamReader is created outside the Try, so
    ''' a missing file throws to the caller.
    ''' </summary>
    Function FileToArray(ByVal filePath As String) As String()
        Dim lista As New ArrayList
        Dim tw As StreamReader

        tw = New StreamReader(filePath)
        Try
            Do While tw.Peek >= 0
                lista.Add(tw.ReadLine)
            Loop
        Catch ex As Exception
            WriteErr(ex.Message)
        Finally
            If tw IsNot Nothing Then tw.Close()
        End Try
        Return lista.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' Appends an entry to err.log in mPathPdf. The timestamp uses a 24-hour hour together with an
    ''' AM/PM designator.
    ''' </summary>
    Public Sub WriteErr(ByVal str As String)
        Dim writer As StreamWriter
        Dim tiempo As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss:ffff tt")

        writer = New StreamWriter(mPathPdf & "err.log", True)
        writer.WriteLine("<<------------ " & tiempo & " ---------->>")
        writer.WriteLine(str)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Loads vwSuc into table tabSuc and keeps its DefaultView in davSuc. On failure, bolError is
    ''' set and davSuc keeps its initial empty view, so Page_Load sees a count of 0.
    ''' </summary>
    Private Sub Exhibe_Suc()
        Try
            cnnBDSuc.ConnectionString = mstrCnnBDPdv
            cnnBDSuc.Open()
            strSuc = "SELECT * " & _
                     "FROM vwSuc "
            dapSuc.SelectCommand = New SqlCommand(strSuc, cnnBDSuc)

            dasSuc = New DataSet
            dapSuc.Fill(dasSuc, "tabSuc")
            datSuc = dasSuc.Tables("tabSuc")

            If Not dasSuc Is Nothing Then
                davSuc = dasSuc.Tables("tabSuc").DefaultView
            End If

        Catch ex As Exception
            bolError = True
        Finally
            dapSuc.Dispose()
            dasSuc.Dispose()
            cnnBDSuc.Close()
            cnnBDSuc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only input yields an unquoted NULL. Otherwise single quotes are doubled
    ''' and the trimmed value is quoted, for example "O'Neil" becomes 'O''Neil'.
    ''' </summary>
    Private Function PreparaStr(ByVal strValor As String) As String
        If strValor.Trim = "" Then
            PreparaStr = "NULL"
        Else
            strValor = Replace(strValor, "'", "''")
            PreparaStr = "'" & strValor.Trim & "'"
        End If
    End Function

    ''' <summary>
    ''' Computes two sums over PdvCdx, subtotal and tax. Both use the same filter: PdvCdx_Fwd equal
    ''' to '0', PdvCdx_Vod not matching 'V', and PdvCdx_Plu not starting with "88". It opens its own
    ''' connection with a 10-second timeout and does not touch bolError.
    ''' </summary>
    Public Sub CalcSalesLabel()
        Dim decSub As Decimal
        Dim decIva As Decimal


        Try
            mDecVentaTotal = 0


            'Para actualizar el subtotal
            Dim strSelect As String = "SELECT Sum(PdvCdx_Sub) FROM PdvCdx " &
                "Where PdvCdx_Fwd = '0' AND PdvCdx_Vod NOT LIKE 'V' AND PdvCdx_Plu NOT LIKE '88%'"
            Using cnnPdv As New SqlConnection("Server=" & mstrSvrSql & ";uid=sa;pwd=" & mstrPswSql & ";database=" & strBDPdv & ";Connection Timeout=10")
                Using cmdPdv As New SqlCommand()
                    cmdPdv.Connection = cnnPdv
                    cmdPdv.CommandType = CommandType.Text
                    cmdPdv.CommandText = strSelect
                    cnnPdv.Open()
                    ' When no row matches, ExecuteScalar returns DBNull. Converting that to
                    ' Decimal throws, and the exception is handled by the general Catch below.
                    decSub = cmdPdv.ExecuteScalar()
                    cmdPdv.Parameters.Clear()

                    'Para actualizar el iva
                    strSelect = "SELECT Sum(PdvCdx_Iva) FROM PdvCdx " & _
                          "Where PdvCdx_Vod NOT LIKE 'V' AND PdvCdx_Fwd = '0' AND PdvCdx_Plu NOT LIKE '88%'"
                    cmdPdv.Connection = cnnPdv
                    cmdPdv.CommandType = CommandType.Text
                    cmdPdv.CommandText = strSelect
                    decIva = cmdPdv.ExecuteScalar()

                End Using
            End Using

            ' For example, a subtotal of 1000.00 plus tax of 160.00 gives 1160.00.
            mDecVentaTotal = decSub + decIva

        Catch ex As SqlException
            mDecVentaTotal = 0
            Beep()
            lblMsg.Visible = True
            lblMsg.Text = "No hay conexión con Servidor..."
        Catch ex As Exception
            'Sin ventas: Sum regresa NULL
            mDecVentaTotal = 0
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same label text as Asignar_Sucursal without recalculating, then refreshes Up1.
    ''' </summary>
    Public Sub ActualizaTotalLabel()
        lblAmount.Text = "Ventas Totales: " & mDecVentaTotal.ToString("C2")
        Me.Up1.Update()
    End Sub

    ''' <summary>
    ''' Page_Load's postback branch has already called Asignar_Sucursal for the new selection, so on
    ''' this request the branch data and sales are loaded twice.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DropDownList1.SelectedIndexChanged
        Asignar_Sucursal()
        Up1.Update()
    End Sub


End Class
