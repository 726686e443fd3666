' Stand-in for Crystal Reports' ReportDocument, which can't be had here. It keeps only the members
' that ImpPdv's print forms call. A printer is a device, so printing writes the report's values and
' tables as text, appended to a spool file named after the printer, in the folder that the
' IMPPDV_SPOOL environment variable names (else "spool" under the working folder).
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class PrintOptions
        Public Property PrinterName As String = ""
    End Class

    Public Class ReportDocument
        Implements IDisposable

        Private ReadOnly _valores As New List(Of KeyValuePair(Of String, Object))
        Private _datos As DataSet
        Public ReadOnly Property FileName As String = ""
        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Sub Load(ByVal filename As String)
            _FileName = filename
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            _datos = dataSet
        End Sub

        Public Sub SetParameterValue(ByVal name As String, ByVal val As Object)
            _valores.Add(New KeyValuePair(Of String, Object)(name, val))
        End Sub

        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            Dim sb As New StringBuilder
            For copia As Integer = 1 To nCopies
                sb.AppendLine("=== " & Path.GetFileNameWithoutExtension(FileName) & " " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                For Each par In _valores
                    sb.AppendLine(par.Key & ": " & Convert.ToString(par.Value))
                Next
                If _datos IsNot Nothing Then
                    For Each tabla As DataTable In _datos.Tables
                        sb.AppendLine("[" & tabla.TableName & "]")
                        For Each fila As DataRow In tabla.Rows
                            Dim campos As New List(Of String)
                            For Each col As DataColumn In tabla.Columns
                                If TypeOf fila(col) Is Byte() Then
                                    campos.Add(col.ColumnName & "=<" & CType(fila(col), Byte()).Length & " bytes>")
                                Else
                                    campos.Add(col.ColumnName & "=" & Convert.ToString(fila(col)).Trim())
                                End If
                            Next
                            sb.AppendLine("  " & String.Join(" | ", campos))
                        Next
                    Next
                End If
                sb.AppendLine("=== end")
            Next
            Dim carpeta As String = If(Environment.GetEnvironmentVariable("IMPPDV_SPOOL"), "spool")
            Directory.CreateDirectory(carpeta)
            Dim nombre As String = PrintOptions.PrinterName
            For Each c As Char In Path.GetInvalidFileNameChars()
                nombre = nombre.Replace(c, "_"c)
            Next
            If nombre = "" Then nombre = "default"
            File.AppendAllText(Path.Combine(carpeta, nombre & ".txt"), sb.ToString())
        End Sub

        Public Sub Close()
            _valores.Clear()
            _datos = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
