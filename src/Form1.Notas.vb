' Prints the notes marked as pending and moves note (cardex) rows between the definitive view
' davCdx and the temporary view davCdxT, as part of Form1. Imprimir_Notas reads every row of
' vwImpTab with aSta '0'. For each one it builds a status update, calls readers for the note's
' position, branch, company and parameters, queries the note's lines and calls Cargar_Nota and
' Imprimir_Nota. The readers only fill form-level fields and views that later steps read, so
' strNot0, strNot and strCdx must be set before the readers that use them, and Leer_Pos must run
' before its flags are tested. Registrar_NuevoCardexAdi copies row intT of davCdx into davCdxT,
' and Reasignar_Cdx empties davCdx and copies every temporary row back, with the Try blocks
' logging errors through strMsgLog and Grabar_ErrLog instead of rethrowing them.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'REGRESO DE VISTA TEMPORAL A VISTA DEFINITIVA (TRANSFOMACION)
    Private Sub Reasignar_Cdx()
        ' Emptying tabCdx first keeps its columns, so the temporary rows become the only content
        ' of davCdx instead of being appended to rows still there.
        Inicializar_VistaNota()
        ' intT is not declared here, so the loop drives the same variable that
        ' Registrar_NuevoCardexAdi reads; after the loop it equals davCdxT.Count. With no
        ' temporary rows the definitive view stays empty.
        For intT = 0 To davCdxT.Count - 1
            Try
                Dim drvCdxF As DataRowView
                ' The new row joins the table at EndEdit; every column is copied as is, including
                ' aImp and aImp2, which Registrar_NuevoCardexAdi had rewritten.
                drvCdxF = davCdx.AddNew
                With drvCdxF
                    .BeginEdit()
                    .Item("aCan2") = davCdxT(intT)("aCan2")
                    .Item("aNomL") = davCdxT(intT)("aNomL")
                    .Item("aExt2") = davCdxT(intT)("aExt2")
                    .Item("aStaEnv") = davCdxT(intT)("aStaEnv")
                    .Item("aHor") = davCdxT(intT)("aHor")
                    .Item("aPlu") = davCdxT(intT)("aPlu")
                    .Item("aVod") = davCdxT(intT)("aVod")
                    .Item("aMotCanc") = davCdxT(intT)("aMotCanc")
                    .Item("aGteCanc") = davCdxT(intT)("aGteCanc")
                    .Item("aHorCanc") = davCdxT(intT)("aHorCanc")
                    .Item("aUni2") = davCdxT(intT)("aUni2")
                    .Item("aNot") = davCdxT(intT)("aNot")
                    .Item("aLoc") = davCdxT(intT)("aLoc")
                    .Item("aPos") = davCdxT(intT)("aPos")
                    .Item("aAbr") = davCdxT(intT)("aAbr")
                    .Item("aMeo") = davCdxT(intT)("aMeo")
                    .Item("aPtr") = davCdxT(intT)("aPtr")
                    .Item("aCan") = davCdxT(intT)("aCan")
                    .Item("aUni") = davCdxT(intT)("aUni")
                    .Item("aExt") = davCdxT(intT)("aExt")
                    .Item("aNomC") = davCdxT(intT)("aNomC")
                    .Item("aDls") = davCdxT(intT)("aDls")
                    .Item("aMod") = davCdxT(intT)("aMod")
                    .Item("aImp") = davCdxT(intT)("aImp")
                    .Item("aNomImp") = davCdxT(intT)("aNomImp")
                    .Item("aStaMod") = davCdxT(intT)("aStaMod")
                    .Item("aReo") = davCdxT(intT)("aReo")
                    .Item("aTabPre") = davCdxT(intT)("aTabPre")
                    .Item("aVec") = davCdxT(intT)("aVec")
                    .Item("aVodImp") = davCdxT(intT)("aVodImp")
                    .Item("aPro") = davCdxT(intT)("aPro")
                    .Item("aSku") = davCdxT(intT)("aSku")
                    .Item("aNumVen") = davCdxT(intT)("aNumVen")
                    .Item("aBono") = davCdxT(intT)("aBono")
                    .Item("aImp2") = davCdxT(intT)("aImp2")
                    .Item("aCve") = davCdxT(intT)("aCve")
                    .Item("aIva2") = davCdxT(intT)("aIva2")
                    .Item("aTabIva") = davCdxT(intT)("aTabIva")
                    .EndEdit()
                End With
            Catch ex As Exception
                ' A failed row is logged and the loop goes on with the next one, so one bad row
                ' does not stop the rest.
                strMsgLog = "ERROR Reasignar_Cdx - " & ex.Message.ToString
                Grabar_ErrLog()
            End Try
        Next
    End Sub

    'REGISTRO DE VISTA DEFINITIVA DE CARDEX (TRANSFORMACION)
    Private Sub Registrar_NuevoCardexAdi()
        Try
            Dim drvCdxT As DataRowView
            ' Copies row intT of davCdx, so the caller must set intT and strImpX beforehand; an
            ' intT outside davCdx raises an error that is only logged.
            drvCdxT = davCdxT.AddNew
            With drvCdxT
                .BeginEdit()
                .Item("aCan2") = davCdx(intT)("aCan2")
                .Item("aNomL") = davCdx(intT)("aNomL")
                .Item("aExt2") = davCdx(intT)("aExt2")
                .Item("aStaEnv") = davCdx(intT)("aStaEnv")
                .Item("aHor") = davCdx(intT)("aHor")
                .Item("aPlu") = davCdx(intT)("aPlu")
                .Item("aVod") = davCdx(intT)("aVod")
                .Item("aMotCanc") = davCdx(intT)("aMotCanc")
                .Item("aGteCanc") = davCdx(intT)("aGteCanc")
                .Item("aHorCanc") = davCdx(intT)("aHorCanc")
                .Item("aUni2") = davCdx(intT)("aUni2")
                .Item("aNot") = davCdx(intT)("aNot")
                .Item("aLoc") = davCdx(intT)("aLoc")
                .Item("aPos") = davCdx(intT)("aPos")
                .Item("aAbr") = davCdx(intT)("aAbr")
                .Item("aMeo") = davCdx(intT)("aMeo")
                .Item("aPtr") = davCdx(intT)("aPtr")
                .Item("aCan") = davCdx(intT)("aCan")
                .Item("aUni") = davCdx(intT)("aUni")
                .Item("aExt") = davCdx(intT)("aExt")
                .Item("aNomC") = davCdx(intT)("aNomC")
                .Item("aDls") = davCdx(intT)("aDls")
                .Item("aMod") = davCdx(intT)("aMod")
                ' aImp takes strImpX instead of the source value, and aImp2 is blanked below;
                ' these are the only two columns not copied verbatim.
                .Item("aImp") = strImpX
                .Item("aNomImp") = davCdx(intT)("aNomImp")
                .Item("aStaMod") = davCdx(intT)("aStaMod")
                .Item("aReo") = davCdx(intT)("aReo")
                .Item("aTabPre") = davCdx(intT)("aTabPre")
                .Item("aVec") = davCdx(intT)("aVec")
                .Item("aVodImp") = davCdx(intT)("aVodImp")
                .Item("aPro") = davCdx(intT)("aPro")
                .Item("aSku") = davCdx(intT)("aSku")
                .Item("aNumVen") = davCdx(intT)("aNumVen")
                .Item("aBono") = davCdx(intT)("aBono")
                .Item("aImp2") = ""
                .Item("aCve") = davCdx(intT)("aCve")
                .Item("aIva2") = davCdx(intT)("aIva2")
                .Item("aTabIva") = davCdx(intT)("aTabIva")
                .EndEdit()
            End With
        Catch ex As Exception
            strMsgLog = "ERROR Registrar_NuevoCardexAdi - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub

    'CARGA AL DIA DEL AREAS DE IMPRESION POR POSICION
    Private Sub Cargar_VistaPrg()
        ' DayOfWeek counts from Sunday as 0, so Monday gives 0, Friday 4, Saturday 5 and Sunday
        ' -1; aDia is compared against that number as text.
        intDia = Now.DayOfWeek - 1
        Try
            ' Values pass through PreparaStr before being joined into the SQL text; rows come
            ' sorted by aImp1, then aHor.
            strPrg = "SELECT * FROM vwPrgImp " &
                     "WHERE aPos = " & PreparaStr(mPos) & " AND " &
                     "aDia = " & PreparaStr(intDia.ToString) & " " &
                     "ORDER BY aImp1, aHor"

            'CARGA DE VISTA POR AREA
            dapPrg.SelectCommand = New SqlClient.SqlCommand(strPrg, cnnBDPrg)
            ' Fill opens cnnBDPrg itself when it is closed and closes it again afterwards, so no
            ' explicit Open is needed here.
            dasPrg = New DataSet : dapPrg.Fill(dasPrg, "tabPrg") : datPrg = dasPrg.Tables("tabPrg")
            If Not dasPrg Is Nothing Then
                davPrg = New DataView
                davPrg = dasPrg.Tables("tabPrg").DefaultView
            End If
        Catch ex As Exception
            strMsgLog = "ERROR Cargar_VistaPrg - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapPrg.Dispose() : dasPrg.Dispose()
        End Try
        ' Runs after the Try, so on an error mdavPrg receives whatever davPrg held before this
        ' call.
        mdavPrg = davPrg
    End Sub

    'OPCION DIRECTA PARA IMPRIMIR CADA NOTA (4-VIRTUAL)
    Private Sub Imprimir_Notas()
        ' Leer_Notas reads strNot0, so the query has to be set before the call.
        strNot0 = "SELECT * FROM vwImpTab WHERE aSta = " & PreparaStr("0")
        Leer_Notas() '1
        If davNot0.Count > 0 Then
            Try
                ' All four connections use the same string and stay open for the whole loop; the
                ' Finally block closes and disposes them even if a note fails.
                cnnBDTab.ConnectionString = modstrcnnBDPdv : cnnBDTab.Open()
                cnnBDCta.ConnectionString = modstrcnnBDPdv : cnnBDCta.Open()
                cnnBDNot.ConnectionString = modstrcnnBDPdv : cnnBDNot.Open()
                cnnBDCdx.ConnectionString = modstrcnnBDPdv : cnnBDCdx.Open()
                ' An exception inside the loop is caught outside it, so the notes after the
                ' failing one are not processed in this call.
                For intC0 = 0 To davNot0.Count - 1
                    'LOCALIZACION DE NOTA
                    Try : mPtr = CInt(davNot0(intC0)("aPtr")) : Catch ex As Exception : mPtr = 0 : End Try
                    ' When aPtr cannot be read as an integer, mPtr falls back to 0 and this update
                    ' text targets pointer 0.
                    strTab = "UPDATE PdvImpTab SET " &
                                "PdvImpTab_Sta = " & PreparaStr("1") & " " &
                             "WHERE PdvImpTab_Ptr = " & PreparaStr(CStr(mPtr))
                    Actualizar_StatusNota() '2
                    Leer_CtaNota() '3
                    ' Fallbacks when the column is null or unreadable: note number '1' and an
                    ' empty position.
                    Try : mNumNota = CStr(davNot0(intC0)("aNot")) : Catch ex As Exception : mNumNota = "1" : End Try
                    Try : mPos = CStr(davNot0(intC0)("aPos").Trim) : Catch ex As Exception : mPos = "" : End Try
                    Leer_DatGrl()
                    Leer_Pos()
                    Leer_Suc()
                    ' Leer_Pos has just run, so its second flag decides whether the position's
                    ' commercial name replaces mNomEmpCom; with no matching position all flags are
                    ' '0' and nothing changes.
                    If Mid(mVecPos, 2, 1) = "1" Then mNomEmpCom = strNomComPos
                    Try : mEmp = CStr(davNot0(intC0)("aEmp").Trim) : Catch ex As Exception : mEmp = "" : End Try
                    Leer_Emp()
                    mAbr = mEmp
                    mAbrNom = mNomEmpL
                    ' Joins code and name with two spaces, e.g. mEmp '12' and mNomEmpL 'X' give
                    ' '12  X'.
                    mAbrNom = mAbr & "  " & mAbrNom
                    'GENERACION DE NOTA
                    strNot = "SELECT * FROM vwCdx WHERE aPtr = " & PreparaStr(CStr(mPtr)) & " AND " &
                            "NOT aVod = " & PreparaStr("V") & " AND " &
                            "NOT SUBSTRING(aPlu, 1, 1) = " & PreparaStr("9") & " AND " &
                            "aNot = " & PreparaStr(mNumNota)
                    ' strNot selects this pointer's lines for the note number, leaving out rows
                    ' whose aVod is 'V' and rows whose aPlu starts with '9'.
                    Leer_Nota2()
                    strCdx = "SELECT * FROM vwNot WHERE aPlu = " & PreparaStr("xxxxx")
                    ' Exhibir_Nota runs the strCdx filter on aPlu over cnnBDCdx, opened above, and
                    ' rebinds davCdx to the result.
                    Exhibir_Nota()
                    'CLAVES DE PUNTERO
                    strPtrOri = CStr(mPtr)
                    'CARGA
                    If davNot0.Count > 0 Then
                        ' Parameters are reread for every note, just before Cargar_Nota and
                        ' Imprimir_Nota.
                        Leer_Prm()
                        Cargar_Nota() : Imprimir_Nota()
                    End If
                Next
            Catch ex As Exception
                strMsgLog = "ERROR Imprimir_Notas - " & ex.Message.ToString
                Grabar_ErrLog()
            Finally
                cnnBDTab.Close() : cnnBDTab.Dispose()
                cnnBDCta.Close() : cnnBDCta.Dispose()
                cnnBDNot.Close() : cnnBDNot.Dispose()
                cnnBDCdx.Close() : cnnBDCdx.Dispose()
            End Try
        End If
    End Sub

    'LEER NOTAS
    Private Sub Leer_Notas() '1
        'VACIADO DE VISTA TEMPORAL DE NOTAS PENDIENTES
        Try
            ' Clearing stops Fill from adding this read's rows to those of an earlier call; if the
            ' table already exists and Open fails, davNot0 shows it empty and Imprimir_Notas
            ' prints nothing.
            dasNot0.Clear()
            cnnBDNot0.ConnectionString = modstrcnnBDPdv
            cnnBDNot0.Open()
            dapNot0.SelectCommand = New SqlClient.SqlCommand(strNot0, cnnBDNot0)
            dapNot0.Fill(dasNot0, "tabNot0")
            davNot0 = New DataView
            davNot0 = dasNot0.Tables("tabNot0").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Leer_Notas - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapNot0.Dispose()
            cnnBDNot0.Close() : cnnBDNot0.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Fills tabCdx from strCdx on cnnBDCdx, which the caller keeps open. davCdx is its view.
    ''' </summary>
    Private Sub Exhibir_Nota()
        Try
            ' Fill adds rows to a table that already exists, so clearing first keeps the previous
            ' note's rows out of tabCdx.
            dasCdx.Clear()
            dapCdx.SelectCommand = New SqlClient.SqlCommand(strCdx, cnnBDCdx)
            dapCdx.Fill(dasCdx, "tabCdx")
            davCdx = dasCdx.Tables("tabCdx").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Exhibir_Nota - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapCdx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Empties the note view and keeps its columns, so rows can be copied back into it.
    ''' </summary>
    Private Sub Inicializar_VistaNota()
        ' Clear acts on the DataTable behind davCdx, so any other view over tabCdx also sees no
        ' rows; davCdx must already be set, as Exhibir_Nota does.
        davCdx.Table.Clear()
    End Sub

    ''' <summary>
    ''' Position mPos gives its flags, its company name and the printer of its bills. With no such
    ''' position every flag is off and the bill goes to the default printer.
    ''' </summary>
    Private Sub Leer_Pos()
        ' Defaults come before the read, so a missing position leaves 100 '0' flags and empty
        ' names rather than the previous position's values, and Mid checks on mVecPos read '0'.
        mVecPos = StrDup(100, "0")
        strNomComPos = ""
        mNomImpNot = ""
        ' mPos is passed as the value of @p0; only the first matching row is used.
        datPos = Leer_Tabla("SELECT * FROM PdvPos WHERE PdvPos_Cve = @p0", mPos)
        If datPos.Rows.Count > 0 Then
            mVecPos = datPos.Rows(0)("PdvPos_Vec").ToString
            strNomComPos = datPos.Rows(0)("PdvPos_NomCom").ToString.Trim
            mNomImpNot = datPos.Rows(0)("PdvPos_ImpNot").ToString.Trim
        End If
    End Sub

    ''' <summary>
    ''' Takes the first row of PdvSuc only; with no rows, mSuc and mNomSuc keep their earlier
    ''' values, unlike Leer_Pos, which resets its fields. datPos is reused, so the position table
    ''' read just before is replaced.
    ''' </summary>
    Private Sub Leer_Suc()
        datPos = Leer_Tabla("SELECT * FROM PdvSuc")
        If datPos.Rows.Count > 0 Then
            mSuc = datPos.Rows(0)("PdvSuc_Cve").ToString.Trim
            mNomSuc = datPos.Rows(0)("PdvSuc_Nom").ToString.Trim
        End If
    End Sub

    ''' <summary>
    ''' General parameters: flags (tip percentages at 13 to 22), exchange rate, tax rate,
    ''' consolidated printing and the tip captions.
    ''' </summary>
    Private Sub Leer_Prm()
        ' Only the first row counts; when PdvPrm is empty, every field keeps its value from the
        ' previous call. mdecTc, mPorIva and mImpCons take the column values without an explicit
        ' conversion.
        datPdv = Leer_Tabla("SELECT * FROM PdvPrm")
        If datPdv.Rows.Count > 0 Then
            With datPdv.Rows(0)
                mVecPdv = .Item("PdvPrm_Vec").ToString
                mdecTc = .Item("PdvPrm_Tc")
                mPorIva = .Item("PdvPrm_PorIva")
                mImpCons = .Item("PdvPrm_ImpCons")
                mPs1 = .Item("PdvPrm_Ps1").ToString.Trim
                mPs2 = .Item("PdvPrm_Ps2").ToString.Trim
                mPs3 = .Item("PdvPrm_Ps3").ToString.Trim
                mPs4 = .Item("PdvPrm_Ps4").ToString.Trim
                mPs5 = .Item("PdvPrm_Ps5").ToString.Trim
            End With
        End If
    End Sub

End Class
