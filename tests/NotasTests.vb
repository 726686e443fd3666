''' <summary>
''' The bill job through the running program: a request queued in PdvImpTab is printed on the
''' request position's printer by the next tick of Timer1.
''' </summary>
<Collection("Programa")>
Public Class NotasTests
    Private ReadOnly p As Programa

    Public Sub New(ByVal programa As Programa)
        p = programa
    End Sub

    <Fact>
    Public Sub Imprime_la_nota_y_guarda_solo_la_primera_impresion()
        p.Posicion("P1")
        Dim ptr As Integer = p.Cuenta("Mesa 1")
        p.Pedir(ptr, "P1")
        Dim nota As String = p.Esperar("P1", "Mesa 1")
        Dim folio As Integer = p.Ejecutar("SELECT PdvCta_ImpNot FROM PdvCta WHERE PdvCta_Con = @p0", ptr)
        Assert.True(folio > 0)
        Assert.Contains("anoml=Tacos al pastor", nota)
        Assert.Contains("anoml=Agua fresca", nota)
        Assert.Contains("aplu=94001", nota)
        Assert.Contains("aplu=91101", nota)
        Assert.Contains("Subtotal: 125.00" & vbLf, nota)
        Assert.Contains("Iva: 20.00" & vbLf, nota)
        Assert.Contains("Total: 130.50" & vbLf, nota)
        Assert.Contains("ImporteLetra: (CIENTO TREINTA PESOS 50/100 M.N.)", nota)
        Assert.Contains("Folio: " & folio & vbLf, nota)
        Assert.Equal("1", p.Ejecutar("SELECT PdvImpTab_Sta FROM PdvImpTab WHERE PdvImpTab_Ptr = @p0", ptr))
        Assert.Equal(145D, CDec(p.Ejecutar("SELECT PdvCta_Sub FROM PdvCta WHERE PdvCta_Con = @p0", ptr)))
        Assert.False(IsDBNull(p.Ejecutar("SELECT PdvCta_FecImp FROM PdvCta WHERE PdvCta_Con = @p0", ptr)))

        ' A reprint keeps the folio and saves nothing again.
        p.Ejecutar("UPDATE PdvCta SET PdvCta_Sub = 999 WHERE PdvCta_Con = @p0", ptr)
        p.Pedir(ptr, "P1")
        Assert.Contains("Folio: " & folio & vbLf, p.Esperar("P1", "Mesa 1", p.Notas("P1", "Mesa 1").Count))
        Assert.Equal(999D, CDec(p.Ejecutar("SELECT PdvCta_Sub FROM PdvCta WHERE PdvCta_Con = @p0", ptr)))
    End Sub

    <Fact>
    Public Sub Sin_numero_de_nota_ni_posicion_aun_imprime()
        Dim ptr As Integer = p.Cuenta("Mesa 2")
        p.Ejecutar("INSERT INTO PdvImpTab (PdvImpTab_Ptr, PdvImpTab_Emp) VALUES (@p0, 'E01')", ptr)
        Assert.Contains("Total: 130.50" & vbLf, p.Esperar("default", "Mesa 2"))
    End Sub

    <Fact>
    Public Sub Nota_consolidada_suma_las_lineas_del_mismo_plu()
        p.Posicion("P3")
        Dim ptr As Integer = p.Cuenta("Mesa 3", lineas:=False)
        p.Linea(ptr, "10001", "Tacos", 1, 50, 8)
        p.Linea(ptr, "10001", "Tacos", 2, 50, 16)
        p.Ejecutar("UPDATE PdvPrm SET PdvPrm_ImpCons = 1")
        Try
            p.Pedir(ptr, "P3")
            Assert.Contains("anoml=Tacos al pastor | avod=. | acan=3.000", p.Esperar("P3", "Mesa 3"))
        Finally
            p.Ejecutar("UPDATE PdvPrm SET PdvPrm_ImpCons = 0")
        End Try
    End Sub

    <Fact>
    Public Sub Bandera_79_imprime_una_copia()
        p.Posicion("P4", 79)
        p.Pedir(p.Cuenta("Mesa 4"), "P4")
        Assert.Contains("Total: 130.50" & vbLf, p.Esperar("P4", "Mesa 4", 1))
    End Sub

    <Fact>
    Public Sub Bandera_62_separa_el_iva_incluido()
        p.Posicion("P5", 62)
        Dim ptr As Integer = p.Cuenta("Mesa 5", lineas:=False)
        p.Linea(ptr, "10001", "Tacos", 1, 116, 0)
        p.Pedir(ptr, "P5")
        Dim nota As String = p.Esperar("P5", "Mesa 5")
        Assert.Contains("Subtotal: 100.00" & vbLf, nota)
        Assert.Contains("ades=IVA | atot=16.00", nota)
        Assert.Contains("Total: 116.00" & vbLf, nota)
    End Sub

    <Fact>
    Public Sub Banderas_7_y_9_agregan_propinas_sugeridas_y_firma()
        p.Posicion("P6", 7, 9)
        p.Pedir(p.Cuenta("Mesa 6"), "P6")
        Dim nota As String = p.Esperar("P6", "Mesa 6")
        Assert.Contains("ades=10%  Bueno | atot=12.50", nota)
        Assert.Contains("ades=20%  Excelente | atot=25.00", nota)
        Assert.Contains("ades=Propina  _______________", nota)
        Assert.Contains("ades=Firma  __________________________________", nota)
    End Sub

    <Fact>
    Public Sub Bandera_22_crea_el_token_y_lo_actualiza_con_el_nuevo_total()
        p.Posicion("P7", 22, 23)
        Dim ptr As Integer = p.Cuenta("Mesa 7")
        p.Pedir(ptr, "P7")
        Dim nota As String = p.Esperar("P7", "Mesa 7")
        Assert.Contains("Token: TOKEN  123456" & vbLf, nota)
        Assert.Matches("acodbar=<[1-9][0-9]* bytes>", nota)
        Assert.Equal(130.5D, CDec(p.Ejecutar("SELECT PdvTkn_ImpGen FROM PdvTkn WHERE PdvTkn_Cta = 'Mesa 7' AND PdvTkn_Can = 1")))

        p.Linea(ptr, "20001", "Agua fresca", 1, 10, 0)
        p.Pedir(ptr, "P7")
        p.Esperar("P7", "Mesa 7", p.Notas("P7", "Mesa 7").Count)
        Assert.Equal(140.5D, CDec(p.Ejecutar("SELECT PdvTkn_ImpGen FROM PdvTkn WHERE PdvTkn_Cta = 'Mesa 7' AND PdvTkn_Can = 2")))
        Assert.Equal(1, CInt(p.Ejecutar("SELECT COUNT(*) FROM PdvTkn WHERE PdvTkn_Cta = 'Mesa 7'")))
    End Sub

End Class
