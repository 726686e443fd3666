' Prepares and prints a table's bill, and gives the account a print folio. Imprimir_Nota drives
' everything in a fixed order. It narrows the item view davCdx, totals it, and loads payments,
' discounts, client, signature and suggested-tip views into the shared modDataView* fields. It
' stamps the account on the first print and takes a folio. It then works out the total, balance
' due and dollar figure, builds the barcode and QR data, and shows frmImp_ImpNotaDebe. Behaviour
' is switched by single characters read with Mid from mVecEmp, mVecPos and mVecPdv, where "1"
' means on and a position past the end of the string reads as off.
Imports System.Data.SqlClient
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Procedimiento Previos a la Impresión de CheckOut"

    Private Sub Imprimir_Nota()

        ' Once mImpNot holds a folio from an earlier print, flag 59 blocks printing again. Only
        ' "1" in flag 53 prints; "0" and any other value do nothing.
        If (Mid(mVecEmp, 59, 1) = "1" AndAlso mImpNot > 0) Then

            Return

        End If

        Select Case Mid(mVecEmp, 53, 1)

            Case "0"

            Case "1"

                ' Boton_Total must run first, since it sets the row filter that every later total
                ' and view reads.
                Boton_Total()

                If mCli <> "" Then

                    Leer_Cliente()

                Else

                    Inicializar_CamposCliente()

                End If

                Cursor.Current = Cursors.WaitCursor

                ' With no visible rows nothing is printed, but the cursor is still reset below.
                If davCdx.Count > 0 Then

                    modRep = 1

                    ' With several notes on the account, decTotCta is taken as the total unless
                    ' mBolStaNR is set.
                    If Val(mNot) > 1 AndAlso Not mBolStaNR Then

                        decTotTot = decTotCta

                    End If

                    mdecSub = decTotTot - mdecIva

                    decTotCta = decTotTot

                    ' The tip caption follows flag 66 here and in the signature block below, so
                    ' both use the same language.
                    If mdecPro = 0 Then

                        mTitPro = ""

                        mPropInc = ""

                    Else

                        If Mid(mVecPos, 66, 1) = "1" Then

                            mTitPro = "Tip"

                        Else

                            mTitPro = "Propina"

                        End If

                    End If

                    Calcular_Plus()
                    Leer_PropSugerida()

                    Leer_Pagos()

                    Verificar_Dls()

                    Asignar_Prop_a_Tc()

                    modDataView2 = davCdx2

                    Leer_Mensajes()

                    modDataViewMsg = davMsg

                    modDataViewProSug = davProSug

                    ' strDsc must be built before Exhibir_NotaDsc, which runs whatever strDsc
                    ' holds.
                    strDsc = "SELECT * FROM vwPag WHERE SUBSTRING(aPlu,1,2) = " & PreparaStr("94") & " AND aPtr = " & PreparaStr(mPtr) & " AND aNota = " & PreparaStr(mNumNota)

                    Exhibir_NotaDsc()

                    ' With flag 38, the discount rows show decTotDscCalc, the subtotal's share
                    ' worked out in Boton_Total, instead of the stored amount.
                    If Mid(mVecPdv, 38, 1) = "1" Then

                        Asignar_DscSinIva()

                    End If

                    modDataViewDsc = davDsc

                    If davCli.Count = 0 Then

                        Cargar_DatosCliente()

                    End If

                    modDataViewCli = davCli

                    Leer_Firma()

                    ' Flag 9 forces the signature block even when mFir was not already 1.
                    If Mid(mVecPos, 9, 1) = "1" Then

                        mFir = 1

                    End If

                    ' Six lines are appended to davFir in order: tip, blank, total, blank,
                    ' signature, blank. They come in English when flag 66 is "1" and in Spanish
                    ' otherwise.
                    If mFir = 1 Then
                        Select Case Mid(mVecPos, 66, 1)

                            Case "1"

                                For intC = 1 To 6

                                    Select Case intC

                                        Case 1

                                            strDesFir = Space(35) & "Tip      _______________"

                                        Case 2

                                            strDesFir = ""

                                        Case 3

                                            strDesFir = Space(35) & "TOTAL   _______________"

                                        Case 4

                                            strDesFir = ""

                                        Case 5

                                            strDesFir = "Sign  __________________________________"

                                        Case 6

                                            strDesFir = ""

                                    End Select

                                    Asignar_GridFirma()

                                Next intC

                            Case Else

                                For intC = 1 To 6

                                    Select Case intC

                                        Case 1

                                            strDesFir = Space(35) & "Propina  _______________"

                                        Case 2

                                            strDesFir = ""

                                        Case 3

                                            strDesFir = Space(35) & "TOTAL   _______________"

                                        Case 4

                                            strDesFir = ""

                                        Case 5

                                            strDesFir = "Firma  __________________________________"

                                        Case 6

                                            strDesFir = ""

                                    End Select

                                    Asignar_GridFirma()

                                Next intC

                        End Select

                        ' Resetting mFir means the next bill gets a signature block only if
                        ' something sets it again.
                        mFir = 0

                    End If

                    modDataViewFir = davFir

                    ' Only the first print (no folio yet) stamps PdvCta with the print time and
                    ' decTot, the subtotal plus tax from Calcular_Plus.
                    If mImpNot = 0 Then

                        Asignar_decTot()

                        strCta = "UPDATE PdvCta SET PdvCta_FecImp = " & PreparaStr(Format(Now, "yyyyMMdd HH:mm:ss").ToString) & " ,PdvCta_Sub = " & PreparaStr(decTot) & " WHERE PdvCta_Con = " & PreparaStr(mPtr)

                        dapCta.UpdateCommand = New SqlCommand(strCta, cnnBDCta)

                        strDatos = strCta

                        Actualiza_datosCta2()

                    End If

                    ' Genera_Folio runs strFol. The returned folio goes into mImpNot, which is
                    ' what the flag 59 check at the top tests.
                    strFol = "EXEC dbo.sp_ImpNot " & PreparaStr(mPtr)

                    Genera_Folio()

                    mImpNot = intFolio

                    Asignar_modDataView()

                    Calcular_DscProp()

                    strPro = "SELECT * FROM vwPag WHERE aCta = " & PreparaStr("aaa")

                    Exhibir_Propina()

                    Asigna_propina()

                    modDataViewPro = davPro

                    Verificar_Iva()

                    ' Example: subtotal 100, tax 16, discount 11.6, tip 10. decPorDsc = 11.6/116 =
                    ' 0.1, so decTotDscCalc = 10. The total is 116 with flag 38 and 114.4 without
                    ' it.
                    If Mid(mVecPdv, 38, 1) = "1" Then

                        mdecTot = mdecSub + mdecIva - decTotDscCalc + mdecPro

                    Else

                        mdecTot = mdecSub + mdecIva - decTotDsc + mdecPro

                    End If

                    Calcular_Pagos()

                    ' The balance due is the total less decPag, which Calcular_Pagos has just set.
                    mdecTotDeb = mdecTot - decPag

                    ' The suggestions are figured once the balance due (flag 35) is known.
                    If Mid(mVecPos, 7, 1) = "1" Then

                        Asignar_PropinaSugerida()

                    End If

                    decTotTot = mdecTot

                    Convertir_ImporteAtexto()

                    Try

                        ' Example: balance 1,000 at rate 20 gives 50.00. If the division fails,
                        ' mDecDlls is 0.
                        mDecDlls = mdecTotDeb / mdecTc

                        mDecDlls = Math.Round(mDecDlls, 2)

                    Catch ex As Exception

                        mDecDlls = 0

                    End Try

                    ' Flag 22 adds the token line, and flag 23 adds a QR image of mCodBar as well.
                    ' Leer_CodBar runs on every branch.
                    If Mid(mVecPos, 22, 1) = "1" Then

                        Token_Cash()

                        Try

                            ' A null mCodBar throws, and the catch blanks both token lines.
                            ' Example: "123" is padded to "   123".
                            mTknCash = "TOKEN  " & mCodBar.PadLeft(6, " "c)

                            mLeyTkn = "Descarga TokenCash, Android / IOS"

                        Catch ex As Exception

                            mTknCash = ""

                            mLeyTkn = ""

                        End Try

                        If Mid(mVecPos, 23, 1) = "1" Then

                            Leer_CodBar()

                            Crear_QrImage(mCodBar)

                            Cargar_Imagen()

                        Else

                            Leer_CodBar()

                        End If

                    Else

                        mTknCash = ""

                        mLeyTkn = ""

                        Leer_CodBar()

                    End If

                    modDataViewCodbar = davCodBar

                    Cargar_Iva()

                    If mPro = "" Then

                        mMsgPro = ""

                    Else

                        mMsgPro = "  ASIGNADO A: " & mPro & " " & mNomProL

                    End If

                    If Mid(mVecPos, 76, 1) = "1" Then

                        Eliminar_Plu887()

                    End If

                    Verifica_CantUno()

                    bolDupDeb = False
                    ' Flag 79 shows the bill form a second time as a copy.
                    If Mid(mVecPos, 79, 1) = "1" Then

                        bolDupDeb = True

                    End If

                    Verificar_PlusEnCombo()

                    ' mCodBarW is cleared on every print, so with flag 86 off Crear_QrImageW gets
                    ' an empty string.
                    mCodBarW = ""

                    If Mid(mVecPos, 86, 1) = "1" Then

                        Try

                            ' Layout: mPtr zero-padded to 6 digits, then the date as yyyyMMdd,
                            ' then strTot zero-padded to 12. Example: 42 and "116.00" give
                            ' "000042", the date, and "000000116.00". A longer value makes
                            ' StrDup's count negative; it throws, and the code is left empty.
                            mCodBarW = StrDup(6 - Len(mPtr.ToString.Trim()), "0") & mPtr.ToString.Trim() & Format(Now, "yyyyMMdd").ToString & StrDup(12 - Len(strTot), "0") & strTot

                        Catch ex As Exception

                            mCodBarW = ""

                        End Try

                    End If

                    Crear_QrImageW(mCodBarW)

                    Carga_CodBarW()
                    ' ShowDialog blocks until the bill form closes, and the form is disposed
                    ' straight after.
                    Dim frmNota As New frmImp_ImpNotaDebe
                    frmNota.ShowDialog()
                    frmNota.Dispose()
                    If bolDupDeb Then

                        Dim frmCopia As New frmImp_ImpNotaDebe
                        frmCopia.ShowDialog()
                        frmCopia.Dispose()

                    End If

                    ' Clearing the filter puts back every row that Filtrar_PorNota hid.
                    davCdx.RowFilter = ""

                End If

                Cursor.Current = Cursors.Default

        End Select

    End Sub

    ''' <summary>
    ''' With flag 85, rows whose aNomL starts with three spaces get a zero quantity and a blank
    ''' aCan2 in the data itself. mdecPlus then sums aCan over the visible rows. Example: quantities
    ''' 2, 1 and 3, where the 3 has the leading spaces, give mdecPlus = 3.
    ''' </summary>
    Private Sub Verificar_PlusEnCombo()

        If Mid(mVecPos, 85, 1) = "1" Then

            mdecPlus = 0

            For intI = 0 To davCdx.Count - 1

                If Mid(davCdx.Item(intI).Item("aNomL"), 1, 3) = "   " Then

                    davCdx.Item(intI).Item("aCan2") = ""

                    davCdx.Item(intI).Item("aCan") = 0

                End If

                mdecPlus = mdecPlus + davCdx.Item(intI).Item("aCan")

            Next

        End If

    End Sub

    ''' <summary>
    ''' Narrows davCdx to the note, then spreads the note's discount over it: decPorDsc is the
    ''' discount over subtotal plus tax, decTotDscCalc the subtotal's share of it (flag 38).
    ''' </summary>
    Private Sub Boton_Total()

        ' Calcular_Plus sums only the rows the filter leaves visible, so the filter comes first.
        Filtrar_PorNota()

        Calcular_DscProp()

        Calcular_Plus()

        Try

            ' Zero subtotal plus tax makes the decimal division throw, and the discount share
            ' becomes 0.
            decPorDsc = decTotDsc / (mdecSub + mdecIva)

        Catch ex As Exception

            decPorDsc = 0

        End Try

        decTotDscCalc = Math.Round(mdecSub * decPorDsc, 2)

    End Sub

    Private Sub Leer_PropSugerida()

        Try

            ' Clearing the dataset keeps repeated prints from adding rows to tabProSug again.
            dasProSug.Clear()

            cnnBDProSug.ConnectionString = modstrcnnBDPdv

            cnnBDProSug.Open()

            strProSug = "SELECT * FROM vwProSug WHERE aDes = " & PreparaStr("xxx")

            dapProSug.SelectCommand = New SqlCommand(strProSug, cnnBDProSug)

            dapProSug.Fill(dasProSug, "tabProSug")

            davProSug = New DataView

            davProSug = dasProSug.Tables("tabProSug").DefaultView

        Catch ex As Exception

            strMsgLog = "ERROR Leer_PropSugerida - " & ex.Message.ToString

            Grabar_ErrLog()

        Finally

            dapProSug.Dispose()

            cnnBDProSug.Close()

            cnnBDProSug.Dispose()

        End Try


    End Sub

    ''' <summary>
    ''' Five two-digit percentages sit at mVecPdv positions 13-14, 15-16, 17-18, 19-20 and 21-22. A
    ''' part that cannot convert to a number counts as 0.
    ''' </summary>
    Private Sub Asignar_PropinaSugerida()

        Try

            intPs1 = Mid(mVecPdv, 13, 2)

        Catch ex As Exception

            intPs1 = 0

        End Try

        Try

            intPs2 = Mid(mVecPdv, 15, 2)

        Catch ex As Exception

            intPs2 = 0

        End Try

        Try

            intPs3 = Mid(mVecPdv, 17, 2)

        Catch ex As Exception

            intPs3 = 0

        End Try

        Try

            intPs4 = Mid(mVecPdv, 19, 2)

        Catch ex As Exception

            intPs4 = 0

        End Try

        Try

            intPs5 = Mid(mVecPdv, 21, 2)

        Catch ex As Exception

            intPs5 = 0

        End Try

        ' Flag 35 bases the suggestions on the balance due; otherwise they use the subtotal.
        If Mid(mVecPos, 35, 1) = "1" Then

            decTem = mdecTotDeb

        Else

            decTem = mdecSub

        End If

        For intI = 1 To 5

            Select Case intI

                Case 1

                    ' Example: "15" on a base of 200 gives 30, which shows as "30.00" with the
                    ' caption "15%  " followed by mPs1.
                    decProSug = intPs1 / 100 * CDbl(decTem)

                    strDes = Mid(mVecPdv, 13, 2) & "%  " & mPs1

                    strTot = Format(decProSug, "##0.00").ToString

                Case 2

                    decProSug = intPs2 / 100 * CDbl(decTem)

                    strDes = Mid(mVecPdv, 15, 2) & "%  " & mPs2

                    strTot = Format(decProSug, "##0.00").ToString

                Case 3

                    decProSug = intPs3 / 100 * CDbl(decTem)

                    strDes = Mid(mVecPdv, 17, 2) & "%  " & mPs3

                    strTot = Format(decProSug, "##0.00").ToString

                Case 4

                    decProSug = intPs4 / 100 * CDbl(decTem)

                    strDes = Mid(mVecPdv, 19, 2) & "%  " & mPs4

                    strTot = Format(decProSug, "##0.00").ToString

                Case 5

                    decProSug = intPs5 / 100 * CDbl(decTem)

                    strDes = Mid(mVecPdv, 21, 2) & "%  " & mPs5

                    strTot = Format(decProSug, "##0.00").ToString

            End Select

            ' Only positive amounts are added to the suggestion view, so a zero percentage adds no
            ' line.
            If decProSug > 0 Then

                Asignar_PropSug()

            End If

        Next intI

    End Sub

    ''' <summary>
    ''' Void rows ("V") are always hidden. Flag 10 decides whether rows with aMod = "1" stay
    ''' visible.
    ''' </summary>
    Private Sub Filtrar_PorNota()

        Reasignacion_Vista()

        ' The view is narrowed to note mNumNota only when the account has several notes and
        ' mBolStaNR is off.
        If Val(mNot) > 1 Then

            If Not mBolStaNR Then

                If Mid(mVecPos, 10, 1) = "1" Then

                    davCdx.RowFilter = "NOT aVod = " & PreparaStr("V") & " AND aNot = " & PreparaStr(mNumNota)

                Else

                    davCdx.RowFilter = "NOT aMod = " & PreparaStr("1") & " AND NOT aVod = " & PreparaStr("V") & " AND aNot = " & PreparaStr(mNumNota)

                End If

            Else

                If Mid(mVecPos, 10, 1) = "1" Then

                    davCdx.RowFilter = "NOT aVod = " & PreparaStr("V")

                Else

                    davCdx.RowFilter = "NOT aMod = " & PreparaStr("1") & " AND NOT aVod = " & PreparaStr("V")

                End If

            End If

        Else

            If Mid(mVecPos, 10, 1) = "1" Then

                davCdx.RowFilter = "NOT aVod = " & PreparaStr("V")

            Else

                davCdx.RowFilter = "NOT aMod = " & PreparaStr("1") & " AND NOT aVod = " & PreparaStr("V")

            End If

        End If

    End Sub

    Private Sub Asignar_Prop_a_Tc()

        For intD1 = 0 To davCdx2.Count - 1

            ' For rows whose PLU starts with "92", aPro is copied into aDls in current-culture
            ' number format, e.g. 1234.5 becomes "1,234.50". A value that fails to convert leaves
            ' aDls as it was.
            If Mid(davCdx2.Item(intD1).Item("aPlu"), 1, 2) = "92" Then

                Try

                    davCdx2.Item(intD1).Item("aDls") = Format(CDec(davCdx2.Item(intD1).Item("aPro")), "#,##0.00").ToString

                Catch ex As Exception

                End Try

            End If

        Next intD1

    End Sub

    ''' <summary>
    ''' The rows fetched are whatever strDsc selects, so the caller sets strDsc before calling.
    ''' </summary>
    Private Sub Exhibir_NotaDsc()

        Try

            dasDsc.Clear()

            cnnBDDsc.ConnectionString = modstrcnnBDPdv

            cnnBDDsc.Open()

            dapDsc.SelectCommand = New SqlCommand(strDsc, cnnBDDsc)

            dapDsc.Fill(dasDsc, "tabDsc")

            davDsc = New DataView

            davDsc = dasDsc.Tables("tabDsc").DefaultView

        Catch ex As Exception

            strMsgLog = "ERROR Exhibir_NotaDsc - " & ex.Message.ToString

            Grabar_ErrLog()

        Finally

            dapDsc.Dispose()

            cnnBDDsc.Close()

            cnnBDDsc.Dispose()

        End Try

    End Sub

    Private Sub Asignar_DscSinIva()

        For intI = 0 To davDsc.Count - 1

            Try

                ' A missing or null PLU becomes empty, and that row is skipped.
                strPluX = davDsc.Item(intI).Item("aPlu")

            Catch ex As Exception

                strPluX = ""

            End Try

            If strPluX <> "" Then

                If Mid(strPluX, 1, 2) = "94" Then

                    ' Example: decTotDscCalc 10 gives aImp 10 and aExt -10.
                    davDsc.Item(intI).Item("aImp") = decTotDscCalc

                    davDsc.Item(intI).Item("aExt") = -1 * decTotDscCalc

                End If

            End If

        Next intI

    End Sub

    Private Sub Leer_Firma()

        Try

            dasFir.Clear()

            cnnBDFir.ConnectionString = modstrcnnBDPdv

            cnnBDFir.Open()

            strFir = "SELECT * FROM vwFirma WHERE aDes = " & PreparaStr("xxx")

            dapFir.SelectCommand = New SqlCommand(strFir, cnnBDFir)

            dapFir.Fill(dasFir, "tabFir")

            davFir = New DataView

            davFir = dasFir.Tables("tabFir").DefaultView

        Catch ex As Exception

            strMsgLog = "ERROR Leer_Firma - " & ex.Message.ToString

            Grabar_ErrLog()

        Finally

            dapFir.Dispose()

            cnnBDFir.Close()

            cnnBDFir.Dispose()

        End Try


    End Sub

    ''' <summary>
    ''' Appends one line of strDesFir to davFir. Leer_Firma must have filled davFir first so the
    ''' aDes column exists; a failure is logged and the line is lost.
    ''' </summary>
    Private Sub Asignar_GridFirma()

        Try

            Dim drvFir As DataRowView

            drvFir = davFir.AddNew

            drvFir.BeginEdit()

            drvFir.Item("aDes") = strDesFir

            drvFir.EndEdit()

        Catch ex As Exception

            strMsgLog = "ERROR Asignar_GridFirma - " & ex.Message.ToString

            Grabar_ErrLog()

        End Try

    End Sub

    Private Sub Asignar_decTot()


    End Sub

    ''' <summary>
    ''' Runs whatever strCta the caller has built, through Actualiza_datosCta. The first-print stamp
    ''' in Imprimir_Nota uses Actualiza_datosCta2 instead.
    ''' </summary>
    Private Sub Actualizar_Cuenta()

        dapCta.UpdateCommand = New SqlCommand(strCta, cnnBDCta)

        strDatos = strCta

        Actualiza_datosCta()

    End Sub

    Private Sub Calcular_Plus()

        ' The totals are reset only when rows are visible, so an empty view leaves the earlier
        ' totals as they were.
        If davCdx.Count > 0 Then

            mdecPlus = 0

            mdecSub = 0

            mdecIva = 0

        End If

        For intI = 0 To davCdx.Count - 1

            Try

                strVodX = davCdx.Item(intI).Item("aVod")

            Catch ex As Exception

                strVodX = "."

            End Try

            If strVodX <> "V" Then

                Try

                    decCan = davCdx.Item(intI).Item("aCan")

                Catch ex As Exception

                    decCan = 1

                End Try

                Try

                    strPluS = davCdx.Item(intI).Item("aPlu")

                Catch ex As Exception

                    strPluS = ""

                End Try

                Try

                    decIvaX = davCdx.Item(intI).Item("aIva2")

                Catch ex As Exception

                    decIvaX = 0

                End Try

                Try

                    decExtS = davCdx.Item(intI).Item("aExt")

                Catch ex As Exception

                    decExtS = 0

                End Try

                ' Rows with a zero extension add nothing to the count, subtotal or tax.
                If decExtS <> 0 Then

                    mdecPlus = mdecPlus + decCan

                    mdecSub = mdecSub + decExtS

                    mdecIva = mdecIva + decIvaX

                End If

                Try

                    ' The first digit of the PLU picks the decTotSup slot, and an empty or
                    ' non-numeric PLU falls into slot 8. The slots add onto whatever they already
                    ' hold.
                    intS = Mid(strPluS, 1, 1)

                Catch ex As Exception

                    intS = 8

                End Try

                decTotSup(intS) = decTotSup(intS) + decExtS

            End If

        Next intI

        ' Example: extensions 50 and 30 with tax 8 and 4.8 give mdecSub 80, mdecIva 12.8 and
        ' decTot 92.8.
        decTot = mdecSub + mdecIva

    End Sub

    Private Sub Asignar_modDataView()

        ' With mImpCons = 1 the bill prints the consolidated view davCdx3; otherwise it prints the
        ' filtered davCdx.
        If mImpCons = 1 Then

            Exhibir_CdxConsolidado()

            Asignar_CeroEnKiloCons()

            modDataView = davCdx3

        Else

            Asignar_CeroEnKilo()

            modDataView = davCdx

        End If

    End Sub

    ''' <summary>
    ''' Client mCli gives the client fields and davCli. An unknown client leaves them empty.
    ''' </summary>
    Private Sub Leer_Cliente()
        ' The key is passed as a parameter, and only the first matching row fills the fields.
        davCli = Leer_Tabla("SELECT * FROM vwCli WHERE aCve = @p0", mCli).DefaultView
        If davCli.Count = 0 Then
            Inicializar_CamposCliente()
        Else
            strNomCli = davCli(0)("aNom").ToString.Trim
            strDomCli = davCli(0)("aDom").ToString.Trim
            strColCli = davCli(0)("aCol").ToString.Trim
            strCiuCli = davCli(0)("aCiu").ToString.Trim
            strCpCli = davCli(0)("aCp").ToString.Trim
        End If
    End Sub

    ''' <summary>
    ''' Clears the client fields and leaves davCli empty with its columns.
    ''' </summary>
    Private Sub Inicializar_CamposCliente()
        strNomCli = "" : strDomCli = "" : strColCli = "" : strCiuCli = "" : strCpCli = ""
        davCli = Leer_Tabla("SELECT * FROM vwCli WHERE aCve = @p0", "").DefaultView
    End Sub

    ''' <summary>
    ''' The bill's client block gets one row even without a client.
    ''' </summary>
    Private Sub Cargar_DatosCliente()
        Try
            ' Imprimir_Nota calls this only when davCli is empty, so the bill gets exactly one
            ' client row carrying mCli and the current fields.
            Dim drvCli As DataRowView = davCli.AddNew
            drvCli.BeginEdit()
            drvCli("aCve") = mCli
            drvCli("aNom") = strNomCli
            drvCli("aDom") = strDomCli
            drvCli("aCol") = strColCli
            drvCli("aCiu") = strCiuCli
            drvCli("aCp") = strCpCli
            drvCli.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Cargar_DatosCliente - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub

    ''' <summary>
    ''' Dollar payments (PLU 91102) show their amount in dollars, aImp / aTca, as Leer_NotaPagos
    ''' does. A zero or missing rate leaves it blank.
    ''' </summary>
    Private Sub Verificar_Dls()
        For intD1 = 0 To davCdx2.Count - 1
            If davCdx2(intD1)("aPlu").ToString = "91102" Then
                Try
                    decDlsX = CDec(davCdx2(intD1)("aImp")) / CDec(davCdx2(intD1)("aTca"))
                Catch ex As Exception
                    decDlsX = 0
                End Try
                ' Example: 500 at rate 20 shows "25.00". A zero or negative result shows blank.
                davCdx2(intD1)("aDls") = If(decDlsX > 0, Format(decDlsX, "##0.00"), "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs strFol, which gives the account its folio; intFolio is the folio returned.
    ''' </summary>
    Private Sub Genera_Folio()
        Try
            cnnBDFol.ConnectionString = modstrcnnBDPdv
            cnnBDFol.Open()
            cmdFol = New SqlCommand(strFol, cnnBDFol)
            ' If the call fails, the error is logged and intFolio keeps whatever it held before.
            intFolio = CInt(cmdFol.ExecuteScalar())
        Catch ex As Exception
            strMsgLog = "ERROR Genera_Folio - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            cnnBDFol.Close()
            cnnBDFol.Dispose()
        End Try
    End Sub

#End Region

End Class
