''' <summary>
''' Writes an amount in Spanish words for the bill: Clase_DblImporte in, Clase_StrImporte out, as
''' "(CIENTO VEINTITRES PESOS 45/100". The caller closes it with " M.N.)".
''' </summary>
Public Class claseImporteAtexto
    Public Clase_DblImporte As Double
    Public Clase_StrImporte As String
    Public Clase_StrMoneda As String

    Private Shared ReadOnly strUnidades() As String = {"", "UNO", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE", "DIEZ",
        "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE", "VEINTE",
        "VEINTIUNO", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
    Private Shared ReadOnly strDecenas() As String = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
    Private Shared ReadOnly strCentenas() As String = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

    Public Sub Clase_ConvierteImporteAtexto()
        Dim decImporte As Decimal = Math.Round(CDec(Math.Abs(Clase_DblImporte)), 2)
        Dim lngEnteros As Long = CLng(Math.Floor(decImporte))
        Dim intCentavos As Integer = CInt((decImporte - lngEnteros) * 100)
        Dim strMoneda As String = If(Clase_StrMoneda = "P", "PESOS", Clase_StrMoneda)
        Dim strLetras As String
        If lngEnteros = 0 Then
            strLetras = "CERO " & strMoneda
        ElseIf lngEnteros = 1 Then
            strLetras = "UN " & If(Clase_StrMoneda = "P", "PESO", strMoneda)
        Else
            ' "DE" joins whole millions to the currency: UN MILLON DE PESOS.
            strLetras = Convertir_Numero(lngEnteros, True) & If(lngEnteros Mod 1000000 = 0, " DE ", " ") & strMoneda
        End If
        Clase_StrImporte = "(" & strLetras & " " & intCentavos.ToString("00") & "/100"
    End Sub

    ''' <summary>
    ''' bolApocope writes UNO as UN before a noun: VEINTIUN MIL, UN MILLON, TREINTA Y UN PESOS.
    ''' </summary>
    Private Function Convertir_Numero(ByVal lngNum As Long, ByVal bolApocope As Boolean) As String
        If lngNum >= 1000000 Then
            Dim lngMillones As Long = lngNum \ 1000000
            Dim strMil As String = If(lngMillones = 1, "UN MILLON", Convertir_Numero(lngMillones, True) & " MILLONES")
            Return (strMil & " " & Convertir_Numero(lngNum Mod 1000000, bolApocope)).Trim
        End If
        If lngNum >= 1000 Then
            Dim lngMiles As Long = lngNum \ 1000
            Dim strMil As String = If(lngMiles = 1, "MIL", Convertir_Numero(lngMiles, True) & " MIL")
            Return (strMil & " " & Convertir_Numero(lngNum Mod 1000, bolApocope)).Trim
        End If
        If lngNum = 100 Then Return "CIEN"
        Dim strTexto As String = strCentenas(CInt(lngNum \ 100))
        Dim intResto As Integer = CInt(lngNum Mod 100)
        Dim strResto As String
        If intResto < 30 Then
            strResto = strUnidades(intResto)
        Else
            strResto = strDecenas(intResto \ 10) & If(intResto Mod 10 > 0, " Y " & strUnidades(intResto Mod 10), "")
        End If
        If bolApocope AndAlso intResto Mod 10 = 1 AndAlso intResto <> 11 Then strResto = strResto.Substring(0, strResto.Length - 1)
        Return (strTexto & " " & strResto).Trim
    End Function
End Class
