''' <summary>
''' The bill job through the running program: a request queued in PdvImpTab is printed on the
''' request position's printer by the next tick of Timer1.
''' </summary>
<Collection("Programa")>
Public Class NotasTests
    ''' <summary>
    ''' One running program shared by the whole collection; tests keep apart by their own position
    ''' keys and account names, and restore any global parameter they change.
    ''' </summary>
    Private ReadOnly p As Programa

    Public Sub New(ByVal programa As Programa)
        p = programa
    End Sub

    <Fact>
    Public Sub Imprime_la_nota_y_guarda_solo_la_primera_impresion()
        ' Without flags, position P1 prints on printer P1, the spool file that Esperar reads.
        p.Posicion("P1")
        Dim ptr As Integer = p.Cuenta("Mesa 1")
        p.Pedir(ptr, "P1")
        Dim nota As String = p.Esperar("P1", "Mesa 1")
        ' The folio is the number kept on the account at its first print, so it must already be
        ' set.
        Dim folio As Integer = p.Ejecutar("SELECT PdvCta_ImpNot FROM PdvCta WHERE PdvCta_Con = @p0", ptr)
        Assert.True(folio > 0)
        Assert.Contains("anoml=Tacos al pastor", nota)
        Assert.Contains("anoml=Agua fresca", nota)
        Assert.Contains("aplu=94001", nota)
        Assert.Contains("aplu=91101", nota)
        ' Figures from Cuenta: lines of 100 and 25 give 125.00, their taxes of 16 and 4 give
        ' 20.00, and 145 less the 14.50 discount gives 130.50.
        Assert.Contains("Subtotal: 125.00" & vbLf, nota)
        Assert.Contains("Iva: 20.00" & vbLf, nota)
        Assert.Contains("Total: 130.50" & vbLf, nota)
        Assert.Contains("ImporteLetra: (CIENTO TREINTA PESOS 50/100 M.N.)", nota)
        Assert.Contains("Folio: " & folio & vbLf, nota)
        Assert.Equal("1", p.Ejecutar("SELECT PdvImpTab_Sta FROM PdvImpTab WHERE PdvImpTab_Ptr = @p0", ptr))
        ' The stored subtotal is 145, the lines plus their tax.
        Assert.Equal(145D, CDec(p.Ejecutar("SELECT PdvCta_Sub FROM PdvCta WHERE PdvCta_Con = @p0", ptr)))
        Assert.False(IsDBNull(p.Ejecutar("SELECT PdvCta_FecImp FROM PdvCta WHERE PdvCta_Con = @p0", ptr)))

        ' A reprint keeps the folio and saves nothing again.
        p.Ejecutar("UPDATE PdvCta SET PdvCta_Sub = 999 WHERE PdvCta_Con = @p0", ptr)
        p.Pedir(ptr, "P1")
        ' Passing the count already printed makes Esperar wait for the reprint instead of
        ' returning the first bill.
        Assert.Contains("Folio: " & folio & vbLf, p.Esperar("P1", "Mesa 1", p.Notas("P1", "Mesa 1").Count))
        Assert.Equal(999D, CDec(p.Ejecutar("SELECT PdvCta_Sub FROM PdvCta WHERE PdvCta_Con = @p0", ptr)))
    End Sub

    <Fact>
    Public Sub Sin_numero_de_nota_ni_posicion_aun_imprime()
        Dim ptr As Integer = p.Cuenta("Mesa 2")
        ' Only account and employee are queued, leaving note number and position empty; the bill
        ' then goes to printer default.
        p.Ejecutar("INSERT INTO PdvImpTab (PdvImpTab_Ptr, PdvImpTab_Emp) VALUES (@p0, 'E01')", ptr)
        Assert.Contains("Total: 130.50" & vbLf, p.Esperar("default", "Mesa 2"))
    End Sub

    <Fact>
    Public Sub Nota_consolidada_suma_las_lineas_del_mismo_plu()
        p.Posicion("P3")
        Dim ptr As Integer = p.Cuenta("Mesa 3", lineas:=False)
        ' Two lines of the same PLU, quantities 1 and 2, must come out as one line of 3.000.
        p.Linea(ptr, "10001", "Tacos", 1, 50, 8)
        p.Linea(ptr, "10001", "Tacos", 2, 50, 16)
        ' The update has no WHERE and touches every parameter row, so the Finally turns
        ' consolidation off again for the other tests.
        p.Ejecutar("UPDATE PdvPrm SET PdvPrm_ImpCons = 1")
        Try
            p.Pedir(ptr, "P3")
            Assert.Contains("anoml=Tacos al pastor | avod=. | acan=3.000", p.Esperar("P3", "Mesa 3"))
        Finally
            p.Ejecutar("UPDATE PdvPrm SET PdvPrm_ImpCons = 0")
        End Try
    End Sub

    <Fact>
    Public Sub Bandera_79_imprime_una_copia_solo_en_su_posicion()
        p.Posicion("P4", 79)
        p.Pedir(p.Cuenta("Mesa 4"), "P4")
        ' A previous count of 1 waits for a second bill of Mesa 4, the copy that flag 79 adds.
        Assert.Contains("Total: 130.50" & vbLf, p.Esperar("P4", "Mesa 4", 1))
        p.Posicion("P12")
        p.Pedir(p.Cuenta("Mesa 15"), "P12")
        p.Esperar("P12", "Mesa 15")
        ' A later bill marks the end of the previous one's copies.
        p.Pedir(p.Cuenta("Mesa 16"), "P12")
        p.Esperar("P12", "Mesa 16")
        ' P12 lacks flag 79, so Mesa 15 has a single bill.
        Assert.Single(p.Notas("P12", "Mesa 15"))
    End Sub

    <Fact>
    Public Sub Bandera_2_imprime_el_nombre_comercial_solo_en_su_posicion()
        p.Posicion("P13", 2)
        p.Ejecutar("UPDATE PdvPos SET PdvPos_NomCom = 'Portal Express' WHERE PdvPos_Cve = 'P13'")
        p.Pedir(p.Cuenta("Mesa 17"), "P13")
        ' With flag 2 the position's own trade name replaces the usual one, which P14 still
        ' prints.
        Assert.Contains("NomEmpCom: Portal Express" & vbLf, p.Esperar("P13", "Mesa 17"))
        p.Posicion("P14")
        p.Pedir(p.Cuenta("Mesa 18"), "P14")
        Assert.Contains("NomEmpCom: El Portal" & vbLf, p.Esperar("P14", "Mesa 18"))
    End Sub

    <Fact>
    Public Sub Bandera_62_separa_el_iva_incluido()
        p.Posicion("P5", 62)
        Dim ptr As Integer = p.Cuenta("Mesa 5", lineas:=False)
        ' One line of 116 with no tax: flag 62 splits it as 116 / 1.16 = 100.00 plus 16.00 IVA.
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
        ' Suggestions are taken on the 125.00 subtotal: 10% is 12.50 and 20% is 25.00.
        Assert.Contains("ades=10%  Bueno | atot=12.50", nota)
        Assert.Contains("ades=20%  Excelente | atot=25.00", nota)
        Assert.Contains("ades=Propina  _______________", nota)
        Assert.Contains("ades=Firma  __________________________________", nota)
        ' Flag 35 figures them on this bill's balance due, 60.00.
        p.Posicion("P15", 7, 35)
        Dim ptr As Integer = p.Cuenta("Mesa 19")
        ' Cutting the payment from 130.50 to 70.50 leaves that balance; Ext is set alike because
        ' this payment is not a 94 discount.
        p.Ejecutar("UPDATE PdvPag SET PdvPag_Imp = 70.5, PdvPag_Ext = 70.5 WHERE PdvPag_Ptr = @p0 AND PdvPag_Plu = '91101'", ptr)
        p.Pedir(ptr, "P15")
        nota = p.Esperar("P15", "Mesa 19")
        Assert.Contains("Saldo: 60.00" & vbLf, nota)
        Assert.Contains("ades=10%  Bueno | atot=6.00", nota)
    End Sub

    <Fact>
    Public Sub Error_de_una_solicitud_queda_en_la_bitacora()
        ' A pending token with no code fails the QR code of flag 23.
        File.Delete(p.Bitacora)
        p.Posicion("P16", 22, 23)
        p.Ejecutar("INSERT INTO PdvTkn (PdvTkn_Cta, PdvTkn_ImpGen, PdvTkn_Can, PdvTkn_Sta) VALUES ('Mesa 20', 130.5, 1, '0')")
        p.Pedir(p.Cuenta("Mesa 20"), "P16")
        ' Waiting for another position's bill shows the timer went on after the failure; the log
        ' is read only then.
        p.Posicion("P17")
        p.Pedir(p.Cuenta("Mesa 21"), "P17")
        p.Esperar("P17", "Mesa 21")
        Assert.Contains("ERROR Imprimir_Notas - ", File.ReadAllText(p.Bitacora))
    End Sub

    <Fact>
    Public Sub Bandera_22_crea_el_token_y_lo_actualiza_con_el_nuevo_total()
        p.Posicion("P7", 22, 23)
        Dim ptr As Integer = p.Cuenta("Mesa 7")
        p.Pedir(ptr, "P7")
        Dim nota As String = p.Esperar("P7", "Mesa 7")
        ' Flag 22 puts the token on the bill and flag 23 its QR image, reported only by its byte
        ' count.
        Assert.Contains("Token: TOKEN  123456" & vbLf, nota)
        Assert.Matches("acodbar=<[1-9][0-9]* bytes>", nota)
        ' The first print creates the token with the bill's total and a count of 1.
        Assert.Equal(130.5D, CDec(p.Ejecutar("SELECT PdvTkn_ImpGen FROM PdvTkn WHERE PdvTkn_Cta = 'Mesa 7' AND PdvTkn_Can = 1")))

        p.Linea(ptr, "20001", "Agua fresca", 1, 10, 0)
        p.Pedir(ptr, "P7")
        p.Esperar("P7", "Mesa 7", p.Notas("P7", "Mesa 7").Count)
        ' Adding 10 made the total 140.50; the same token takes it and its count rises to 2, with
        ' no second row.
        Assert.Equal(140.5D, CDec(p.Ejecutar("SELECT PdvTkn_ImpGen FROM PdvTkn WHERE PdvTkn_Cta = 'Mesa 7' AND PdvTkn_Can = 2")))
        Assert.Equal(1, CInt(p.Ejecutar("SELECT COUNT(*) FROM PdvTkn WHERE PdvTkn_Cta = 'Mesa 7'")))
    End Sub

    <Fact>
    Public Sub Empleado_con_bandera_59_imprime_cada_cuenta_nueva_una_sola_vez()
        p.Posicion("P8")
        Dim primera As Integer = p.Cuenta("Mesa 8")
        ' E59 is created at start with flags 53 and 59, so its requests follow that employee's
        ' rule.
        p.Pedir(primera, "P8", "E59")
        p.Esperar("P8", "Mesa 8")
        p.Pedir(p.Cuenta("Mesa 9"), "P8", "E59")
        p.Esperar("P8", "Mesa 9")
        Dim impresas As Integer = p.Notas("P8", "Mesa 8").Count
        ' Mesa 8 is asked again, then a new account; once Mesa 10 is printed, the repeat request
        ' has had its turn.
        p.Pedir(primera, "P8", "E59")
        p.Pedir(p.Cuenta("Mesa 10"), "P8", "E59")
        p.Esperar("P8", "Mesa 10")
        ' No further bill for Mesa 8: each new account of this employee prints once.
        Assert.Equal(impresas, p.Notas("P8", "Mesa 8").Count)
    End Sub

    <Fact>
    Public Sub Descuento_con_bandera_38_da_el_mismo_total()
        p.Posicion("P9")
        ' overlay writes 1 at character 38 of the flag vector in every parameter row; the Finally
        ' writes 0 back.
        p.Ejecutar("UPDATE PdvPrm SET PdvPrm_Vec = overlay(PdvPrm_Vec placing '1' from 38 for 1)")
        Try
            p.Pedir(p.Cuenta("Mesa 11"), "P9")
            Dim nota As String = p.Esperar("P9", "Mesa 11")
            ' With flag 38 the tax drops by the discount's 10% share (14.50 of 145), 20.00 to
            ' 18.00, while the total stays 130.50.
            Assert.Contains("Iva: 18.00" & vbLf, nota)
            Assert.Contains("Total: 130.50" & vbLf, nota)
        Finally
            p.Ejecutar("UPDATE PdvPrm SET PdvPrm_Vec = overlay(PdvPrm_Vec placing '0' from 38 for 1)")
        End Try
    End Sub

    <Fact>
    Public Sub Linea_de_bascula_imprime_cantidad_cero()
        p.Posicion("P10")
        Dim ptr As Integer = p.Cuenta("Mesa 12", lineas:=False)
        ' A weighed line, SKU 2000123 and 1.25 units, prints its quantity as 0.
        p.Linea(ptr, "20001", "Queso", 1.25D, 80, 0, "2000123")
        p.Pedir(ptr, "P10")
        Assert.Contains("| acan=0 |", p.Esperar("P10", "Mesa 12"))
    End Sub

    <Fact>
    Public Sub Articulo_por_tiempo_se_cobra_y_no_detiene_la_siguiente_solicitud()
        p.Posicion("P11")
        ' PLU 30001 carries flag 25 and prices 50, 60 and 1, which the timed charge uses.
        p.Ejecutar("INSERT INTO PdvPlu (PdvPlu_Cve, PdvPlu_NomL, PdvPlu_NomC, PdvPlu_Vec, PdvPlu_Pre1, PdvPlu_Pre2, PdvPlu_Pre3) " &
                   "VALUES ('30001', 'Mesa de billar', 'Billar', @p0, 50, 60, 1)", Programa.Vector(25))
        Dim billar As Integer = p.Cuenta("Mesa 13", lineas:=False)
        p.Linea(billar, "30001", "Billar", 1, 0, 0)
        ' Backdating the line by 75 minutes fixes the elapsed time the charge is figured on.
        p.Ejecutar("UPDATE PdvCdx SET PdvCdx_Fec = now() - interval '75 minutes' WHERE PdvCdx_Ptr = @p0", billar)
        Dim siguiente As Integer = p.Cuenta("Mesa 14")
        p.Ejecutar("INSERT INTO PdvImpTab (PdvImpTab_Ptr, PdvImpTab_Not, PdvImpTab_Pos, PdvImpTab_Emp) VALUES (@p0, '1', 'P11', 'E01'), (@p1, '1', 'P11', 'E01')", billar, siguiente)
        Assert.Contains("Total: 130.50" & vbLf, p.Esperar("P11", "Mesa 14"))
        ' 50 for the first 60 minutes, then 1 a minute.
        Assert.InRange(CDec(p.Ejecutar("SELECT PdvCdx_Uni FROM PdvCdx WHERE PdvCdx_Ptr = @p0", billar)), 65D, 66D)
        ' Neither account is left without a print date, so the timed one printed as well.
        Assert.Equal(0, CInt(p.Ejecutar("SELECT COUNT(*) FROM PdvCta WHERE PdvCta_Con IN (@p0, @p1) AND PdvCta_FecImp IS NULL", billar, siguiente)))
    End Sub

End Class
