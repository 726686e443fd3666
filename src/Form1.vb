' A Windows form runs unattended and prints pending bills from a SQL Server database. On load it
' builds a connection string from application settings, reads the vwEmp and vwPlu views into
' DataViews, sizes the total arrays and then starts Timer1. Each tick calls Imprimir_Notas, with
' the timer stopped during the call. Queries go through Leer_Tabla, which reads the module-level
' string modstrcnnBDPdv, so that string must be set before the first query. The many form-level
' fields hold state shared between the form's methods.
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1

#Region "Variables"
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents PicLogo As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblEnv As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblPlu As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblCta As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cmbTipo As System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Each name in a VB "As New" list gets its own SqlConnection instance. Leer_Tabla uses
    ''' cnnBDUno, opening and disposing it on every call.
    ''' </summary>
    Dim cnnBDPdv, cnnBDImp, cnnBDRef, cnnBDCdx, cnnBDCta, cnnBDCta3, cnnBDPlu, cnnBDFol, cnnBDCli, cnnBDSum, cnnBDUno, cnnBDPos, cnnBDTab, cnnBDTpo, cnnBDCdxT, cnnBDDsc, cnnBDFir, cnnBDPro, cnnBDProSug, cnnBDTkn, cnnBDCodBar, cnnBDIva2, cnnBDCdx3, cnnBDNot, cnnBDNot0, cnnBDMsg, cnnBDCdx2, cnnBDCer, cnnBDEmp, cnnBDPrg, cnnBDEnv, cnnBDTip, cnnBDPag, cnnBDCla, cnnBDTcr, cnnBDSalCer, cnnBDPun As New SqlConnection
    Dim cmdFol As SqlCommand
    ''' <summary>
    ''' dapUno is the adapter Leer_Tabla fills from and disposes at the end of each call.
    ''' </summary>
    Dim dapPdv, dapCdxT, dapPos, dapCli, dapUno, dapImp, dapCdx, dapPlu, dapCta, dapNot, dapNot0, dapRef, dapTpo, dapTip, dapEmp, dapSum, dapCdx2, dapMsg, dapPrg, dapEnv, dapProSug, dapDsc, dapCodBar, dapFir, dapPro, dapTkn, dapCdx3, dapIva2, dapTab, dapCer, dapIva, dapPag, dapTcr, dapCla, dapSalcer, dapSalPun As New SqlDataAdapter
    Dim cmdPdv, cmdCdxT, cmdPos, cmdCli, cmdImp, cmdCdx, cmdPlu, cmdCta, cmdNot, cmdNot0, cmdRef, cmdTpo, cmdTip, cmdEmp, cmdSum, cmdCdx2, cmdMsg, cmdPrg, cmdEnv, cmdProSug, cmdDsc, cmdCodBar, cmdFir, cmdPro, cmdTkn, cmdCdx3, cmdIva2, cmdTab, cmdCer, cmdIva, cmdPag, cmdTcr, cmdCla, cmdSalcer, cmdSalPun As SqlCommand
    Dim darPdv, darCdxT, darPos, darCli, darImp, darCdx, darPlu, darCta, darNot, darNot0, darRef, darSum, darCdx2, darMsg, darPrg, darEnv, darProSug, darDsc, darCodBar, darFir, darPro, darTkn, darCdx3, darIva2, darTab, darCer, darIva, darPag, darTcr, darCla, darSalcer, darSalPun As SqlDataReader
    Dim dasPdv, dasCdxT, dasPos, dasCli, dasUno, dasTpo, dasTip, dasEmp, dasImp, dasCdx, dasPlu, dasCta, dasNot, dasNot0, dasRef, dasCdx2, dasMsg, dasPrg, dasEnv, dasProSug, dasDsc, dasCodBar, dasFir, dasPro, dasTkn, dasCdx3, dasIva2, dasTab, dasCer, dasIva, dasPag, dasTcr, dasCla, dasSalcer, dasSalPun As New DataSet
    Dim davPdv, davCdxT, davPos, davCli, davUno, davImp, davCdx, davPlu, davCta, davNot, davNot0, davRef, davTpo, davTip, davEmp, davCdx2, davMsg, davPrg, davEnv, davProSug, davDsc, davCodBar, davFir, davPro, davTkn, davCdx3, davIva2, davTab, davCer, davIva, davPag, davTcr, davCla, davSalcer, davSalPun As DataView
    Dim datPdv, datCdxT, datPos, datCli, datImp, datCdx, datPlu, datCta, datNot, datNot0, datRef, datCdx2, datMsg, datPrg, datEnv, datProSug, datDsc, datCodBar, datFir, datPro, datTkn, datCdx3, datIva2, datTab, datCer, datIva, datPag, datTcr, datCla, datSalcer, datSalPun As DataTable
    Dim strPdv, strCdxT, strPos, strCli, strUno, strImp, strCdx, strPlu, strCta, strRef, strTpo, strTip, strEmp, strSum, strCdx2, strMsg, strPrg, strEnv, strProSug, strDsc, strNot0, strNot, strCodBar, strFir, strPro, strTkn, strCdx3, strIva2, strTab, strCer, strIva, strPag, strTcr, strCla, strSalcer, strSalPun As String
    Dim davCdx5, davCat As DataView
    Dim strDatos As String
    Dim cmdDatos As SqlCommand
    Dim dapDatos As SqlDataAdapter
    Dim strPF, strCanX, strImpX, strImp2, strPluX, strNomLX, strPluT, strModX, strModT, strImpT2, strEnvCta, strEnvImp, strVecImp, strNomL, strFol As String
    Dim decCanX, decCan As Decimal
    Dim intK, int2, intJ, intImp, intC, intCve, intFolio, intI, intTipImp, intCan, intT, intN, intNot As Integer
    Dim bolExiste, bolCmdCons As Boolean
    Dim intEnv, intCmd, intPlu, intR As Integer

    Dim strVersionSvr As String
    Dim strSft As String
    Dim strVerNum As String
    Dim strPath As String
    Dim Respuesta
    Dim sFue, sDes As String
    Dim strClaveLicencia As String
    Dim proProc As Process
    Dim strDirSie As String
    Dim strNomCli, strDomCli, strColCli, strCiuCli, strCpCli, strDesCli, strVodX, strLin1Cli, strLin2Cli, strLin3Cli, strLin4Cli As String
    Dim intMax As Integer
    Dim strNotAnt As String
    Dim strNotaX As String
    Dim strImpOri As String
    Dim strVecCmdOri As String
    Dim strVecCmd As String
    ''' <summary>
    ''' Holds the error text passed to Grabar_ErrLog; Leer_Tabla sets it just before that call.
    ''' </summary>
    Dim strMsgLog As String
    Dim strCvePlu, strCvePos, strPosPlu, strPosX As String
    Dim intCrc, intKrc, intIm As Integer
    Dim decTotDscCalc, decProSug, decTem, decTotDeb, decTot, decExtS, decTotDsc, decIvaCalc, decPorDsc, decPag, decTotTot, decImpTkn, decSubTot, decTotCta, decIva62, decSub62 As Decimal
    Dim intPs1, intPs2, intPs3, intPs4, intPs5, intS, intCanTkn, intTkn, intStaEs, intSta97, intCat As Integer
    Dim strTot, strDes, strPtrA, strPtrOri, strPluS, strTrn, strFechaG, strVecPlu, strCveSkuOri, strNomCX, strFil, strNomComPos As String
    ''' <summary>
    ''' Created in Form1_Load, so it is Nothing until the form has loaded.
    ''' </summary>
    Dim claImpTxt As claseImporteAtexto
    Dim bolExisteTkn, bolDlls, bolDupDeb, bolImpCmd, bolBascula, bolExistePlu As Boolean
    ''' <summary>
    ''' These arrays stay Nothing until Form1_Load sizes them with ReDim.
    ''' </summary>
    Dim decTotCla(), decTotSup() As Decimal
    Dim fs As System.IO.FileStream
    Dim br As System.IO.BinaryReader
    Dim imgCodBar As System.Drawing.Image
    Dim dr1, dr3 As DataRow
    Dim intPtrX, intM, intMin, intRes, intMac, intTabEp, intTabPre, intPos, intEmp, intDia As Integer
    Dim bolCmbMac, bolCta, bolNvoCdx, bolTabpre, bolMacPaq, bolNvoReg, bolTodCat As Boolean
    Dim bolExistePun, bolExisteEnr As Boolean
    Dim datFec As DateTime
    Dim decBono, decDifMac, decExtX, decIvaX, decPre1, decPre2, decPre3, decPre4, decPre5, decPre6, decPre7, decPre8, decPre9, decDlsX, decUniX, decPor, decTotIva, decPorTab As Decimal
    Dim strCan, strCveSku, strGteCX, strHorCX, strHorX, strLocX, strMeaX, strMeoX, strMotCancX, strNotX, strNumVen, strReoX, strStaEnvX, strTabIva, strVodImp, strExtX, strUniX, strVecSku, strCatCli, strtabX, strHorNow, strDls As String
    ''' <summary>
    ''' Sized to 100 entries, 0 to 99, in Form1_Load.
    ''' </summary>
    Dim bolStaAcuPun() As Boolean
    Dim intD1, intD2, intD3, intNumImp, intNumEnv, intPtrCta, intUno, intC0, intCE, intKy As Integer
    Dim strNomCmdEle, strSonNvo, strSonRec, strHorG, strCveCta, strImpY As String
    Dim intPSup, intPtr, intPtrNvo, intPtrPag, intSsl, intPer, intTem, intDig, intSum, intSuma, intSup As Integer
    Dim strPor, strFolTxt, strPluPagAnt, strNomC, strLoc, strAbr, strHor, strCaj, strNumCta, strFoln, strFecn, strCven, strSuma As String
    Dim decDsc, decIeps, decImp, decIva, decPro, decCambio, decPro929, decTca, decTotPag, decTotClasif As Decimal
    Dim datFecImp As DateTime

#End Region

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Data Source accepts the SQL Server "server,port" form, so a server setting "SRV" with
        ' port "1433" gives "SRV,1433".
        modSvrSql = My.Settings.SvrSql & "," & My.Settings.PtoSql
        modstrBDPdv = My.Settings.BDPdv
        modPswSql = My.Settings.PswSql
        modstrcnnBDPdv = "Data Source=" & modSvrSql & ";Initial Catalog=" & modstrBDPdv & ";User ID=sa;Password=" & modPswSql
        ' These reads go through Leer_Tabla, which uses modstrcnnBDPdv, so they must follow the
        ' line above. If a read fails, the view wraps an empty table and loading goes on.
        davEmp = Leer_Tabla("SELECT * FROM vwEmp").DefaultView
        davCat = Leer_Tabla("SELECT * FROM vwPlu").DefaultView
        ' Upper bounds of 9, 10 and 99 give 10, 11 and 100 elements. ReDim without Preserve sets
        ' every element to zero or False.
        ReDim decTotSup(9), decTotCla(10), bolStaAcuPun(99)
        claImpTxt = New claseImporteAtexto
        ' The timer is started last so that no tick runs before the connection string, views,
        ' arrays and claImpTxt exist.
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' The timer stays stopped while the pending bills print, so ticks never overlap.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Imprimir_Notas()
        ' Starting again after printing re-arms the full Interval. The next tick therefore comes
        ' one interval after printing ends, not one interval after the previous tick.
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' Fills a table from strSql on its own connection. The values are passed as @p0, @p1, ...
    ''' A failure is logged and gives an empty table.
    ''' </summary>
    Private Function Leer_Tabla(ByVal strSql As String, ByVal ParamArray valores() As Object) As DataTable
        Dim datUno As New DataTable
        Try
            ' The same connection field is closed and disposed at the end of every call, so its
            ' connection string is set again before each Open.
            cnnBDUno.ConnectionString = modstrcnnBDPdv
            cnnBDUno.Open()
            ' A new command replaces the previous SelectCommand, so parameters from an earlier
            ' call never carry over into this query.
            dapUno.SelectCommand = New SqlCommand(strSql, cnnBDUno)
            ' The i-th value binds to @pi. For example, Leer_Tabla("... WHERE Cve = @p0 AND Sta =
            ' @p1", 12, 1) binds @p0 to 12 and @p1 to 1. With no values the array is empty and the
            ' loop does not run. AddWithValue infers the SQL type from each value's .NET type.
            For intP As Integer = 0 To valores.Length - 1
                dapUno.SelectCommand.Parameters.AddWithValue("@p" & intP, valores(intP))
            Next
            ' Because the connection is already open, Fill leaves it open, and the Finally block
            ' closes it.
            dapUno.Fill(datUno)
        Catch ex As Exception
            strMsgLog = "ERROR Leer_Tabla - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            ' Finally runs on success and on failure, so the connection is closed even when Open
            ' or Fill throws. Closing a connection that never opened raises no error.
            dapUno.Dispose()
            cnnBDUno.Close()
            cnnBDUno.Dispose()
        End Try
        ' datUno is created before the Try, so callers get a DataTable object rather than Nothing,
        ' even after an error.
        Return datUno
    End Function

End Class
