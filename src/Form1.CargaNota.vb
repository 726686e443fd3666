' Loads a saved note into the screen grid and keeps the database in step with it. Leer_DatGrl
' reads the company header fields from PdvDat. Cargar_Nota walks the rows of the tabNot table; for
' each row, Asignar_Valores copies the columns into shared fields, and the later steps read and
' rewrite those same fields. Time-priced items get their price recalculated and written back to
' PdvCdx, combo rows are tagged, and each row is added to davCdx through Asignar_Grid.
' Calcular_TotalNota then sums the grid into decTotTot and decTotCta.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    '====================================================================================================
    Private Sub Leer_DatGrl()
        ' Clears every header field and bolExiste first, so a missing row or a failed query leaves
        ' empty strings and bolExiste False rather than values from an earlier call.
        Try
            mNomEmp = ""
            mDomEmp = ""
            mColEmp = ""
            mCiuEmp = ""
            mRfcEmp = ""
            mNomEmpCom = ""
            bolExiste = False
            ' The connection string is set on every call, just before Open, because the Finally
            ' block closes and disposes the connection each time.
            cnnBDPdv.ConnectionString = modstrcnnBDPdv
            cnnBDPdv.Open()
            ' Only the row with key "0001" is read, and its columns are taken by position:
            ' ordinals 1 to 6 are name, address, district, city, RFC and commercial name, in that
            ' order.
            strPdv = "SELECT * FROM PdvDat WHERE PdvDat_Cve = " & PreparaStr("0001")
            cmdPdv = New SqlCommand(strPdv, cnnBDPdv)
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            darPdv = cmdPdv.ExecuteReader()
            If darPdv.HasRows = True Then
                If darPdv.Read = True Then
                    ' GetString throws on a NULL column, so each field has its own Try; a NULL
                    ' leaves just that field empty and the rest still load.
                    Try
                        mNomEmp = darPdv.GetString(1).Trim
                    Catch exc As Exception
                        mNomEmp = ""
                    End Try
                    Try
                        mDomEmp = darPdv.GetString(2).Trim
                    Catch exc As Exception
                        mDomEmp = ""
                    End Try
                    Try
                        mColEmp = darPdv.GetString(3).Trim
                    Catch exc As Exception
                        mColEmp = ""
                    End Try
                    Try
                        mCiuEmp = darPdv.GetString(4).Trim
                    Catch exc As Exception
                        mCiuEmp = ""
                    End Try
                    Try
                        mRfcEmp = darPdv.GetString(5).Trim
                    Catch exc As Exception
                        mRfcEmp = ""
                    End Try
                    Try
                        mNomEmpCom = darPdv.GetString(6).Trim
                    Catch exc As Exception
                        mNomEmpCom = ""
                    End Try

                    ' bolExiste becomes True only when the row was actually read.
                    bolExiste = True
                End If
            End If
        Catch ex As Exception
            ' Failures are written to the error log and are not shown to the user; callers learn
            ' of a failure only through bolExiste staying False.
            strMsgLog = "ERROR Leer_DatGrl - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            If cmdPdv IsNot Nothing Then cmdPdv.Dispose()
            dapPdv.Dispose()
            If darPdv IsNot Nothing Then darPdv.Close()
            cnnBDPdv.Close()
            cnnBDPdv.Dispose()
        End Try
    End Sub

    Private Sub Cargar_Nota()
        ' The loop runs over davNot.Count but fetches each row from dasNot.Tables("tabNot") by the
        ' same position. intI is a shared field that Calcular_TotalNota also uses, so the total is
        ' computed only after this loop ends.
        For intI = 0 To davNot.Count - 1
            Try
                dr3 = dasNot.Tables("tabNot").Rows(intI)
            Catch exc As Exception
            End Try
            Call Asignar_Valores()
            ' A row with PLU "88994" carries a loyalty card. The card number is taken from the
            ' long name starting at its fourth character, for example "TP 5512" gives "5512". The
            ' points balance and the points percentage are then loaded for it.
            If strPluX = "88994" Then
                mTarjPun = Mid(strNomLX, 4)
                Call Leer_TarjetaPuntos()
                Call Leer_Porc()
                ' A voided card row turns off point accumulation for the current note mNota; any
                ' other row turns it on.
                If strVodX = "V" Then
                    bolStaAcuPun(mNota) = False
                Else
                    bolStaAcuPun(mNota) = True
                End If
            End If
            ' Item flag 25 marks a time-priced item. A short name starting with "." is only saved
            ' back, without repricing; any other short name is repriced by elapsed minutes.
            If Mid(mVecPlu, 25, 1) = "1" Then
                Select Case Mid(strNomCX, 1, 1)
                    Case "."
                        Actualizar_PluTiempo2()
                    Case Else
                        ' Example: decPre1 = 50, decPre2 = 60, decPre3 = 0.5, and the item was
                        ' opened 90 minutes ago. Since 90 is not below 60, the price is 50 + (90 -
                        ' 60) * 0.5 = 65. The long name becomes, for instance, "Mesa  90m  14:05".
                        intMin = DateDiff(DateInterval.Minute, datFec, Now)
                        strNomLX = strNomCX & "  " & intMin.ToString & "m  " & Now.ToString("HH:mm")
                        If Mid(strNomLX, 1, 1) = "." Then
                            strNomLX = Mid(strNomLX, 2)
                        End If
                        If intMin < decPre2 Then
                            decUniX = decPre1
                        Else
                            decUniX = decPre1 + ((intMin - decPre2) * decPre3)
                        End If
                        ' The extension is set equal to the unit price, so a time-priced row
                        ' counts as a single unit.
                        decExtX = decUniX
                        Actualizar_PluTiempo()
                End Select
            End If
            ' Runs after any repricing, so the printed strings match the prices that were saved.
            Asignar_ValoresString()

            ' While a combo is open, each priced row is tested. A modifier row keeps the combo
            ' open, and its price goes into decDifMac, which is stored as aPro. Any other priced
            ' row closes the combo. A zero-priced row leaves the combo open with aPro 0.
            If bolCmbMac Then
                decDifMac = 0
                If decUniX <> 0 Then
                    Call Obtener_intRes()
                    Select Case intRes
                        Case 0
                            bolCmbMac = False
                        Case Else
                            decDifMac = decUniX
                            bolCmbMac = True
                    End Select
                End If
            End If
            ' bolCta is True only while the row is being added to the grid.
            bolCta = True
            Asignar_Grid()
            bolCta = False
            ' Item flag 22 opens a combo that applies to the rows that follow, not to this row
            ' itself.
            If Mid(mVecPlu, 22, 1) = "1" Then
                bolCmbMac = True
                intM = 1
            End If
        Next
        ' Combo state never carries over to another note. strCan is cleared and bolNvoCdx is set
        ' once the whole note is loaded.
        bolCmbMac = False
        Calcular_TotalNota()
        strCan = ""
        bolNvoCdx = True
    End Sub
    Private Sub Asignar_Valores()
        ' Every column is read in its own Try, so a missing column or a NULL value falls back to
        ' the default in its Catch without stopping the rest. Trim on a NULL value also lands in
        ' the Catch.
        Try
            intPtrX = dr3.Item("aCve")
        Catch exc As Exception
            intPtrX = 0
        End Try
        Try
            strStaEnvX = dr3.Item("aStaEnv")
        Catch exc As Exception
            strStaEnvX = ""
        End Try
        Try
            ' When the date is missing it falls back to Now, so a time-priced item gets 0 minutes
            ' and is charged only its base price decPre1.
            datFec = dr3.Item("aFec")
        Catch exc As Exception
            datFec = Now
        End Try
        Try
            strHorX = dr3.Item("aHor").Trim
        Catch exc As Exception
            strHorX = "."
        End Try
        Try
            strPluX = dr3.Item("aPlu")
        Catch exc As Exception
            strPluX = ""
        End Try
        Try
            strNomLX = dr3.Item("aNomPluL").ToString.TrimEnd
        Catch exc As Exception
            strNomLX = ""
        End Try
        Try
            strNomCX = dr3.Item("aNomPluC").ToString.TrimEnd
        Catch exc As Exception
            strNomCX = ""
        End Try
        Try
            strPosX = dr3.Item("aPos").Trim
        Catch exc As Exception
            strPosX = ""
        End Try
        Try
            strMeoX = dr3.Item("aOrd").Trim
        Catch exc As Exception
            strMeoX = ""
        End Try
        Try
            strMeaX = dr3.Item("aAbr").Trim
        Catch exc As Exception
            strMeaX = ""
        End Try
        Try
            strLocX = dr3.Item("aLoc").Trim
        Catch exc As Exception
            strLocX = "1"
        End Try
        Try
            strNotX = dr3.Item("aNot")
        Catch exc As Exception
            strNotX = "1"
        End Try
        Try
            strVodX = dr3.Item("aVod").Trim
        Catch exc As Exception
            strVodX = "."
        End Try
        Try
            strStaEnvX = dr3.Item("aStaEnv")
        Catch exc As Exception
            strStaEnvX = ""
        End Try
        Try
            decCanX = dr3.Item("aCan")
        Catch exc As Exception
            decCanX = 0
        End Try
        Try
            decUniX = dr3.Item("aUni")
        Catch exc As Exception
            decUniX = 0
        End Try
        Try
            decPre1 = dr3.Item("aPre1")
        Catch exc As Exception
            decPre1 = 0
        End Try
        Try
            decPre2 = dr3.Item("aPre2")
        Catch exc As Exception
            decPre2 = 0
        End Try
        Try
            decPre3 = dr3.Item("aPre3")
        Catch exc As Exception
            decPre3 = 0
        End Try
        Try
            decPre4 = dr3.Item("aPre4")
        Catch exc As Exception
            decPre4 = 0
        End Try
        Try
            decPre5 = dr3.Item("aPre5")
        Catch exc As Exception
            decPre5 = 0
        End Try
        Try
            decPre6 = dr3.Item("aPre6")
        Catch exc As Exception
            decPre6 = 0
        End Try
        Try
            decPre7 = dr3.Item("aPre7")
        Catch exc As Exception
            decPre7 = 0
        End Try
        Try
            decPre8 = dr3.Item("aPre8")
        Catch exc As Exception
            decPre8 = 0
        End Try
        Try
            decPre9 = dr3.Item("aPre9")
        Catch exc As Exception
            decPre9 = 0
        End Try
        Try
            decBono = dr3.Item("aPre9")
        Catch exc As Exception
            decBono = 0
        End Try
        Try
            mVecPlu = dr3.Item("aVecPlu")
        Catch exc As Exception
            ' The default is a string of 200 "0" characters, so every flag lookup by position (10,
            ' 22, 25) reads "0" and no special handling is triggered.
            mVecPlu = StrDup(200, "0")
        End Try
        ' The extension is computed before flag 10 is checked. A flagged row therefore keeps its
        ' full amount while its quantity shows 0; for example, 3 × 20.00 still gives 60.00.
        decExtX = decCanX * decUniX

        If Mid(mVecPlu, 10, 1) = "1" Then
            decCanX = 0
        End If

        'aGteCanc
        'aHorCanc
        'aMca
        'aReo
        Try
            strModX = dr3.Item("aMod")
        Catch exc As Exception
            strModX = ""
        End Try
        Try
            strGteCX = dr3.Item("aGteCanc")
        Catch exc As Exception
            strGteCX = "."
        End Try
        Try
            strHorCX = dr3.Item("aHorCanc")
        Catch exc As Exception
            strHorCX = "."
        End Try
        Try
            strMotCancX = dr3.Item("aMca")
        Catch exc As Exception
            strMotCancX = "."
        End Try
        Try
            strReoX = dr3.Item("aReo")
        Catch exc As Exception
            strReoX = "0"
        End Try
        Try
            strVodImp = dr3.Item("aVodImp")
        Catch exc As Exception
            strVodImp = "0"
        End Try
        Try
            strCveSku = dr3.Item("aSku").Trim
        Catch exc As Exception
            strCveSku = ""
        End Try
        Try
            strNumVen = dr3.Item("aNumVen").Trim
        Catch exc As Exception
            strNumVen = ""
        End Try
        Try
            decIvaX = dr3.Item("aIva")
        Catch exc As Exception
            decIvaX = 0
        End Try

        Try
            ' strCveSkuOri holds the SKU exactly as it was loaded, separate from strCveSku.
            strCveSkuOri = dr3.Item("aSku").Trim
        Catch exc As Exception
            strCveSkuOri = ""
        End Try
        Try
            strTabIva = dr3.Item("aTabIva").Trim
        Catch exc As Exception
            strTabIva = ""
        End Try
    End Sub
    Private Sub Actualizar_PluTiempo()
        Verificar_strNomCx()
        ' Writes the recalculated names and price to the PdvCdx row keyed by aCve. Sub receives
        ' the unit price because the row counts as one unit. The values are embedded in the SQL
        ' text through PreparaStr.
        strCta = "UPDATE PdvCdx SET " & _
                 "PdvCdx_NomL = " & PreparaStr(strNomLX) & " " & _
                 ",PdvCdx_NomC = " & PreparaStr(strNomCX) & " " & _
                 ",PdvCdx_Uni = " & PreparaStr(CStr(decUniX)) & " " & _
                 ",PdvCdx_Sub = " & PreparaStr(CStr(decUniX)) & " " & _
                 "WHERE PdvCdx_Cve = " & PreparaStr(CStr(intPtrX))
        dapCta.UpdateCommand = New SqlCommand(strCta, cnnBDCta)
        strDatos = strCta
        ' The statement runs from strDatos on cnnBDCta, which Imprimir_Notas keeps open. The
        ' UpdateCommand assigned above is not what executes it.
        Call Actualiza_datosCta2()
    End Sub
    Private Sub Actualizar_PluTiempo2()
        Verificar_strNomCx()
        ' Same update as Actualizar_PluTiempo, but only the two names are written; the stored
        ' price and subtotal are left as they are.
        strCta = "UPDATE PdvCdx SET " & _
                 "PdvCdx_NomL = " & PreparaStr(strNomLX) & " " & _
                 ",PdvCdx_NomC = " & PreparaStr(strNomCX) & " " & _
                 "WHERE PdvCdx_Cve = " & PreparaStr(CStr(intPtrX))
        dapCta.UpdateCommand = New SqlCommand(strCta, cnnBDCta)
        strDatos = strCta
        Call Actualiza_datosCta2()
    End Sub
    Private Sub Verificar_strNomCx()
        Try
            ' The short name is trimmed and cut to 40 characters only when it is longer than that;
            ' a 45-character name keeps its first 40. A Nothing name throws on Trim and becomes
            ' "".
            If Len(strNomCX.Trim) > 40 Then
                strNomCX = Mid(strNomCX.Trim, 1, 40)
            End If
        Catch exc As Exception
            strNomCX = ""
        End Try
    End Sub
    Private Sub Actualiza_datos()
        Try
            ' Opens cnnBDCta here and closes and disposes it in Finally. If the connection is
            ' already open, Open throws, the error is logged, and the Finally block still closes
            ' the connection.
            cnnBDCta.ConnectionString = modstrcnnBDPdv
            cnnBDCta.Open()
            cmdDatos = New SqlCommand(strDatos, cnnBDCta)
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            strMsgLog = "ERROR ACtualiza_datos - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            If cmdDatos IsNot Nothing Then cmdDatos.Dispose()
            cnnBDCta.Close()
            cnnBDCta.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Points balance of the loyalty card mTarjPun; an unknown card has none.
    ''' </summary>
    Private Sub Leer_TarjetaPuntos()
        mdecSalPunt = 0
        datCer = Leer_Tabla("SELECT * FROM PdvTar WHERE PdvTar_Cve = @p0", mTarjPun)
        ' Only the first matching row is used, and a card that is not found leaves the balance at
        ' 0.
        If datCer.Rows.Count > 0 Then mdecSalPunt = datCer.Rows(0)("PdvTar_Pun")
    End Sub

    ''' <summary>
    ''' The share of a sale that the card earns in points.
    ''' </summary>
    Private Sub Leer_Porc()
        decPorTab = 0
        datCer = Leer_Tabla("SELECT PdvPrm_PorPun FROM PdvPrm")
        ' The percentage comes from the first PdvPrm row; if that table is empty, it stays 0.
        If datCer.Rows.Count > 0 Then decPorTab = datCer.Rows(0)("PdvPrm_PorPun")
    End Sub

    ''' <summary>
    ''' The printed quantity, unit price and extension of the current row.
    ''' </summary>
    Private Sub Asignar_ValoresString()
        ' Quantities print with no decimals and amounts print with grouping and two decimals; for
        ' example, 1234.5 prints as "1,234.50", and a flag-10 row prints "0".
        strCan = Format(decCanX, "##0")
        strUniX = Format(decUniX, "#,##0.00")
        strExtX = Format(decExtX, "#,##0.00")
    End Sub

    ''' <summary>
    ''' After a combo header (item flag 22) a priced row belongs to the combo only as a modifier
    ''' (aMod "1"); any other row ends the combo with intRes 0.
    ''' </summary>
    Private Sub Obtener_intRes()
        ' Only a modifier flag of exactly "1" counts; an empty or missing aMod closes the combo.
        If strModX = "1" Then intRes = 1 Else intRes = 0
    End Sub

    ''' <summary>
    ''' Adds the current row to davCdx, with the columns that Registrar_NuevoCardex copies.
    ''' </summary>
    Private Sub Asignar_Grid()
        Try
            ' AddNew plus EndEdit commits the row to the view. The grid keeps both the formatted
            ' strings (aCan2, aUni2, aExt2) and the numeric values (aCan, aUni, aExt), and the
            ' total is computed from the numeric ones. If any column assignment fails, the error
            ' is logged and the row is not completed.
            Dim drvCdx As DataRowView = davCdx.AddNew
            drvCdx.BeginEdit()
            drvCdx("aCan2") = strCan
            drvCdx("aNomL") = strNomLX
            drvCdx("aExt2") = strExtX
            drvCdx("aStaEnv") = strStaEnvX
            drvCdx("aHor") = strHorX
            drvCdx("aPlu") = strPluX
            drvCdx("aVod") = strVodX
            drvCdx("aMotCanc") = strMotCancX
            drvCdx("aGteCanc") = strGteCX
            drvCdx("aHorCanc") = strHorCX
            drvCdx("aUni2") = strUniX
            drvCdx("aNot") = strNotX
            drvCdx("aLoc") = strLocX
            drvCdx("aPos") = strPosX
            drvCdx("aAbr") = strMeaX
            drvCdx("aMeo") = strMeoX
            ' aPtr takes mPtr, while aCve keeps the PdvCdx key read from the row.
            drvCdx("aPtr") = mPtr
            drvCdx("aCan") = decCanX
            drvCdx("aUni") = decUniX
            drvCdx("aExt") = decExtX
            drvCdx("aNomC") = strNomCX
            drvCdx("aDls") = ""
            drvCdx("aMod") = strModX
            drvCdx("aImp") = ""
            drvCdx("aNomImp") = ""
            drvCdx("aStaMod") = ""
            drvCdx("aReo") = strReoX
            drvCdx("aTabPre") = ""
            drvCdx("aVec") = mVecPlu
            drvCdx("aVodImp") = strVodImp
            drvCdx("aPro") = decDifMac
            drvCdx("aSku") = strCveSku
            drvCdx("aNumVen") = strNumVen
            drvCdx("aBono") = decBono
            drvCdx("aImp2") = ""
            drvCdx("aCve") = intPtrX
            drvCdx("aIva2") = decIvaX
            drvCdx("aTabIva") = strTabIva
            drvCdx.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Asignar_Grid - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub

    ''' <summary>
    ''' Total of the loaded note, extension plus tax of the rows not voided.
    ''' </summary>
    Private Sub Calcular_TotalNota()
        decTotTot = 0
        For intI = 0 To davCdx.Count - 1
            ' Voided rows are skipped. Example: rows with extension 100 and tax 16, plus a voided
            ' row of 50 and 8, give a total of 116.
            If davCdx(intI)("aVod").ToString <> "V" Then
                decTotTot = decTotTot + davCdx(intI)("aExt") + davCdx(intI)("aIva2")
            End If
        Next
        ' decTotCta starts out equal to the total of the loaded note.
        decTotCta = decTotTot
    End Sub
    '====================================================================================================
    '====================================================================================================
End Class
