Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Threading

''' <summary>
''' Starts ImpPdv.exe as the start command does (its timer prints what is queued) and reaches it
''' through the database, by way of the SQL Server stand-in, and through the Crystal spool.
''' </summary>
Public Class Programa
    Implements IDisposable

    Public ReadOnly Spool As String = Path.Combine(Path.GetTempPath(), "imppdv-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The program's error log, on the "drive" of its folder.</summary>
    Public ReadOnly Bitacora As String
    Private ReadOnly cadena As String
    Private ReadOnly proceso As Process

    Public Sub New()
        Dim exe As String = New Uri(GetType(ImpPdv.claseImporteAtexto).Assembly.CodeBase).LocalPath
        Dim ajustes = CType(ConfigurationManager.OpenExeConfiguration(exe).GetSection("applicationSettings/ImpPdv.My.MySettings"), ClientSettingsSection)
        Dim valor = Function(n As String) ajustes.Settings.Get(n).Value.ValueXml.InnerText
        cadena = "Data Source=" & valor("SvrSql") & "," & valor("PtoSql") & ";Initial Catalog=" & valor("BDPdv") & ";User ID=sa;Password=" & valor("PswSql")
        ' The program reads its employees once, at start.
        Ejecutar("INSERT INTO PdvEmp VALUES ('E59', 'Luis Perez', 'Luis', @p0)", Vector(53, 59))
        Dim carpeta As String = Path.GetDirectoryName(exe)
        Bitacora = Path.Combine(carpeta.Substring(0, 2), "SierraDocs", "Pdv", "Bitacora_SvrCmd.log")
        Dim inicio As New ProcessStartInfo("mono", "ImpPdv.exe") With {.WorkingDirectory = carpeta, .UseShellExecute = False}
        inicio.EnvironmentVariables("IMPPDV_SPOOL") = Spool
        inicio.EnvironmentVariables("MONO_IOMAP") = "all"
        proceso = Process.Start(inicio)
    End Sub

    Public Function Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Using cnn As New SqlConnection(cadena), cmd As New SqlCommand(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cnn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A flag vector of 100 with "1" at the given positions.</summary>
    Public Shared Function Vector(ByVal ParamArray posiciones() As Integer) As String
        Dim letras As Char() = StrDup(100, "0").ToCharArray()
        For Each p As Integer In posiciones
            letras(p - 1) = "1"c
        Next
        Return New String(letras)
    End Function

    ''' <summary>A position that prints its bills on a printer of its own name.</summary>
    Public Sub Posicion(ByVal cve As String, ByVal ParamArray banderas() As Integer)
        Ejecutar("INSERT INTO PdvPos VALUES (@p0, @p0, '', @p1, @p0)", cve, Vector(banderas))
    End Sub

    ''' <summary>An open account with two lines (125.00 and 20.00 tax), a discount of 14.50 and a payment.</summary>
    Public Function Cuenta(ByVal nombre As String, Optional ByVal emp As String = "E01", Optional ByVal lineas As Boolean = True) As Integer
        Dim ptr As Integer = Ejecutar("INSERT INTO PdvCta (PdvCta_Cta, PdvCta_Pos, PdvCta_Emp, PdvCta_Nom) VALUES (@p0, '01', @p1, @p0) RETURNING PdvCta_Con", nombre, emp)
        If lineas Then
            Linea(ptr, "10001", "Tacos al pastor", 2, 50, 16)
            Linea(ptr, "20001", "Agua fresca", 1, 25, 4)
            Pago(ptr, "94001", 14.5)
            Pago(ptr, "91101", 130.5)
        End If
        Return ptr
    End Function

    Public Sub Linea(ByVal ptr As Integer, ByVal plu As String, ByVal nombre As String, ByVal can As Decimal, ByVal uni As Decimal, ByVal iva As Decimal, Optional ByVal sku As String = "")
        Ejecutar("INSERT INTO PdvCdx (PdvCdx_Ptr, PdvCdx_Plu, PdvCdx_NomL, PdvCdx_NomC, PdvCdx_Can, PdvCdx_Uni, PdvCdx_Sub, PdvCdx_Iva, PdvCdx_Sku) " &
                 "VALUES (@p0, @p1, @p2, @p2, @p3, @p4, @p5, @p6, @p7)", ptr, plu, nombre, can, uni, can * uni, iva, sku)
    End Sub

    Public Sub Pago(ByVal ptr As Integer, ByVal plu As String, ByVal imp As Decimal)
        Ejecutar("INSERT INTO PdvPag (PdvPag_Ptr, PdvPag_Plu, PdvPag_Imp, PdvPag_Ext) VALUES (@p0, @p1, @p2, @p3)", ptr, plu, imp, If(plu.StartsWith("94"), -imp, imp))
    End Sub

    Public Sub Pedir(ByVal ptr As Integer, ByVal pos As String, Optional ByVal emp As String = "E01")
        Ejecutar("INSERT INTO PdvImpTab (PdvImpTab_Ptr, PdvImpTab_Not, PdvImpTab_Pos, PdvImpTab_Emp) VALUES (@p0, '1', @p1, @p2)", ptr, pos, emp)
    End Sub

    ''' <summary>Every bill printed so far on that printer for the account.</summary>
    Public Function Notas(ByVal impresora As String, ByVal cuenta As String) As List(Of String)
        Dim archivo As String = Path.Combine(Spool, impresora & ".txt")
        If Not File.Exists(archivo) Then Return New List(Of String)
        Return File.ReadAllText(archivo).Split({"=== crNotaDebe"}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(n) n.Contains(vbLf & "Cuenta: " & cuenta & vbLf) AndAlso n.Contains("=== end")).ToList()
    End Function

    ''' <summary>Waits for a bill of the account beyond the "previas" already printed; returns the last.</summary>
    Public Function Esperar(ByVal impresora As String, ByVal cuenta As String, Optional ByVal previas As Integer = 0) As String
        For intento As Integer = 1 To 150
            Dim hechas = Notas(impresora, cuenta)
            If hechas.Count > previas Then Return hechas.Last()
            Thread.Sleep(200)
        Next
        Throw New TimeoutException("No bill for " & cuenta & " on " & impresora)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proceso.HasExited Then proceso.Kill()
    End Sub
End Class

<CollectionDefinition("Programa")>
Public Class ColeccionPrograma
    Implements ICollectionFixture(Of Programa)
End Class
