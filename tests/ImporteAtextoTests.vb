''' <summary>
''' Checks that claseImporteAtexto writes a peso amount in words: each case sets the amount and
''' currency "P", converts, then compares the whole text.
''' </summary>
Public Class ImporteAtextoTests

    ''' <summary>
    ''' Cases cover VEINTIUN for 21, CIEN against CIENTO, MILLON DE and a zero whole part; cents
    ''' print as two digits, so 45.5 gives 50/100.
    ''' </summary>
    <Theory>
    <InlineData(1, "(UN PESO 00/100")>
    <InlineData(15.05, "(QUINCE PESOS 05/100")>
    <InlineData(21, "(VEINTIUN PESOS 00/100")>
    <InlineData(45.5, "(CUARENTA Y CINCO PESOS 50/100")>
    <InlineData(100, "(CIEN PESOS 00/100")>
    <InlineData(131, "(CIENTO TREINTA Y UN PESOS 00/100")>
    <InlineData(2500, "(DOS MIL QUINIENTOS PESOS 00/100")>
    <InlineData(21000, "(VEINTIUN MIL PESOS 00/100")>
    <InlineData(1000000, "(UN MILLON DE PESOS 00/100")>
    <InlineData(2350117.99, "(DOS MILLONES TRESCIENTOS CINCUENTA MIL CIENTO DIECISIETE PESOS 99/100")>
    <InlineData(0.75, "(CERO PESOS 75/100")>
    Public Sub Escribe_el_importe_en_letras(ByVal importe As Double, ByVal esperado As String)
        Dim conversion As New ImpPdv.claseImporteAtexto
        conversion.Clase_DblImporte = importe
        conversion.Clase_StrMoneda = "P"
        conversion.Clase_ConvierteImporteAtexto()
        Assert.Equal(esperado, conversion.Clase_StrImporte)
    End Sub

End Class
