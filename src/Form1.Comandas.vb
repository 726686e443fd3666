' Copies order rows from the view davCdx into a working view davCdxT and passes that view to the
' frmImp_ImpComanda dialog, once for each printer code packed in a fixed-width vector. Leer_vwNot
' must run first in each pass, because it rebuilds davCdxT from the vwNot query. The copy routines
' then append rows to davCdxT with AddNew. The copy routines take no arguments and read the source
' row at the shared index intT, so callers set intT by looping over davCdx before each call.
' Agregar_Plus adds extra rows for each printer listed in a vector looked up in davRef. Failures
' caught in the copy routines and in Leer_vwNot are appended to a log file by Grabar_ErrLog
' instead of being raised.
Imports System.IO
Imports System.IO.Ports
Imports System.Drawing.Printing
Imports System.Drawing.Font
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Appends to davCdxT a new row that copies every listed column from davCdx row intT, so intT
    ''' must be a valid index into davCdx when this is called. A column name missing from either
    ''' view throws, and that failure is only logged.
    ''' </summary>
    Private Sub Registrar_NuevoCardex()
        Try
            Dim drwCdxT As DataRowView
            ' The row created by AddNew becomes part of the view's table only when EndEdit below
            ' commits it.
            drwCdxT = davCdxT.AddNew
            drwCdxT.BeginEdit()
            drwCdxT.Item("aCan2") = davCdx.Item(intT).Item("aCan2")
            drwCdxT.Item("aNomL") = davCdx.Item(intT).Item("aNomL")
            drwCdxT.Item("aExt2") = davCdx.Item(intT).Item("aExt2")
            drwCdxT.Item("aStaEnv") = davCdx.Item(intT).Item("aStaEnv")
            drwCdxT.Item("aHor") = davCdx.Item(intT).Item("aHor")
            drwCdxT.Item("aPlu") = davCdx.Item(intT).Item("aPlu")
            drwCdxT.Item("aVod") = davCdx.Item(intT).Item("aVod")
            drwCdxT.Item("aMotCanc") = davCdx.Item(intT).Item("aMotCanc")
            drwCdxT.Item("aGteCanc") = davCdx.Item(intT).Item("aGteCanc")
            drwCdxT.Item("aHorCanc") = davCdx.Item(intT).Item("aHorCanc")
            drwCdxT.Item("aUni2") = davCdx.Item(intT).Item("aUni2")
            drwCdxT.Item("aNot") = davCdx.Item(intT).Item("aNot")
            drwCdxT.Item("aLoc") = davCdx.Item(intT).Item("aLoc")
            drwCdxT.Item("aPos") = davCdx.Item(intT).Item("aPos")
            drwCdxT.Item("aAbr") = davCdx.Item(intT).Item("aAbr")
            drwCdxT.Item("aMeo") = davCdx.Item(intT).Item("aMeo")
            drwCdxT.Item("aPtr") = davCdx.Item(intT).Item("aPtr")
            drwCdxT.Item("aCan") = davCdx.Item(intT).Item("aCan")
            drwCdxT.Item("aUni") = davCdx.Item(intT).Item("aUni")
            drwCdxT.Item("aExt") = davCdx.Item(intT).Item("aExt")
            drwCdxT.Item("aNomC") = davCdx.Item(intT).Item("aNomC")
            drwCdxT.Item("aDls") = davCdx.Item(intT).Item("aDls")
            drwCdxT.Item("aMod") = davCdx.Item(intT).Item("aMod")
            drwCdxT.Item("aImp") = davCdx.Item(intT).Item("aImp")
            drwCdxT.Item("aNomImp") = davCdx.Item(intT).Item("aNomImp")
            drwCdxT.Item("aStaMod") = davCdx.Item(intT).Item("aStaMod")
            drwCdxT.Item("aReo") = davCdx.Item(intT).Item("aReo")
            drwCdxT.Item("aTabPre") = davCdx.Item(intT).Item("aTabPre")
            drwCdxT.Item("aVec") = davCdx.Item(intT).Item("aVec")
            drwCdxT.Item("aVodImp") = davCdx.Item(intT).Item("aVodImp")
            drwCdxT.Item("aPro") = davCdx.Item(intT).Item("aPro")
            drwCdxT.Item("aSku") = davCdx.Item(intT).Item("aSku")
            drwCdxT.Item("aNumVen") = davCdx.Item(intT).Item("aNumVen")
            drwCdxT.Item("aBono") = davCdx.Item(intT).Item("aBono")
            drwCdxT.Item("aImp2") = davCdx.Item(intT).Item("aImp2")
            drwCdxT.Item("aCve") = davCdx.Item(intT).Item("aCve")
            drwCdxT.Item("aIva2") = davCdx.Item(intT).Item("aIva2")
            drwCdxT.Item("aTabIva") = davCdx.Item(intT).Item("aTabIva")
            drwCdxT.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Registrar_NuevoCardex - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub
    ''' <summary>
    ''' Appends a banner row built from davCdx row intT, using the same copy as
    ''' Registrar_NuevoCardex but with a banner text around strNotaX. For example, strNotaX "12"
    ''' gives "--------  NOTA 12  --------".
    ''' </summary>
    Private Sub Registrar_Corte()
        Try
            Dim drwCdxT As DataRowView
            drwCdxT = davCdxT.AddNew
            drwCdxT.BeginEdit()
            drwCdxT.Item("aCan2") = davCdx.Item(intT).Item("aCan2")
            drwCdxT.Item("aNomL") = "--------  NOTA " + strNotaX + "  --------"
            drwCdxT.Item("aExt2") = davCdx.Item(intT).Item("aExt2")
            drwCdxT.Item("aStaEnv") = davCdx.Item(intT).Item("aStaEnv")
            drwCdxT.Item("aHor") = davCdx.Item(intT).Item("aHor")
            drwCdxT.Item("aPlu") = davCdx.Item(intT).Item("aPlu")
            drwCdxT.Item("aVod") = davCdx.Item(intT).Item("aVod")
            drwCdxT.Item("aMotCanc") = davCdx.Item(intT).Item("aMotCanc")
            drwCdxT.Item("aGteCanc") = davCdx.Item(intT).Item("aGteCanc")
            drwCdxT.Item("aHorCanc") = davCdx.Item(intT).Item("aHorCanc")
            drwCdxT.Item("aUni2") = davCdx.Item(intT).Item("aUni2")
            drwCdxT.Item("aNot") = davCdx.Item(intT).Item("aNot")
            drwCdxT.Item("aLoc") = davCdx.Item(intT).Item("aLoc")
            drwCdxT.Item("aPos") = davCdx.Item(intT).Item("aPos")
            drwCdxT.Item("aAbr") = davCdx.Item(intT).Item("aAbr")
            drwCdxT.Item("aMeo") = davCdx.Item(intT).Item("aMeo")
            drwCdxT.Item("aPtr") = davCdx.Item(intT).Item("aPtr")
            ' aCan and aNomL are the only two columns here that are not copied from the source
            ' row.
            drwCdxT.Item("aCan") = 0
            drwCdxT.Item("aUni") = davCdx.Item(intT).Item("aUni")
            drwCdxT.Item("aExt") = davCdx.Item(intT).Item("aExt")
            drwCdxT.Item("aNomC") = davCdx.Item(intT).Item("aNomC")
            drwCdxT.Item("aDls") = davCdx.Item(intT).Item("aDls")
            drwCdxT.Item("aMod") = davCdx.Item(intT).Item("aMod")
            drwCdxT.Item("aImp") = davCdx.Item(intT).Item("aImp")
            drwCdxT.Item("aNomImp") = davCdx.Item(intT).Item("aNomImp")
            drwCdxT.Item("aStaMod") = davCdx.Item(intT).Item("aStaMod")
            drwCdxT.Item("aReo") = davCdx.Item(intT).Item("aReo")
            drwCdxT.Item("aTabPre") = davCdx.Item(intT).Item("aTabPre")
            drwCdxT.Item("aVec") = davCdx.Item(intT).Item("aVec")
            drwCdxT.Item("aVodImp") = davCdx.Item(intT).Item("aVodImp")
            drwCdxT.Item("aPro") = davCdx.Item(intT).Item("aPro")
            drwCdxT.Item("aSku") = davCdx.Item(intT).Item("aSku")
            drwCdxT.Item("aNumVen") = davCdx.Item(intT).Item("aNumVen")
            drwCdxT.Item("aBono") = davCdx.Item(intT).Item("aBono")
            drwCdxT.Item("aImp2") = davCdx.Item(intT).Item("aImp2")
            drwCdxT.Item("aCve") = davCdx.Item(intT).Item("aCve")
            drwCdxT.Item("aIva2") = davCdx.Item(intT).Item("aIva2")
            drwCdxT.Item("aTabIva") = davCdx.Item(intT).Item("aTabIva")
            drwCdxT.EndEdit()
        Catch ex As Exception
            strMsgLog = "ERROR Registrar_Corte - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub
    ''' <summary>
    ''' Reloads table tabCdxT from vwNot and rebinds davCdxT to it, so any rows appended in an
    ''' earlier pass are discarded.
    ''' </summary>
    Private Sub Leer_vwNot()
        Try
            ' Clear empties every table in dasCdxT, so rows appended earlier do not survive into
            ' the next Fill.
            dasCdxT.Clear()

            cnnBDCdxT.ConnectionString = modstrcnnBDPdv
            cnnBDCdxT.Open()

            ' The filter compares aPlu with the fixed text xxxxx passed through PreparaStr. The
            ' table therefore gets vwNot's columns and only the rows matching that key, and the
            ' copy routines add the real rows.
            strCdxT = "SELECT * FROM vwNot " &
                      "WHERE aPlu = " + PreparaStr("xxxxx")
            dapCdxT.SelectCommand = New SqlClient.SqlCommand(strCdxT, cnnBDCdxT)
            dapCdxT.Fill(dasCdxT, "tabCdxT")
            davCdxT = New DataView()
            ' The New DataView above is replaced at once, and davCdxT becomes the table's
            ' DefaultView, so rows added through it go straight into tabCdxT.
            davCdxT = dasCdxT.Tables("tabCdxT").DefaultView

        Catch ex As Exception
            strMsgLog = "ERROR Leer_vwNot - " & ex.Message.ToString
            Grabar_ErrLog()
        Finally
            ' This runs on success and on failure, so the connection is closed even when Open or
            ' Fill throws. On failure davCdxT keeps pointing at its previous view, which Clear has
            ' already emptied.
            dapCdxT.Dispose()
            cnnBDCdxT.Close()
            cnnBDCdxT.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Prints the current order once per printer code in strVecCmd. For each code it rebuilds
    ''' davCdxT, copies every davCdx row into it, stamps the code into aImp, and opens the dialog
    ''' modally. mImp is saved before the loop and restored after it, because the loop overwrites it
    ''' with each printer code.
    ''' </summary>
    Private Sub Reproducir_Comandas()
        Dim Forma As frmImp_ImpComanda
        strImpOri = mImp            'Recuperando impresora original
        Leer_Impresora()            'Leyendo impresora para capturar la descripcion
        strVecCmdOri = strVecCmd    'Vector comandas original

        ' The vector holds up to five 3-character printer codes spaced 5 characters apart. Slot n
        ' starts at 5*(n-1)+1, so the slots start at 1, 6, 11, 16 and 21; for example, slot 3
        ' reads characters 11 to 13.
        For intCrc = 1 To 5
            Try
                mImp = Mid(strVecCmdOri, 5 * (intCrc - 1) + 1, 3)       'Impresora
            Catch ex As Exception
                ' A failed read becomes three spaces, which the test below treats as an empty
                ' slot.
                mImp = "   "       'No hay mas impresoras
            End Try
            ' A slot of three spaces is skipped rather than treated as the end, so later slots are
            ' still read.
            If mImp <> "   " Then
                Leer_Impresora()                                        'Leyendo impresora para capturar la descripcion
                ' This must come before the copy loop, because Leer_vwNot clears davCdxT and drops
                ' the previous printer's rows.
                Leer_vwNot()
                ' intT is the shared index that Asignar_davCdxT reads, so this loop variable
                ' decides which davCdx row is copied.
                For intT = 0 To davCdx.Count - 1
                    Asignar_davCdxT()
                Next
                'Asignar la impresora al vector comanda de impresion
                For intKrc = 0 To davCdxT.Count - 1
                    ' Every row in the view, including any fetched by Leer_vwNot, is routed to the
                    ' current printer, replacing the aImp copied from davCdx.
                    davCdxT(intKrc).Item("aImp") = mImp
                Next
                ' The dialog receives the rows through the shared modDataView field. ShowDialog
                ' blocks until the dialog closes, so the next pass cannot rebuild davCdxT while
                ' the dialog is still using it.
                modDataView = davCdxT
                mintComp = 0
                Forma = New frmImp_ImpComanda()
                Forma.ShowDialog()
                Forma.Dispose()
            End If
        Next
        mImp = strImpOri
    End Sub
    ''' <summary>
    ''' Performs the same column-by-column copy of davCdx row intT into a new davCdxT row as
    ''' Registrar_NuevoCardex, and is called from Reproducir_Comandas. A column added to vwNot is
    ''' copied only if it is added to each of these lists.
    ''' </summary>
    Private Sub Asignar_davCdxT()
        Try
            Dim drwCdxT As DataRowView
            drwCdxT = davCdxT.AddNew
            drwCdxT.BeginEdit()
            drwCdxT.Item("aCan2") = davCdx.Item(intT).Item("aCan2")
            drwCdxT.Item("aNomL") = davCdx.Item(intT).Item("aNomL")
            drwCdxT.Item("aExt2") = davCdx.Item(intT).Item("aExt2")
            drwCdxT.Item("aStaEnv") = davCdx.Item(intT).Item("aStaEnv")
            drwCdxT.Item("aHor") = davCdx.Item(intT).Item("aHor")
            drwCdxT.Item("aPlu") = davCdx.Item(intT).Item("aPlu")
            drwCdxT.Item("aVod") = davCdx.Item(intT).Item("aVod")
            drwCdxT.Item("aMotCanc") = davCdx.Item(intT).Item("aMotCanc")
            drwCdxT.Item("aGteCanc") = davCdx.Item(intT).Item("aGteCanc")
            drwCdxT.Item("aHorCanc") = davCdx.Item(intT).Item("aHorCanc")
            drwCdxT.Item("aUni2") = davCdx.Item(intT).Item("aUni2")
            drwCdxT.Item("aNot") = davCdx.Item(intT).Item("aNot")
            drwCdxT.Item("aLoc") = davCdx.Item(intT).Item("aLoc")
            drwCdxT.Item("aPos") = davCdx.Item(intT).Item("aPos")
            drwCdxT.Item("aAbr") = davCdx.Item(intT).Item("aAbr")
            drwCdxT.Item("aMeo") = davCdx.Item(intT).Item("aMeo")
            drwCdxT.Item("aPtr") = davCdx.Item(intT).Item("aPtr")
            drwCdxT.Item("aCan") = davCdx.Item(intT).Item("aCan")
            drwCdxT.Item("aUni") = davCdx.Item(intT).Item("aUni")
            drwCdxT.Item("aExt") = davCdx.Item(intT).Item("aExt")
            drwCdxT.Item("aNomC") = davCdx.Item(intT).Item("aNomC")
            drwCdxT.Item("aDls") = davCdx.Item(intT).Item("aDls")
            drwCdxT.Item("aMod") = davCdx.Item(intT).Item("aMod")
            drwCdxT.Item("aImp") = davCdx.Item(intT).Item("aImp")
            drwCdxT.Item("aNomImp") = davCdx.Item(intT).Item("aNomImp")
            drwCdxT.Item("aStaMod") = davCdx.Item(intT).Item("aStaMod")
            drwCdxT.Item("aReo") = davCdx.Item(intT).Item("aReo")
            drwCdxT.Item("aTabPre") = davCdx.Item(intT).Item("aTabPre")
            drwCdxT.Item("aVec") = davCdx.Item(intT).Item("aVec")
            drwCdxT.Item("aVodImp") = davCdx.Item(intT).Item("aVodImp")
            drwCdxT.Item("aPro") = davCdx.Item(intT).Item("aPro")
            drwCdxT.Item("aSku") = davCdx.Item(intT).Item("aSku")
            drwCdxT.Item("aNumVen") = davCdx.Item(intT).Item("aNumVen")
            drwCdxT.Item("aBono") = davCdx.Item(intT).Item("aBono")
            drwCdxT.Item("aImp2") = davCdx.Item(intT).Item("aImp2")
            drwCdxT.Item("aCve") = davCdx.Item(intT).Item("aCve")
            drwCdxT.Item("aIva2") = davCdx.Item(intT).Item("aIva2")
            drwCdxT.Item("aTabIva") = davCdx.Item(intT).Item("aTabIva")
            drwCdxT.EndEdit()
        Catch ex As Exception
            ' The log text keeps this spelling, so search the log for "Asgnar" rather than the
            ' method name.
            strMsgLog = "ERROR Asgnar_davCdxT - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try
    End Sub

    ''' <summary>
    ''' Appends strMsgLog to a log file with a timestamp in front. Callers must set strMsgLog before
    ''' calling, because the message is passed only through that shared field.
    ''' </summary>
    Private Sub Grabar_ErrLog()
        ' Any failure here is swallowed, so logging never throws out of the Catch blocks that call
        ' it.
        Try
            ' Mid(CurDir(), 1, 2) keeps the drive part of the current directory; for example,
            ' C:\Pos gives C:, so the file is C:\SierraDocs\Pdv\Bitacora_SvrCmd.log. True opens
            ' the file for appending.
            Dim FileError As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Mid(CurDir(), 1, 2) + "\SierraDocs\Pdv\Bitacora_SvrCmd.log", True)
            ' ToUpper applies to the whole formatted stamp, so the month abbreviation comes out in
            ' capitals. Two spaces separate the date, the time and the message.
            FileError.WriteLine(Format(Now(), "dd-MMM-yyyy  HH:mm:ss  ").ToUpper + strMsgLog)
            FileError.Close()
        Catch ex As Exception
            'No hacemos nada aqui...
        End Try
    End Sub

    ''' <summary>
    ''' Fills davCdxT from the davCdx rows that have a PLU code, copying each such row once. A row
    ''' can also produce extra rows through Registrar_NuevoCardexAdi, one for each printer code
    ''' found in its 50-character printer vector.
    ''' </summary>
    Private Sub Agregar_Plus()
        Leer_vwNot()            'Leemos las notas para obtener los mensajes reemplazables que se van a registrar
        For intT = 0 To davCdx.Count - 1
            Try
                ' A DBNull aPlu cannot be converted to String and throws, so the Catch turns it
                ' into an empty code. Such a row gets neither a copy nor extra rows.
                strCvePlu = (davCdx.Item(intT).Item("aPlu"))    'Clave del plu del cardex actual 
            Catch ex As Exception
                strCvePlu = ""
            End Try
            If strCvePlu = "" Then
                'Nada
            Else
                Registrar_NuevoCardex()

                Try
                    strCvePos = (davCdx.Item(intT).Item("aPos"))    'Clave de la posicion del cardex actual 
                Catch ex As Exception
                    strCvePos = ""
                End Try
                ' The lookup key is the position followed by the PLU; for example, position 02 and
                ' PLU 1005 give 021005, which is matched against aCve in davRef.
                strPosPlu = strCvePos + strCvePlu

                ' A row whose aMod is neither "0" nor "1" gets only the plain copy made above.
                Select Case (davCdx.Item(intT).Item("aMod"))
                    Case "0"
                        ' The vector is reset before the search, so an unmatched key leaves it
                        ' blank and no extra rows are made.
                        strVecImp = StrDup(50, " ")                 'Vector de las impresoras donde se registro el plu
                        For intJ = 0 To davRef.Count - 1            'Leer modificadores referenciales
                            ' Only the first davRef row with this key is used.
                            If strPosPlu = davRef.Item(intJ).Item("aCve") Then                      'si encuentra el registro
                                Try
                                    strVecImp = (davRef.Item(intJ).Item("aVecImp"))                 'Vector de las impresoras donde se registr el plu como modificador referencial
                                Catch ex As Exception
                                    strVecImp = StrDup(50, " ")                                     'Vector de las impresoras donde se registr el plu como modificador referencial
                                End Try
                                Exit For                                                            'sale del ciclo
                            End If
                        Next intJ
                        'Generar un renglon en la impresora donde se registro el plu original
                        If strVecImp <> StrDup(50, " ") Then
                            ' Unlike Reproducir_Comandas, this loop stops at the first blank slot,
                            ' so codes after a gap are ignored. Each non-blank code is left in the
                            ' shared strImpX before its call.
                            For intIm = 1 To 5
                                Try
                                    strImpX = Mid(strVecImp, 5 * (intIm - 1) + 1, 3)        'Impresora
                                Catch ex As Exception
                                    strImpX = ""
                                End Try
                                If strImpX = "   " Then                                     'Termina de leer impresoras
                                    Exit For
                                End If
                                Registrar_NuevoCardexAdi()                                  'Registra renglon agregado en impresora
                            Next intIm
                        End If
                    ' strVecImp is not reset in this branch, so a "1" row reuses the vector from
                    ' the most recent earlier "0" row, or whatever strVecImp held before this
                    ' method ran.
                    Case "1"
                        'Revisar las impresoras adicionales
                        For intIm = 1 To 5
                            Try
                                strImpX = Mid(strVecImp, 5 * (intIm - 1) + 1, 3)            'Impresora
                            Catch ex As Exception
                                strImpX = ""
                            End Try
                            If strImpX = "   " Then                                         'Termina de leer impresoras
                                Exit For
                            End If
                            Registrar_NuevoCardexAdi()                                      'Registra renglon agregado en impresora
                        Next intIm
                End Select
            End If
        Next intT
    End Sub


    ''' <summary>
    ''' Printer code mImp gives its printer name; an unknown code leaves the name empty.
    ''' </summary>
    Private Sub Leer_Impresora()
        mNomImp = ""
        ' mImp is passed as the value for the @p0 placeholder instead of being concatenated into
        ' the SQL text.
        datImp = Leer_Tabla("SELECT * FROM PdvImp WHERE PdvImp_Cve = @p0", mImp)
        ' Only the first matching row is read, and its name is trimmed of surrounding spaces.
        If datImp.Rows.Count > 0 Then mNomImp = datImp.Rows(0)("PdvImp_Nom").ToString.Trim
    End Sub

End Class
