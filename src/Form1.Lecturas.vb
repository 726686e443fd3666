' Loads point-of-sale data for the current account into the form's shared DataSet and DataView
' fields: consolidated items, payments, tokens, messages, account header, and product and employee
' names. Most readers follow the same pattern. They build SQL from form-level fields such as mPtr,
' mCta and mPos, fill a DataSet through an adapter, and expose the table's DefaultView in a dav
' field that later code indexes by column alias. Exhibir_CdxConsolidado composes a query, runs it
' through Exhibir_PluConsolidado, then uses Leer_NomPlu to name each row. Leer_CtaNota and
' Actualizar_StatusNota run commands on connections they neither open nor close, so the caller
' must have cnnBDCta and cnnBDTab open. Failures are written through strMsgLog and Grabar_ErrLog
' instead of being raised.
Imports System.IO.File
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one row per product for account mPtr, summing aCan and aSub over vwCdx rows whose
    ''' aVod is ".". The result goes into davCdx3, and each row then gets its display name. With
    ''' several notes the grouping also keeps aNot, and mBolNotAsig narrows it to note mNumNota.
    ''' </summary>
    Private Sub Exhibir_CdxConsolidado()
        davCdx5 = davCdx
        ' Val returns 0 for an empty or non-numeric mNot, so an unset note count takes the
        ' single-note query. For example, mNot "3" gives 3 > 1 and selects the per-note query.
        If Val(mNot) > 1 Then
            Select Case mBolNotAsig
                Case False
                    ' aNomL and aCan2 come back as '-' placeholders, so the columns exist in the
                    ' view and the loop below can overwrite them.
                    strCdx3 = "SELECT aPtr AS aPtr, aPlu AS aPlu, '-' AS aNomL, aVod AS aVod, SUM(aCan) AS aCan, " & _
                    "SUM(aSub) AS aExt, aUni AS aUni, aVecPlu as aVecPlu, aNot as aNot, " & _
                    "'-' AS aCan2 " & _
                    "FROM  vwCdx GROUP BY aPtr, aPlu, aVod, aUni, aVecPlu, aNot " & _
                    "HAVING aPtr = " & PreparaStr(mPtr) & " AND aVod = " & PreparaStr(".")
                Case True
                    strCdx3 = "SELECT aPtr AS aPtr, aPlu AS aPlu, '-' AS aNomL, aVod AS aVod, SUM(aCan) AS aCan, " & _
                    "SUM(aSub) AS aExt, aUni AS aUni, aVecPlu as aVecPlu, aNot as aNot, " & _
                    "'-' AS aCan2 " & _
                    "FROM  vwCdx GROUP BY aPtr, aPlu, aVod, aUni, aVecPlu, aNot " & _
                    "HAVING aPtr = " & PreparaStr(mPtr) & " AND aVod = " & PreparaStr(".") & _
                    " AND aNot = " & PreparaStr(mNumNota)
            End Select
        Else
            ' The single-note query has no aNot or aCan2 columns, which is why the aCan2
            ' formatting below is guarded by the same Val(mNot) > 1 test.
            strCdx3 = "SELECT aPtr AS aPtr, aPlu AS aPlu, '-' AS aNomL, aVod AS aVod, SUM(aCan) AS aCan, " & _
            "SUM(aSub) AS aExt, aUni AS aUni, aVecPlu as aVecPlu " & _
            "FROM  vwCdx GROUP BY aPtr, aPlu, aVod,  aUni, aVecPlu " & _
            "HAVING aPtr = " & PreparaStr(mPtr) & " AND aVod = " & PreparaStr(".")
        End If
        Exhibir_PluConsolidado()
        ' mdecSub is recomputed only when one specific note is selected. It totals that note's
        ' extensions; for rows with aExt 12.50 and 7.50 it becomes 20. A row whose aExt cannot be
        ' converted adds 0.
        If Val(mNot) > 1 AndAlso mBolNotAsig Then
            mdecSub = 0
            For intI = 0 To davCdx3.Count - 1
                Try
                    decSub = davCdx3(intI)("aExt")
                Catch ex As Exception
                    decSub = 0
                End Try
                mdecSub = mdecSub + decSub
            Next
        End If
        For intI = 0 To davCdx3.Count - 1
            strPluX = davCdx3(intI)("aPlu")
            Leer_NomPlu()
            ' Character 22 of the product's flag vector picks the short name aNomC instead of the
            ' long name aNomL. A product missing from davCat leaves the vector as all zeros and
            ' both names empty, so aNomL is set to "".
            If Mid(strVecPlu, 22, 1) = "1" Then
                davCdx3(intI)("aNomL") = strNomCX
            Else
                davCdx3(intI)("aNomL") = strNomLX
            End If
            If Val(mNot) > 1 Then
                Try
                    ' "##0" shows the summed quantity without decimals; for example, 2.000 becomes
                    ' "2". If formatting fails, aCan2 keeps its '-' placeholder.
                    davCdx3(intI)("aCan2") = Format(davCdx3(intI)("aCan"), "##0").ToString
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs whatever query is in strCdx3, so the caller must set it first. Clearing dasCdx3 stops
    ''' rows from an earlier call from piling up in tabCdx3. On error the failure is logged and
    ''' davCdx3 is not reassigned.
    ''' </summary>
    Private Sub Exhibir_PluConsolidado()
        Try
            dasCdx3.Clear()
            ' The connection string is set on every call because the Finally block disposes the
            ' connection at the end of each run.
            cnnBDCdx3.ConnectionString = modstrcnnBDPdv
            cnnBDCdx3.Open()
            dapCdx3.SelectCommand = New SqlCommand(strCdx3, cnnBDCdx3)
            dapCdx3.Fill(dasCdx3, "tabCdx3")
            davCdx3 = New DataView
            davCdx3 = dasCdx3.Tables("tabCdx3").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Exhibir_PluConsolidado - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapCdx3.Dispose()
            cnnBDCdx3.Close()
            cnnBDCdx3.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Searches davCat linearly for the catalog row whose aCve equals strPluX. Results go to
    ''' strNomLX, strNomCX, strVecPlu and bolExistePlu. All four are reset first, so a miss leaves
    ''' empty names, a 200-character zero vector and False. The first match wins.
    ''' </summary>
    Private Sub Leer_NomPlu()
        strNomLX = ""
        strNomCX = ""
        strVecPlu = StrDup(200, "0")
        bolExistePlu = False
        For intCat = 0 To davCat.Count - 1
            If strPluX = davCat(intCat)("aCve") Then
                Try
                    strNomLX = davCat(intCat)("aNomL").ToString.TrimEnd
                Catch ex As Exception
                    strNomLX = ""
                End Try
                Try
                    strNomCX = davCat(intCat)("aNomC").ToString.TrimEnd
                Catch ex As Exception
                    strNomCX = ""
                End Try
                Try
                    strVecPlu = davCat(intCat)("aVec").Trim
                Catch ex As Exception
                    ' Falling back to a zero-filled vector keeps position checks such as
                    ' Mid(strVecPlu, 22, 1) reading "0".
                    strVecPlu = StrDup(200, "0")
                End Try
                bolExistePlu = True
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads every payment line of account mPtr, joined to its PdvCta row for the folio text and
    ''' cashier, into davCdx2. aDls comes back as a '-' placeholder column.
    ''' </summary>
    Private Sub Leer_Pagos()
        Try
            dasCdx2.Clear()
            cnnBDCdx2.ConnectionString = modstrcnnBDPdv
            cnnBDCdx2.Open()
            ' Excludes payment codes starting with "94" or "929". For example, "9401" and "9290"
            ' are dropped and "9300" is kept.
            strFil = "NOT substring(PdvPag.PdvPag_Plu, 1, 2) = " & PreparaStr("94") & _
            " AND NOT substring(PdvPag.PdvPag_Plu, 1, 3) = " & PreparaStr("929")
            strCdx2 = "SELECT PdvPag.PdvPag_Con AS aCon, PdvPag.PdvPag_Ptr AS aPtr, " & _
            "PdvPag.PdvPag_Hor AS aHor, PdvPag.PdvPag_Fec AS aFec, " & _
            "PdvPag.PdvPag_Pos AS aPos, PdvPag.PdvPag_Cta AS aCta, " & _
            "PdvPag.PdvPag_Not AS aNot, PdvPag.PdvPag_StaEnv AS aStaEnv, " & _
            "PdvPag.PdvPag_Abr AS aAbr, PdvPag.PdvPag_Ord AS aOrd, " & _
            "PdvPag.PdvPag_Loc AS aLoc, PdvPag.PdvPag_Plu AS aPlu, " & _
            "PdvPag.PdvPag_NomL AS aNomL, PdvPag.PdvPag_NomC AS aNomC, " & _
            "PdvPag.PdvPag_Imp AS aImp, PdvPag.PdvPag_Pro AS aPro, " & _
            "PdvPag.PdvPag_Tca AS aTca, PdvCta.PdvCta_FolTxt AS aFolTxt, " & _
            "PdvPag.PdvPag_Nota AS aNota, PdvPag.PdvPag_Ext AS aExt, " & _
            "PdvCta.PdvCta_Caj AS aCaj, '-' AS aDls " & _
            "FROM   PdvPag INNER JOIN PdvCta " & _
            "ON PdvPag.PdvPag_Ptr = PdvCta.PdvCta_Con " & _
            "WHERE  PdvPag.PdvPag_Ptr = " & PreparaStr(mPtr) & " AND " & strFil
            dapCdx2.SelectCommand = New SqlCommand(strCdx2, cnnBDCdx2)
            dapCdx2.Fill(dasCdx2, "tabCdx2")
            davCdx2 = New DataView
            davCdx2 = dasCdx2.Tables("tabCdx2").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Leer_Pagos - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapCdx2.Dispose()
            cnnBDCdx2.Close()
            cnnBDCdx2.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Reads the first PdvTkn row for account mCta with status "0", using column ordinals 0, 3, 4,
    ''' 5 and 6. Only decImpTkn and bolExisteTkn are reset beforehand, so when no row matches,
    ''' intTkn, mCodBar, strTrn and intCanTkn keep earlier values; check bolExisteTkn before using
    ''' them.
    ''' </summary>
    Private Sub Leer_Token()
        Try
            decImpTkn = 0
            bolExisteTkn = False
            cnnBDTkn.ConnectionString = modstrcnnBDPdv
            cnnBDTkn.Open()
            strTkn = "SELECT * FROM PdvTkn WHERE PdvTkn_Cta = " & PreparaStr(mCta) & " AND PdvTkn_Sta = " & PreparaStr("0")
            cmdTkn = New SqlCommand(strTkn, cnnBDTkn)
            dapTkn.SelectCommand = New SqlCommand(strTkn, cnnBDTkn)
            darTkn = cmdTkn.ExecuteReader()
            If darTkn.HasRows AndAlso darTkn.Read() Then
                Try
                    intTkn = darTkn.GetInt32(0)
                Catch ex As Exception
                    intTkn = ""
                End Try

                Try
                    mCodBar = darTkn.GetString(3)
                Catch ex As Exception
                    mCodBar = ""
                End Try

                Try
                    strTrn = darTkn.GetString(4)
                Catch ex As Exception
                    strTrn = ""
                End Try

                Try
                    decImpTkn = darTkn.GetDecimal(5)
                Catch ex As Exception
                    decImpTkn = 0
                End Try

                Try
                    intCanTkn = darTkn.GetInt32(6)
                Catch ex As Exception
                    intCanTkn = 0
                End Try

                bolExisteTkn = True
            End If
        Catch ex As Exception
            strMsgLog = "ERROR Leer_Token - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            If cmdTkn IsNot Nothing Then cmdTkn.Dispose()
            dapTkn.Dispose()
            If darTkn IsNot Nothing Then darTkn.Close()
            cnnBDTkn.Close()
            cnnBDTkn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds davCdx. Each existing davCdx row goes through Asignar_davCdxT, then
    ''' Inicializar_VistaNota runs, and every davCdxT row is appended back to davCdx.
    ''' </summary>
    Private Sub Reasignacion_Vista()

        Leer_vwNot()
        For intT = 0 To davCdx.Count - 1
            Asignar_davCdxT()
        Next
        Inicializar_VistaNota()

        For intT = 0 To davCdxT.Count - 1
            Try
                Dim drvCdx As DataRowView
                ' Columns are copied by name, so davCdx's table needs every listed column. A
                ' missing or incompatible one throws; the row's error is logged and the loop
                ' continues with the next row.
                drvCdx = davCdx.AddNew
                drvCdx.BeginEdit()
                drvCdx("aCan2") = davCdxT(intT)("aCan2")
                drvCdx("aNomL") = davCdxT(intT)("aNomL")
                drvCdx("aExt2") = davCdxT(intT)("aExt2")
                drvCdx("aStaEnv") = davCdxT(intT)("aStaEnv")
                drvCdx("aHor") = davCdxT(intT)("aHor")
                drvCdx("aPlu") = davCdxT(intT)("aPlu")
                drvCdx("aVod") = davCdxT(intT)("aVod")
                drvCdx("aMotCanc") = davCdxT(intT)("aMotCanc")
                drvCdx("aGteCanc") = davCdxT(intT)("aGteCanc")
                drvCdx("aHorCanc") = davCdxT(intT)("aHorCanc")
                drvCdx("aUni2") = davCdxT(intT)("aUni2")
                drvCdx("aNot") = davCdxT(intT)("aNot")
                drvCdx("aLoc") = davCdxT(intT)("aLoc")
                drvCdx("aPos") = davCdxT(intT)("aPos")
                drvCdx("aAbr") = davCdxT(intT)("aAbr")
                drvCdx("aMeo") = davCdxT(intT)("aMeo")
                drvCdx("aPtr") = davCdxT(intT)("aPtr")
                drvCdx("aCan") = davCdxT(intT)("aCan")
                drvCdx("aUni") = davCdxT(intT)("aUni")
                drvCdx("aExt") = davCdxT(intT)("aExt")
                drvCdx("aNomC") = davCdxT(intT)("aNomC")
                drvCdx("aDls") = davCdxT(intT)("aDls")
                drvCdx("aMod") = davCdxT(intT)("aMod")
                drvCdx("aImp") = davCdxT(intT)("aImp")
                drvCdx("aNomImp") = davCdxT(intT)("aNomImp")
                drvCdx("aStaMod") = davCdxT(intT)("aStaMod")
                drvCdx("aReo") = davCdxT(intT)("aReo")
                drvCdx("aTabPre") = davCdxT(intT)("aTabPre")
                drvCdx("aVec") = davCdxT(intT)("aVec")
                drvCdx("aVodImp") = davCdxT(intT)("aVodImp")
                drvCdx("aPro") = davCdxT(intT)("aPro")
                drvCdx("aSku") = davCdxT(intT)("aSku")
                drvCdx("aNumVen") = davCdxT(intT)("aNumVen")
                drvCdx("aBono") = davCdxT(intT)("aBono")
                drvCdx("aImp2") = davCdxT(intT)("aImp2")
                drvCdx("aCve") = davCdxT(intT)("aCve")
                drvCdx("aIva2") = davCdxT(intT)("aIva2")
                drvCdx("aTabIva") = davCdxT(intT)("aTabIva")
                drvCdx.EndEdit()
            Catch ex As Exception
                strMsgLog = "ERROR Reasignacion_Vista - " & ex.Message.ToString
                Grabar_ErrLog()
            End Try
        Next
    End Sub
    ''' <summary>
    ''' When flag 78 of mVecPos is "1", every quantity of exactly 1 in davCdx is set to 0. For
    ''' example, quantities 1, 2, 1 become 0, 2, 0.
    ''' </summary>
    Private Sub Verifica_CantUno()
        If Mid(mVecPos, 78, 1) = "1" Then
            For intI = 0 To davCdx.Count - 1
                If davCdx(intI)("aCan") = 1 Then
                    davCdx(intI)("aCan") = 0
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs strTab, built by the caller, as a non-query on cnnBDTab, which must already be open. A
    ''' failure is logged and not rethrown.
    ''' </summary>
    Private Sub Actualizar_StatusNota()
        dapTab.UpdateCommand = New SqlClient.SqlCommand(strTab, cnnBDTab)
        Try
            cmdTab = New SqlClient.SqlCommand(strTab, cnnBDTab)
            cmdTab.ExecuteNonQuery()
        Catch ex As Exception
            strMsgLog = "ERROR Actualizar_StatusNota - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
        cmdTab.Dispose()
    End Sub
    ''' <summary>
    ''' Loads the open account (PdvCta_StaAbi "0") whose id is mPtr into mCta, mPer, mNot, mCli,
    ''' mNomCta, mTip, mNumNota and mImpNot. Each field that cannot be read falls back to its own
    ''' default. Only mNomCta is cleared up front, so without a matching row the other fields keep
    ''' their previous values. cnnBDCta is left open for the caller.
    ''' </summary>
    Private Sub Leer_CtaNota()
        Try
            mNomCta = ""
            strCta = "SELECT * FROM PdvCta WHERE PdvCta_Con = " & PreparaStr(mPtr) & _
            " AND PdvCta_StaAbi = " & PreparaStr("0")
            cmdCta = New SqlCommand(strCta, cnnBDCta)
            dapCta.SelectCommand = New SqlCommand(strCta, cnnBDCta)
            darCta = cmdCta.ExecuteReader()
            ' Fields are read by ordinal (4, 5, 6, 9, 20, 36, 39, 40), so the PdvCta column order
            ' must not change.
            If darCta.HasRows AndAlso darCta.Read() Then
                Try
                    mCta = darCta.GetString(4).ToString
                Catch ex As Exception
                    mCta = ""
                End Try
                Try
                    mPer = darCta.GetInt32(5).ToString
                Catch ex As Exception
                    mPer = "1"
                End Try
                Try
                    ' mNot is kept as text and defaults to "1", which Exhibir_CdxConsolidado
                    ' treats as a single note.
                    mNot = darCta.GetInt32(6).ToString
                Catch ex As Exception
                    mNot = "1"
                End Try
                Try
                    mCli = darCta.GetString(9).Trim
                    ' mTel is set only when the client field reads successfully; a null client
                    ' skips this assignment.
                    mTel = 1
                Catch ex As Exception
                    mCli = ""
                End Try
                Try
                    mNomCta = darCta.GetString(20).Trim
                Catch ex As Exception
                    mNomCta = ""
                End Try
                Try
                    mTip = darCta.GetInt32(36)
                Catch ex As Exception
                    mTip = 1
                End Try
                Try
                    ' mNumNota is the note that Exhibir_CdxConsolidado filters on when notes are
                    ' assigned.
                    mNumNota = darCta.GetString(39).Trim
                Catch ex As Exception
                    mNumNota = "1"
                End Try
                ' The account's folio, 0 until its first print.
                Try
                    mImpNot = darCta.GetInt32(40)
                Catch ex As Exception
                    mImpNot = 0
                End Try
            End If
        Catch ex As Exception
            strMsgLog = "ERROR Leer_CtaNota - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            cmdCta.Dispose()
            dapCta.Dispose()
            If darCta IsNot Nothing Then darCta.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Finds employee mEmp in davEmp and copies its long name, short name and flag vector; the
    ''' first match wins. Only mNomEmpC is cleared beforehand, so on a miss mNomEmpL and mVecEmp
    ''' keep earlier values.
    ''' </summary>
    Private Sub Leer_Emp()
        mNomEmpC = ""
        For intEmp = 0 To davEmp.Count - 1
            If mEmp = davEmp(intEmp)("aCve") Then
                Try
                    mNomEmpL = davEmp(intEmp)("aNomL").Trim
                Catch ex As Exception
                    mNomEmpL = ""
                End Try
                Try
                    mNomEmpC = davEmp(intEmp)("aNomC").Trim
                Catch ex As Exception
                    mNomEmpC = ""
                End Try
                Try
                    mVecEmp = davEmp(intEmp)("aVec")
                Catch ex As Exception
                    mVecEmp = StrDup(100, "0")
                End Try
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fills davNot from strNot on cnnBDNot; the adapter opens and closes the connection itself if
    ''' it is closed. It then totals aCan into mdecPlus. Rows whose aCan cannot be added are
    ''' skipped, so quantities 1, 2 and null give 3.
    ''' </summary>
    Private Sub Leer_Nota2()
        Try
            dasNot.Clear()
            dapNot.SelectCommand = New SqlCommand(strNot, cnnBDNot)
            dapNot.Fill(dasNot, "tabNot")
            davNot = New DataView
            davNot = dasNot.Tables("tabNot").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Leer_Nota2 - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapNot.Dispose()
        End Try
        mdecPlus = 0
        For intI = 0 To davNot.Count - 1
            Try
                mdecPlus = mdecPlus + davNot(intI)("aCan")
            Catch ex As Exception
            End Try
        Next
    End Sub
    Private Sub Leer_Mensajes()
        Try
            dasMsg.Clear()
            cnnBDMsg.ConnectionString = modstrcnnBDPdv
            cnnBDMsg.Open()
            ' Flag 1 of mVecPos selects the messages: "0" loads the shared set stored under
            ' station "00", and "1" loads those for this station mPos. Any other character leaves
            ' strMsg as it was from the previous call.
            Select Case Mid(mVecPos, 1, 1)
                Case "0"
                    strMsg = "SELECT * FROM vwMsg WHERE aPos = " & PreparaStr("00")
                Case "1"
                    strMsg = "SELECT * FROM vwMsg WHERE aPos = " & PreparaStr(mPos)
            End Select
            dapMsg.SelectCommand = New SqlCommand(strMsg, cnnBDMsg)
            dapMsg.Fill(dasMsg, "tabMsg")
            davMsg = New DataView
            davMsg = dasMsg.Tables("tabMsg").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Leer_Mensajes - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapMsg.Dispose()
            cnnBDMsg.Close()
            cnnBDMsg.Dispose()
        End Try
    End Sub
End Class
