' Turns a sale note into ticket totals. It sums discounts, tips and payments from vwPag, spreads
' the proportional discount over each line's IVA, writes or updates the PdvTkn token row, and
' prepares the QR images and the IVA and tip rows shown on the ticket. The methods pass data
' through shared form fields, not parameters: mPtr and mNumNota select the note, Calcular_DscProp
' sets mdecPro before Asigna_propina reads it, and Carga_VistaIva builds davIva2 before
' Asignar_GridIva appends to it. Each method opens and closes its form-level connection, except
' Actualiza_datosCta2 and Actualiza_datosTkn, which use a connection their caller has already
' opened. Failures are logged through strMsgLog and Grabar_ErrLog, or turned into zero sums.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Windows.Forms

Imports System.IO

Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.QrCode
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both sums are read from vwPag for the note. decTotDsc takes the discount rows and mdecPro
    ''' takes the tips, and each falls back to 0 when its query fails or returns NULL.
    ''' </summary>
    Private Sub Calcular_DscProp()
        ' Calcula el Descuento Proporcional y la Propina del Ticket
        cnnBDSum.ConnectionString = modstrcnnBDPdv
        cnnBDSum.Open()
        Try
            Dim objSumDsc As Object
            Dim objSumPro As Object
            ' mPtr is saved in strPtrA and replaced by strPtrOri so both queries use the original
            ' value. It is restored only when the Try block reaches its end.
            strPtrA = mPtr
            mPtr = strPtrOri
            ' With mPtr "01" and mNumNota "123", only rows of that note whose aPlu starts with
            ' "94" are summed, for example "9401".
            strSum = "SELECT SUM(aImp) FROM vwPag WHERE SUBSTRING(aPlu,1,2) = " _
            & PreparaStr("94") _
            & " AND aPtr = " & PreparaStr(mPtr) _
            & " AND aNota = " & PreparaStr(mNumNota)
            cmdSum = New SqlCommand(strSum, cnnBDSum)
            Try
                objSumDsc = cmdSum.ExecuteScalar()
                ' SUM over no matching rows returns DBNull, not 0, so it is mapped to 0 here.
                If IsDBNull(objSumDsc) Then
                    decTotDsc = 0
                Else
                    decTotDsc = CDec(objSumDsc)
                End If
            Catch ex As Exception
                decTotDsc = 0
            End Try

            ' No aPlu filter is applied here, so every row of the note adds its aPro.
            strSum = "SELECT SUM(aPro) FROM vwPag WHERE aPtr = " _
            & PreparaStr(mPtr) _
            & " AND aNota = " & PreparaStr(mNumNota)
            cmdSum = New SqlCommand(strSum, cnnBDSum)
            Try
                objSumPro = cmdSum.ExecuteScalar()
                If IsDBNull(objSumPro) Then
                    mdecPro = 0
                Else
                    mdecPro = CDec(objSumPro)
                End If
            Catch ex As Exception
                mdecPro = 0
            End Try
            mPtr = strPtrA
        Catch ex As Exception
        Finally
            cnnBDSum.Close()
            cnnBDSum.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the rows of the strPro query into dasPro.tabPro and points davPro at them. On failure
    ''' the error is logged and davPro keeps whatever it held before.
    ''' </summary>
    Private Sub Exhibir_Propina()
        Try
            ' The DataSet is cleared so that a second call does not append its rows to those of
            ' the first.
            dasPro.Clear()
            cnnBDPro.ConnectionString = modstrcnnBDPdv
            cnnBDPro.Open()
            dapPro.SelectCommand = New SqlCommand(strPro, cnnBDPro)

            dapPro.Fill(dasPro, "tabPro")
            davPro = New DataView
            davPro = dasPro.Tables("tabPro").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Exhibir_Propina - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapPro.Dispose()
            cnnBDPro.Close()
            cnnBDPro.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Appends a tip row to davPro only when mdecPro is positive. davPro must already have been
    ''' built by Exhibir_Propina.
    ''' </summary>
    Private Sub Asigna_propina()
        If mdecPro > 0 Then
            Dim dr2 As DataRowView
            Try
                dr2 = davPro.AddNew
                dr2.BeginEdit()
                ' Position 66 of mVecPos chooses the English label "Tip" over "Propina".
                ' Cargar_Iva uses the same flag to choose "TAX" over "IVA".
                If Mid(mVecPos, 66, 1) = "1" Then
                    dr2("aNomL") = "Tip"
                Else
                    dr2("aNomL") = "Propina"
                End If
                dr2("aPro") = mdecPro
                dr2.EndEdit()
            Catch ex As Exception
                strMsgLog = "ERROR Asignar_propina - " & ex.Message.ToString
                Grabar_ErrLog()
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' mdecIva is reset and recomputed only when the flag is on. Otherwise it keeps its previous
    ''' value.
    ''' </summary>
    Private Sub Verificar_Iva()
        ' El IVA solo se aplica si las mercaderias son gravables. PosVec(38) = 1; 
        ' En caso contrario el IVA llega en ceros.
        If Mid(mVecPdv, 38, 1) = "1" Then
            mdecIva = 0
            For intI = 0 To davCdx.Count - 1
                Try
                    ' A line whose aIva2 cannot be converted adds 0.
                    decIvaCalc = CDec(davCdx(intI)("aIva2"))
                Catch ex As Exception
                    decIvaCalc = 0
                End Try
                ' Si el Total se esta mostrando con descuento proporcional
                ' se debe de aplicar el descuento proporcional.
                If decPorDsc > 0 Then ' Solo hay descuento si el valor es positivo.
                    ' With aIva2 = 16 and decPorDsc = 0.10 the result is 16 × 0.90 = 14.4. The
                    ' else branch with decPorDsc = -0.10 also gives 16 × 0.90 = 14.4. When
                    ' decPorDsc is 0, the value is unchanged.
                    decIvaCalc = decIvaCalc * (1 - decPorDsc)
                Else
                    decIvaCalc = decIvaCalc * (1 + decPorDsc)
                End If
                ' Math.Round without a mode rounds to even, so 1.23455 becomes 1.2346 and 1.23445
                ' becomes 1.2344.
                decIvaCalc = Round(decIvaCalc, 4)
                mdecIva = mdecIva + decIvaCalc
            Next
        End If
    End Sub

    ''' <summary>
    ''' decPag becomes the sum of the note's non-"94" rows of vwPag, which is the complement of the
    ''' discount sum in Calcular_DscProp. It is 0 when nothing matches or the query fails.
    ''' </summary>
    Private Sub Calcular_Pagos()
        ' Se calculan los pagos que se efectuaron en la compra.
        Try
            cnnBDSum.ConnectionString = modstrcnnBDPdv
            cnnBDSum.Open()
            strSum = "SELECT SUM(aImp) FROM vwPag WHERE NOT SUBSTRING(aPlu,1,2) = " _
            & PreparaStr("94") _
            & " AND aPtr = " & PreparaStr(mPtr) _
            & " AND aNota = " & PreparaStr(mNumNota)
            cmdSum = New SqlCommand(strSum, cnnBDSum)
            Try
                Dim objSumPag As Object
                objSumPag = cmdSum.ExecuteScalar()
                If IsDBNull(objSumPag) Then
                    decPag = 0
                    ' Exit Sub inside Try still runs the Finally block, so the connection is
                    ' closed.
                    Exit Sub
                Else
                    decPag = CDec(objSumPag)
                End If
            Catch ex As Exception
                decPag = 0
            End Try
        Catch ex As Exception
        Finally
            cnnBDSum.Close()
            cnnBDSum.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' decTotTot is passed as a Double with currency "P". Clase_StrImporte is reset before the call
    ''' and read back afterwards, then " M.N.)" is appended to give modImpTxt.
    ''' </summary>
    Private Sub Convertir_ImporteAtexto()
        claImpTxt.Clase_DblImporte = Convert.ToDouble(decTotTot)
        claImpTxt.Clase_StrImporte = ""
        claImpTxt.Clase_StrMoneda = "P"
        claImpTxt.Clase_ConvierteImporteAtexto()
        modImpTxt = claImpTxt.Clase_StrImporte
        modImpTxt = modImpTxt & " M.N.)"
    End Sub


    ''' <summary>
    ''' Uses bolExisteTkn, decImpTkn, intCanTkn and intTkn after Leer_Token runs. It either updates
    ''' the existing token's amount and counter or inserts a new row with a counter of 1.
    ''' </summary>
    Private Sub Token_Cash()

        Leer_Token() ' Verifica si existe token

        ' Este procedimiento actualiza o crea un token nuevo
        Try
            cnnBDTkn.ConnectionString = modstrcnnBDPdv
            cnnBDTkn.Open()

            If bolExisteTkn Then
                ' Verificar si el total del Ticket es diferente del total del Token
                If decTotTot = decImpTkn Then
                    ' No se hace nada
                Else
                    ' Si, entonces actualizar el token con el nuevo total
                    intCanTkn = intCanTkn + 1
                    ' The counter is incremented only when the ticket total differs from the
                    ' token's stored amount. A ticket printed again with the same total leaves the
                    ' row untouched.
                    strTkn = "UPDATE PdvTkn SET PdvTkn_ImpGen = " _
                    & PreparaStr(decTotTot) _
                    & " ,PdvTkn_Can = " & PreparaStr(intCanTkn) _
                    & " WHERE PdvTkn_Con = " & PreparaStr(intTkn)
                    ' The statement itself runs through strDatos in Actualiza_datosTkn, which
                    ' needs cnnBDTkn open, so it must be called before the Finally block closes
                    ' it.
                    dapTkn.UpdateCommand = New SqlCommand(strTkn, cnnBDTkn)
                    strDatos = strTkn
                    Actualiza_datosTkn()
                End If

            Else
                mCodBar = "123456"
                strTrn = ""
                ' This produces a value such as "20240131 14:05:09", which is year, month and day
                ' followed by a 24-hour time.
                strFechaG = Format(Now(), "yyyyMMdd HH:mm:ss").ToString
                intCanTkn = 1

                ' The VALUES list has no column names, so its 12 positional values must match the
                ' column order of PdvTkn.
                strTkn = "INSERT INTO PdvTkn VALUES (" _
                & PreparaStr(mCta) _
                & "," & PreparaStr(strFechaG) _
                & "," & PreparaStr(mCodBar) _
                & "," & PreparaStr(strTrn) _
                & "," & PreparaStr(decTotTot) _
                & "," & PreparaStr(intCanTkn) _
                & "," & PreparaStr("") _
                & "," & PreparaStr("") _
                & "," & PreparaStr("") _
                & "," & PreparaStr(0) _
                & "," & PreparaStr("") _
                & "," & PreparaStr("0") _
                & ")"
                dapTkn.InsertCommand = New SqlCommand(strTkn, cnnBDTkn)
                strDatos = strTkn
                Actualiza_datosTkn()
            End If

        Catch ex As Exception
            strMsgLog = "ERROR Token_Cash - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            cnnBDTkn.Close()
            cnnBDTkn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the statement in strDatos on its own connection, which it opens, closes and disposes
    ''' here.
    ''' </summary>
    Private Sub Actualiza_datosCta()
        Try
            cnnBDCta.ConnectionString = modstrcnnBDPdv
            cnnBDCta.Open()
            cmdDatos = New SqlCommand(strDatos, cnnBDCta)
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            strMsgLog = "ERROR Actualiza_datosCta - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            If cmdDatos IsNot Nothing Then cmdDatos.Dispose()
            cnnBDCta.Close()
            cnnBDCta.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs strDatos on cnnBDCta as it stands. The caller must have opened the connection and must
    ''' close it.
    ''' </summary>
    Private Sub Actualiza_datosCta2()
        Try
            cmdDatos = New SqlCommand(strDatos, cnnBDCta)
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            strMsgLog = "ERROR Actualiza_datosCta2 - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            cmdDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs strDatos on cnnBDTkn, which Token_Cash opens beforehand and closes afterwards.
    ''' </summary>
    Private Sub Actualiza_datosTkn()
        Try
            cmdDatos = New SqlCommand(strDatos, cnnBDTkn)
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            strMsgLog = "ERROR ACtualiza_datosTkn - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            cmdDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' This does the same as Asignar_CeroEnKilo but reads the aVecPlu column of davCdx3, and it
    ''' does not refresh any view afterwards.
    ''' </summary>
    Private Sub Asignar_CeroEnKiloCons()
        For intI = 0 To davCdx3.Count - 1
            Try
                strNomLX = davCdx3(intI)("aNomL")
            Catch ex As Exception
                strNomLX = ""
            End Try
            Try
                strVecPlu = davCdx3(intI)("aVecPlu")
            Catch exx As Exception
                strVecPlu = StrDup(200, "0")
            End Try
            ' When strCveSkuOri starts with "2" the condition holds for every row, so every
            ' quantity is set to 0.
            If Mid(strVecPlu, 10, 1) = "1" Or Mid(strCveSkuOri, 1, 1) = "2" Then
                Try
                    davCdx3(intI)("aCan") = 0
                Catch exe As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' A missing aVec column falls back to 200 zeros, so the flag at position 10 reads "0" and only
    ''' the SKU test can zero the row.
    ''' </summary>
    Private Sub Asignar_CeroEnKilo()
        ' Evaluar las cantidades que imprime la bascula 4700. 
        ' Coloca en cero los reglones que esa bascula imprime.
        bolBascula = False
        For intI = 0 To davCdx.Count - 1
            Try
                strNomLX = davCdx(intI)("aNomL")
            Catch ex As Exception
                strNomLX = ""
            End Try
            Try
                strVecPlu = davCdx(intI)("aVec")
            Catch exx As Exception
                strVecPlu = StrDup(200, "0")
            End Try
            If Mid(strVecPlu, 10, 1) = "1" Or Mid(strCveSkuOri, 1, 1) = "2" Then
                Try
                    davCdx(intI)("aCan") = 0
                Catch exe As Exception
                End Try
                bolBascula = True
            End If
        Next
        ' After any quantity has been zeroed, davCdx is pointed again at the default view of
        ' dasCdx.tabCdx.
        If bolBascula Then
            Try
                davCdx = dasCdx.Tables("tabCdx").DefaultView
            Catch exde As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Appends one aDes/aTot row built from strDes and strTot to davProSug.
    ''' </summary>
    Private Sub Asignar_PropSug()
        Dim dr2 As DataRowView
        Try
            dr2 = davProSug.AddNew
            dr2.BeginEdit()
            dr2("aDes") = strDes
            dr2("aTot") = strTot
            dr2.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Asignar_PropSug - " & ex.Message.ToString
            Grabar_ErrLog()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Any nonzero intSta97, negative values included, gives intStaEs = 1.
    ''' </summary>
    Private Sub Asignar_strStaEs()
        'strSta1 letra A
        'strSta10 letra K
        'strSta11 letra L
        'strSta12 letra M
        'strSta13 letra N
        'strSta14 letra O
        'strSta97 Datos para caja 1733
        'strStaEs.
        If intSta97 = 0 Then intStaEs = 0 Else intStaEs = 1
    End Sub

    ''' <summary>
    ''' Adds a code row to davCodBar, then stores the bytes of CodBar.jpg in the aCodBar column of
    ''' dr1.
    ''' </summary>
    Private Sub Cargar_Imagen()
        Try
            Dim drCb As DataRowView
            drCb = davCodBar.AddNew
            drCb.BeginEdit()
            drCb("aCve") = "1"
            drCb("aCodBar") = Nothing
            drCb.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Cargar_Imagen - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
        Try
            ' Rows(0) is the first row of tabCodBar, so the image goes into that row whichever row
            ' AddNew created above.
            dr1 = dasCodBar.Tables("tabCodBar").Rows(0)
        Catch ex As Exception
        End Try

        Try
            ' Mid(CurDir(), 1, 2) keeps only the drive, for example "C:" from "C:\Apps", giving
            ' "C:\SybeDex\Pdv\CodBar.jpg".
            fs = New FileStream(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBar.jpg", FileMode.Open)
            br = New BinaryReader(fs)
            Dim b As Byte() = br.ReadBytes(Convert.ToInt32(fs.Length))
            dr1("aCodBar") = b
        Catch ex As Exception
            strMsgLog = "ERROR Cargar_Imagen2 - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            If br IsNot Nothing Then br.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a 150×150 QR image of str to CodBar.jpg, which Cargar_Imagen later reads. An empty
    ''' string is not filtered here as it is in Crear_QrImageW.
    ''' </summary>
    Sub Crear_QrImage(ByVal str As String)
        ' Genera el código de barras y lo graba en el disco duro
        Try
            ' Kill raises an error when the file is absent, and that error is ignored so the first
            ' run also works.
            Kill(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBar.jpg")
        Catch ex As Exception
        End Try
        ' Código QR de 150x150 pixeles
        Dim barcodeWriter As New BarcodeWriter
        barcodeWriter.Format = ZXing.BarcodeFormat.QR_CODE
        barcodeWriter.Options.Height = 150
        barcodeWriter.Options.Width = 150

        Dim bitmap As Bitmap = barcodeWriter.Write(str)
        ' The content is PNG even though the file name ends in .jpg. Readers take the bytes as
        ' they are.
        bitmap.Save(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBar.jpg", ImageFormat.Png)
        bitmap.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the W code as a QR image to CodBarW.jpg; an empty code only removes the old image.
    ''' </summary>
    Sub Crear_QrImageW(ByVal str As String)
        Try
            Kill(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBarW.jpg")
        Catch ex As Exception
        End Try
        If str = "" Then Return
        Dim barcodeWriter As New BarcodeWriter
        barcodeWriter.Format = ZXing.BarcodeFormat.QR_CODE
        barcodeWriter.Options.Height = 150
        barcodeWriter.Options.Width = 150
        Dim bitmap As Bitmap = barcodeWriter.Write(str)
        bitmap.Save(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBarW.jpg", ImageFormat.Png)
        bitmap.Dispose()
    End Sub

    ''' <summary>
    ''' mdatCodBarW gets the columns of the barcode view and, when CodBarW.jpg exists, one row
    ''' with its bytes, as Cargar_Imagen does for davCodBar.
    ''' </summary>
    Private Sub Carga_CodBarW()
        Try
            ' Clone copies only the columns of tabCodBar, not its rows.
            mdatCodBarW = dasCodBar.Tables("tabCodBar").Clone()
            If File.Exists(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBarW.jpg") Then
                ' The two values fill the first two columns in order, so tabCodBar must have aCve
                ' followed by aCodBar.
                mdatCodBarW.Rows.Add("1", File.ReadAllBytes(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBarW.jpg"))
            End If
        Catch ex As Exception
            strMsgLog = "ERROR Carga_CodBarW - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub

    Private Sub Eliminar_Plu887()
        ' Elimina los plu's 887 de los tickets de pago
        Try
            ' The loop walks backwards so that deleting a row does not shift the indexes still to
            ' be visited.
            For intI = davCdx.Count - 1 To 0 Step -1
                If Mid(davCdx(intI)("aPlu"), 1, 3) = "887" Then
                    Try
                        davCdx(intI).Delete()
                    Catch ex As Exception
                    End Try
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets strDes and strTot, appends them as one row to a fresh davIva2 and exposes it as
    ''' modDataViewIva.
    ''' </summary>
    Private Sub Cargar_Iva()
        Carga_VistaIva()
        If Mid(mVecPos, 66, 1) = "1" Then
            strDes = "TAX"
        Else
            strDes = "IVA"
        End If
        If mdecIva = 0 Then
            strTot = ""
            If Mid(mVecPos, 62, 1) = "1" Then
                ' With mdecTot = 116 and mPorIva = 16, the subtotal is 116 / 1.16 = 100.00 and the
                ' IVA is 16.00, shown as "16.00".
                decSub62 = mdecTot / (1 + (mPorIva / 100))
                decSub62 = Round(decSub62, 2)
                mdecSub = decSub62
                decIva62 = mdecTot - decSub62 'Iva traido de la unidad
                strTot = Format(decIva62, "##0.00").ToString
            End If
        Else
            ' El subtotal es porque se encuentra la entrada 62 off, lo que indica que el sistema
            ' debe calcular el subtotal y el iva sumando los productos de la nota
            mdecSub = 0
            ' The loop count comes from modDataView while the rows are read from davCdx. Rows that
            ' fail to read are skipped.
            For intI = 0 To modDataView.Count - 1
                Try
                    mdecSub = mdecSub + davCdx(intI)("aExt")
                Catch ex As Exception
                End Try
            Next
            ' With "##0.00", 5 is shown as "5.00" and 1234.5 as "1234.50", with no thousands
            ' separator.
            strTot = Format(mdecIva, "##0.00").ToString
        End If
        Asignar_GridIva()
        modDataViewIva = davIva2
    End Sub

    Private Sub Carga_VistaIva()
        Try
            dasIva2.Clear()
            cnnBDIva2.ConnectionString = modstrcnnBDPdv
            cnnBDIva2.Open()
            ' Only rows whose aDes is "xxx" are loaded, giving davIva2 the columns of vwProSug
            ' that Asignar_GridIva fills.
            strIva2 = "SELECT * FROM vwProSug WHERE aDes = " & PreparaStr("xxx")
            dapIva2.SelectCommand = New SqlCommand(strIva2, cnnBDIva2)
            dapIva2.Fill(dasIva2, "tabIva2")
            davIva2 = New DataView
            davIva2 = dasIva2.Tables("tabIva2").DefaultView
        Catch ex As Exception
            strMsgLog = "ERROR Carga_VistaIva - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            dapIva2.Dispose()
            cnnBDIva2.Close()
            cnnBDIva2.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Appends the strDes/strTot pair to davIva2, so Carga_VistaIva must have run first.
    ''' </summary>
    Private Sub Asignar_GridIva()
        Dim drIva As DataRowView

        Try
            drIva = davIva2.AddNew
            drIva.BeginEdit()
            drIva("aDes") = strDes
            drIva("aTot") = strTot
            drIva.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Asignar_GridIva - " & ex.Message.ToString
            Grabar_ErrLog()
            Exit Sub
        End Try
    End Sub
End Class
