' Reads one account header from PdvCta for the current mPtr into form-level fields, then fills the
' DataViews that other form code shows and prints: payments, messages, classification totals,
' barcode, card, certificate and points rows. Leer_Cta must run first, since Crear_CodigoBarra
' builds its code from the folio and date it sets, and the tip text depends on mVecPos flags being
' set by then. Each Exhibir_/Leer_ helper clears its DataSet, fills it through its adapter and
' rebinds its DataView. Rows are then appended in code by Asignar_Clasificacion, Asignar_SalCert
' and Asignar_SalPunt. Calcular_TotalesClasif must run before Asignar_Clasificacion, because it
' fills the decTotSup and decTotCla arrays that the latter reads.
Imports System
Imports System.Net.Mail
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Data
Imports System.Data.SqlClient
Imports ZXing.QrCode.Internal
Imports ZXing.Common
Imports ZXing
Imports System.Drawing.Printing
Imports System.Drawing.Font
Imports System.Threading.Thread
Imports System.Globalization.CultureInfo

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Reads the first matching row by column ordinal. Each column has its own Try, so a NULL or
    ''' mistyped value drops to that field's default and does not end the whole load. cnnBDCta must
    ''' already be open when this runs.
    ''' </summary>
    Private Sub Leer_Cta()
        Try
            strCta = "SELECT * FROM PdvCta WHERE PdvCta_Con = " + PreparaStr(mPtr)
            cmdCta = New SqlCommand(strCta, cnnBDCta)
            dapCta.SelectCommand = New SqlCommand(strCta, cnnBDCta)
            darCta = cmdCta.ExecuteReader
            If darCta.HasRows Then
                If darCta.Read Then
                    Try
                        datFec = darCta.GetDateTime(2)
                    Catch ex As Exception
                        datFec = Today
                    End Try
                    mdatFecVta = datFec
                    Try
                        mPos = darCta.GetString(3).Trim
                    Catch ex As Exception
                        mPos = ""
                    End Try
                    ' Leer_Pos runs right after mPos is set, so the POS data it loads matches this
                    ' account before any mVecPos flag below is tested.
                    Leer_Pos()

                    mCertificado = ""
                    mPuntos = ""
                    mCodBar = ""
                    Try
                        mCta = darCta.GetString(4).Trim
                    Catch ex As Exception
                        mCta = ""
                    End Try
                    Try
                        mPer = darCta.GetInt32(5)
                    Catch ex As Exception
                        mPer = "1"
                    End Try
                    Try
                        mEmp = darCta.GetString(7).Trim
                    Catch ex As Exception
                        mEmp = ""
                    End Try
                    Leer_Emp()
                    ' mAbr and mAbrNom are captured here, after the first Leer_Emp call for the
                    ' column 7 company. Column 14 later overwrites mEmp and Leer_Emp runs again,
                    ' so these two keep the first company's values.
                    mAbr = mEmp
                    mAbrNom = mNomEmpL
                    Try
                        mCli = darCta.GetString(9).Trim
                    Catch ex As Exception
                        mCli = ""
                    End Try
                    ' mCre is 0 on both branches. Only mTel changes: it is 1 when a client code is
                    ' present and 0 when it is blank.
                    If mCli = "" Then
                        mCre = 0
                        mTel = 0
                    Else
                        mCre = 0
                        mTel = 1
                    End If
                    Try
                        decSub = darCta.GetDecimal(10)
                    Catch ex As Exception
                        decSub = 0
                    End Try
                    mdecSub = decSub
                    decSubTot = mdecSub
                    Try
                        decCambio = darCta.GetDecimal(13)
                    Catch ex As Exception
                        decCambio = 0
                    End Try
                    ' Clamps the change amount so it is never positive. For example, 12.50 becomes
                    ' 0, and -3.456 stays negative and rounds to -3.46. The dollar figure is that
                    ' amount divided by the exchange rate mdecTc, and 0 is used if the division
                    ' fails.
                    mdecCamMn = decCambio
                    If mdecCamMn > 0 Then
                        mdecCamMn = 0
                    End If
                    mdecCamMn = Round(mdecCamMn, 2)
                    Try
                        mdecCamDl = mdecCamMn / mdecTc
                    Catch ex As Exception
                        mdecCamDl = 0
                    End Try
                    mdecCamDl = Round(mdecCamDl, 2)

                    Try
                        mEmp = darCta.GetString(14).Trim
                    Catch ex As Exception
                        mEmp = ""
                    End Try
                    Leer_Emp()
                    Try
                        mHorImp = darCta.GetString(17).Trim
                    Catch ex As Exception
                        mHorImp = ""
                    End Try
                    Try
                        mNomCta = darCta.GetString(20).Trim
                    Catch ex As Exception
                        mNomCta = ""
                    End Try
                    Try
                        mdecPro = darCta.GetDecimal(24)
                    Catch ex As Exception
                        mdecPro = 0
                    End Try
                    ' With no tip, the title and the included-tip line are cleared. Otherwise
                    ' mVecPos character 66 picks the English or Spanish wording, and character 6
                    ' turns on the "included" line, which formats decPro929 and not mdecPro.
                    If mdecPro = 0 Then
                        mTitPro = ""
                        mPropInc = ""
                    Else
                        If Mid(mVecPos, 66, 1) = "1" Then
                            mTitPro = "Tip"
                        Else
                            mTitPro = "Propina"
                        End If
                        If Mid(mVecPos, 6, 1) = "1" Then
                            Select Case Mid(mVecPos, 66, 1)
                                Case "1" : mPropInc = "Tip Included       " + Format(decPro929, "##0.00").ToString
                                Case Else : mPropInc = "Propina Incluida   " + Format(decPro929, "##0.00").ToString
                            End Select
                        Else
                            mPropInc = ""
                        End If
                    End If
                    Try
                        mstrFolio = darCta.GetString(34).Trim
                    Catch ex As Exception
                        mstrFolio = ""
                    End Try
                    Try
                        mTip = darCta.GetInt32(36)
                    Catch ex As Exception
                        mTip = 1
                    End Try
                    Try
                        mNumNota = darCta.GetString(39).Trim
                    Catch ex As Exception
                        mNumNota = "1"
                    End Try
                    Try
                        ' decSub is reloaded from column 42 for the tax total. The column 10
                        ' subtotal read earlier stays in mdecSub and decSubTot.
                        decSub = darCta.GetDecimal(42)
                    Catch ex As Exception
                        decSub = 0
                    End Try
                    Try
                        decIva = darCta.GetDecimal(43)
                    Catch ex As Exception
                        decIva = 0
                    End Try
                    Try
                        decIeps = darCta.GetDecimal(52)
                    Catch ex As Exception
                        decIeps = 0
                    End Try
                    ' The total is subtotal plus IVA plus IEPS; the tip is added only into
                    ' mdecTot. For example, 100 + 16 + 0 gives 116, and a tip of 10 gives mdecTot
                    ' 126. With mdecTc 20, that is 6.30 in dollars.
                    decTotTot = decSub + decIva + decIeps
                    decTotDeb = decTotTot
                    ' Convertir_ImporteAtexto is called only after decTotTot and decTotDeb hold
                    ' the new total.
                    Convertir_ImporteAtexto()
                    mdecTot = decTotTot + mdecPro

                    Try
                        mDecDlls = mdecTot / mdecTc
                        mDecDlls = Round(mDecDlls, 2)
                    Catch ex As Exception
                        mDecDlls = 0
                    End Try

                    mMsgDup = ""
                    mMsgCopCli = ""
                    Try
                        datFecImp = darCta.GetDateTime(45)
                    Catch ex As Exception
                        datFecImp = Today
                    End Try
                    mFecImp = Format(datFecImp.Date, "dd/MM/yyyy").ToString
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            ' The command and adapter are disposed and the reader is closed on every path. The
            ' connection itself is left as it was.
            cmdCta.Dispose()
            dapCta.Dispose()
            If darCta IsNot Nothing Then darCta.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Payment rows for the account are loaded into davCdx2, and every row's aExt is summed into
    ''' decTotPag.
    ''' </summary>
    Private Sub Leer_NotaPagos()
        strCdx2 = "SELECT * FROM vwNot WHERE aPlu = " + PreparaStr("sierr")
        ' Exhibir_Pagos first runs the vwNot query on a fixed literal. The block that follows
        ' clears that result and refills dasCdx2 from vwPag.
        Exhibir_Pagos()
        Try
            dasCdx2.Clear()
            ' Drops payment rows whose PLU starts with "94" or "929" before they reach the view
            ' and the total.
            strFil = "NOT substring(aPlu, 1, 2) = " + PreparaStr("94") + " AND NOT substring(aPlu, 1, 3) = " + PreparaStr("929")
            strCdx2 = "SELECT * FROM vwPag WHERE " + " aPtr = " + PreparaStr(mPtr) + " AND " + strFil
            dapCdx2.SelectCommand = New SqlCommand(strCdx2, cnnBDCdx2)
            dapCdx2.Fill(dasCdx2, "tabCdx2")
            davCdx2 = New DataView
            davCdx2 = dasCdx2.Tables("tabCdx2").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapCdx2.Dispose()
        End Try

        decTotPag = 0
        For intI = 0 To davCdx2.Count - 1
            Try
                strPluX = CStr(davCdx2(intI).Item("aPlu"))
            Catch ex As Exception
                strPluX = ""
            End Try
            ' When mVecPlu character 33 is "1", every row's aDls is set to whatever strDls already
            ' holds. Otherwise only PLU "91102" rows get a dollar figure, worked out as aImp /
            ' aTca. For example, 200 / 20 gives "10.00". An unreadable rate counts as 1, and a
            ' result that is not positive leaves the cell blank.
            If Mid(mVecPlu, 33, 1) = "1" Then
                Try
                    davCdx2(intI).Item("aDls") = strDls
                Catch ex As Exception
                    davCdx2(intI).Item("aDls") = ""
                End Try
            Else
                Select Case strPluX
                    Case "91102"
                        strDls = ""
                        Try
                            decDlsX = CDec(davCdx2(intI).Item("aImp"))
                        Catch ex As Exception
                            decDlsX = 0
                        End Try
                        Try
                            decTca = CDec(davCdx2(intI).Item("aTca"))
                        Catch ex As Exception
                            decTca = 1
                        End Try
                        Try
                            decDlsX = decDlsX / decTca
                        Catch ex As Exception
                            decDlsX = 0
                        End Try
                        If decDlsX > 0 Then
                            strDls = Format(decDlsX, "##0.00").ToString
                        End If
                        Try
                            davCdx2(intI).Item("aDls") = strDls
                        Catch ex As Exception
                            davCdx2(intI).Item("aDls") = ""
                        End Try
                End Select
            End If
            ' Every row in the view adds its aExt to decTotPag, on both branches above.
            decTotPag = decTotPag + davCdx2(intI).Item("aExt")
        Next
    End Sub

    Private Sub Exhibir_davMsg()
        Try
            dasMsg.Clear()
            ' mVecPos character 1 chooses between the shared messages for POS "00" and those for
            ' this mPos. Any other character leaves strMsg holding its earlier query.
            Select Case Mid(mVecPos, 1, 1)
                Case "0" : strMsg = "SELECT * FROM vwMsg WHERE aPos = " + PreparaStr("00")
                Case "1" : strMsg = "SELECT * FROM vwMsg WHERE aPos = " + PreparaStr(mPos)
            End Select
            dapMsg.SelectCommand = New SqlCommand(strMsg, cnnBDMsg)
            dapMsg.Fill(dasMsg, "tabMsg")
            davMsg = New DataView
            davMsg = dasMsg.Tables("tabMsg").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapMsg.Dispose()
        End Try
    End Sub

    Private Sub Leer_Clasificacion()
        Try
            dasCla.Clear()
            strCla = "SELECT * FROM vwCla WHERE aDes = " + PreparaStr("xxx")
            dapCla.SelectCommand = New SqlCommand(strCla, cnnBDCla)
            dapCla.Fill(dasCla, "tabCla")
            davCla = New DataView
            davCla = dasCla.Tables("tabCla").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapCla.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sums line amounts into 8 superdepartments and then folds them into 5 classes. Indexes start
    ''' at 1 in both arrays.
    ''' </summary>
    Private Sub Calcular_TotalesClasif()
        For intI = 1 To 8
            decTotSup(intI) = 0
        Next

        For intI = 1 To 5
            decTotCla(intI) = 0
        Next
        ' Sacar Totales por superdepartamentos
        For intI = 0 To davCdx.Count - 1
            Try
                strVodX = CStr(davCdx(intI).Item("aVod"))
            Catch ex As Exception
                strVodX = "."
            End Try
            ' Rows marked "V" in aVod are left out. A row whose flag can't be read gets "." and is
            ' counted.
            If strVodX <> "V" Then
                Try
                    strPluS = CStr(davCdx(intI).Item("aPlu"))
                Catch ex As Exception
                    strPluS = ""
                End Try
                Try
                    decExtS = CDec(davCdx(intI).Item("aExt2"))
                Catch ex As Exception
                    decExtS = 0
                End Try
                Try
                    ' The first PLU digit picks the superdepartment. An empty or non-numeric PLU
                    ' is counted under 8.
                    intS = CInt(Mid(strPluS, 1, 1))
                Catch ex As Exception
                    intS = 8
                End Try
                decTotSup(intS) = decTotSup(intS) + decExtS
            End If
        Next
        For intS = 1 To 8
            Try
                ' The digit of mVecSup at each superdepartment's position, 0 to 4, maps it to
                ' class digit+1, and an unreadable digit maps to class 5. For example, if mVecSup
                ' is "01234444", superdepartment 3 reads digit 2 and lands in class 3.
                intPSup = CInt(Mid(mVecSup, intS, 1))
            Catch ex As Exception
                intPSup = 4
            End Try
            intK = intPSup + 1
            decTotCla(intK) = decTotCla(intK) + decTotSup(intS)
        Next
    End Sub

    Private Sub Asignar_Clasificacion()
        ' Runs only when mVecPos character 5 is "1". The grand total is the sum of all 8
        ' superdepartments, so each class share is measured against the same amount.
        If Mid(mVecPos, 5, 1) = "1" Then
            decTotClasif = 0
            For intS = 1 To 8
                Try
                    intPSup = CInt(Mid(mVecSup, intS, 1))
                Catch ex As Exception
                    intPSup = 4
                End Try
                intK = intPSup + 1
                decTotClasif = decTotClasif + decTotSup(intS)
            Next
            For intK = 1 To 5
                ' Selecting each cmbTipo entry in turn supplies the class description, so the
                ' combo's items must line up with classes 1 to 5.
                cmbTipo.SelectedIndex = intK - 1
                Try
                    decPor = decTotCla(intK) / decTotClasif
                Catch ex As Exception
                    decPor = 0
                End Try
                ' The "%" format multiplies by 100; for example, 250 of 1000 gives "25.0%". If the
                ' division fails, the share is 0, and only classes with a positive total become
                ' rows.
                strPor = Format(decPor, "#0.0%").ToString
                strTot = Format(decTotCla(intK), "##0.00").ToString
                If decTotCla(intK) > 0 Then
                    Try
                        Dim objNewRow As DataRowView = davCla.AddNew
                        objNewRow.BeginEdit()
                        objNewRow("aDes") = cmbTipo.SelectedItem
                        objNewRow("aTot") = strTot
                        objNewRow("aPor") = strPor
                        objNewRow.EndEdit()
                    Catch ex As Exception
                        MessageBox.Show(ex.Message.ToString)
                    End Try
                End If
            Next
        End If
    End Sub

    Private Sub Crear_CodigoBarra()
        ' Builds the code only when mVecPos character 8 is "1". It is mSuc, then the folio, then
        ' the sale date as MMddyy, then one check digit. mVecPos character 75 picks a QR image
        ' over a linear barcode. Leer_CodBar reloads its view on both branches.
        If Mid(mVecPos, 8, 1) = "1" Then
            strFoln = mstrFolio
            strFecn = Format(datFec, "MMddyy").ToString
            mFec = strFecn
            Calcular_DigVer()
            strCodBar = mSuc + strFoln + strFecn + intDig.ToString
            mCodBar = strCodBar
            Leer_CodBar()
            If Mid(mVecPos, 75, 1) = "1" Then
                Crear_QrImage(mCodBar)
            Else
                Crear_CodigoDeBarra()
            End If
            Cargar_Imagen()
        Else
            mCodBar = ""
            Leer_CodBar()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other loaders, it opens its own connection from modstrcnnBDPdv on each call. It
    ''' then closes and disposes it in Finally.
    ''' </summary>
    Private Sub Leer_CodBar()
        Try
            dasCodBar.Clear()
            cnnBDCodBar.ConnectionString = modstrcnnBDPdv
            cnnBDCodBar.Open()
            strCodBar = "SELECT * FROM vwCodBar WHERE aCve = " + PreparaStr("9")
            dapCodBar.SelectCommand = New SqlCommand(strCodBar, cnnBDCodBar)
            dapCodBar.Fill(dasCodBar, "tabCodBar")
            davCodBar = New DataView
            davCodBar = dasCodBar.Tables("tabCodBar").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapCodBar.Dispose()
            cnnBDCodBar.Close()
            cnnBDCodBar.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Fetches vwTarjCre filtered on a fixed literal, so the view takes the view's columns. Any
    ''' rows shown come from later code appending to davTcr.
    ''' </summary>
    Private Sub Exhibir_davTcr()
        Try
            dasTcr.Clear()
            strTcr = "SELECT * FROM vwTarjCre WHERE aDes = " + PreparaStr("xxx")
            dapTcr.SelectCommand = New SqlCommand(strTcr, cnnBDTcr)
            dapTcr.Fill(dasTcr, "tabTcr")
            davTcr = New DataView
            davTcr = dasTcr.Tables("tabTcr").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapTcr.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets up davSalcer the same way, against vwSalCert. Asignar_SalCert then appends one row per
    ''' certificate balance.
    ''' </summary>
    Private Sub Exhibir_davSalCer()
        Try
            dasSalcer.Clear()
            strSalcer = "SELECT * FROM vwSalCert WHERE aDes = " + PreparaStr("xxx")
            dapSalcer.SelectCommand = New SqlCommand(strSalcer, cnnBDSalCer)
            dapSalcer.Fill(dasSalcer, "tabSalCer")
            davSalcer = New DataView
            davSalcer = dasSalcer.Tables("tabSalCer").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapSalcer.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Appends one row from strDes and decImp to davSalcer. Any failure is passed over with no
    ''' message.
    ''' </summary>
    Private Sub Asignar_SalCert()
        Try
            Dim objNewRow As DataRowView = davSalcer.AddNew
            objNewRow.BeginEdit()
            objNewRow("aDes") = strDes
            objNewRow("aImp") = decImp
            objNewRow.EndEdit()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as Asignar_SalCert, but for points, with an amount taken from the string strImpY.
    ''' </summary>
    Private Sub Asignar_SalPunt()
        Try
            Dim objNewRow As DataRowView = davSalPun.AddNew
            objNewRow.BeginEdit()
            objNewRow("aDes") = strDes
            objNewRow("aImp") = strImpY
            objNewRow.EndEdit()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills davSalPun from vwSalPun on a fixed literal, so Asignar_SalPunt has a view to append
    ''' to.
    ''' </summary>
    Private Sub Exhibir_davSalPun()
        Try
            dasSalPun.Clear()
            strSalPun = "SELECT * FROM vwSalPun WHERE aDes = " + PreparaStr("xxx")
            dapSalPun.SelectCommand = New SqlCommand(strSalPun, cnnBDPun)
            dapSalPun.Fill(dasSalPun, "tabSalPun")
            davSalPun = New DataView
            davSalPun = dasSalPun.Tables("tabSalPun").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapSalPun.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Weights the first 12 characters of folio plus date as 1, 3, 1, 3 and so on, starting at 1
    ''' because intK starts at 0. Val makes a non-digit or missing character count as 0, and
    ''' characters past the twelfth are ignored.
    ''' </summary>
    Private Sub Calcular_DigVer()
        strCven = strFoln + strFecn
        intSum = 0
        intK = 0
        For intI = 1 To 12
            If intK = 1 Then
                intK = 3
            Else
                intK = 1
            End If
            intSum = CInt(intSum + (intK * Val(Mid(strCven, intI, 1))))
        Next
        strSuma = intSum.ToString.Trim
        intSup = 0
        ' Rounds the sum up to the next multiple of ten from its own digits, and the check digit
        ' is the gap. For example, 47 goes to 50 and the digit is 3. A sum of 50 goes to 60, and
        ' the gap of 10 becomes 0 below.
        Select Case Len(strSuma)
            Case 2
                intSup = CInt(Val(Mid(strSuma, 1, 1)) * 10 + 10)
            Case 3
                intSup = CInt(Val(Mid(strSuma, 1, 1)) * 100 + Val(Mid(strSuma, 2, 1)) * 10 + 10)
        End Select
        intDig = CInt(intSup - intSum)
        If intDig = 10 Then
            intDig = 0
        End If
    End Sub

    ''' <summary>
    ''' Runs whatever query strCdx2 holds into dasCdx2 and rebinds davCdx2, so callers must set
    ''' strCdx2 first.
    ''' </summary>
    Private Sub Exhibir_Pagos()
        Try
            dasCdx2.Clear()
            dapCdx2.SelectCommand = New SqlCommand(strCdx2, cnnBDCdx2)
            dapCdx2.Fill(dasCdx2, "tabCdx2")
            davCdx2 = dasCdx2.Tables("tabCdx2").DefaultView
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
        Finally
            dapCdx2.Dispose()
        End Try
    End Sub

End Class
