Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Prints the order lines in modDataView through Crystal Reports on printer mNomImp, and closes
''' itself.
''' </summary>
Public Class frmImp_ImpComanda
    Inherits System.Windows.Forms.Form

    Private Sub frmImp_ImpComanda_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        Dim rptComanda As New ReportDocument
        Dim dasRep As New DataSet
        Try
            rptComanda.Load(Application.StartupPath & "\crComanda.rpt")
            Agregar_Vista(dasRep, modDataView, "tabCdx")
            rptComanda.SetDataSource(dasRep)
            rptComanda.SetParameterValue("Impresora", mImp)
            rptComanda.PrintOptions.PrinterName = mNomImp
            rptComanda.PrintToPrinter(1, False, 0, 0)
        Finally
            rptComanda.Close()
            Me.Close()
        End Try
    End Sub

End Class
