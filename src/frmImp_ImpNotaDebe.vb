Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Prints the customer's bill through Crystal Reports from the views and fields that Imprimir_Nota
''' leaves in Module1, on the position's bill printer, and closes itself.
''' </summary>
Public Class frmImp_ImpNotaDebe
    Inherits System.Windows.Forms.Form

    Private Sub frmImp_ImpNotaDebe_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        Dim rptNota As New ReportDocument
        Dim dasRep As New DataSet
        Try
            rptNota.Load(Application.StartupPath & "\crNotaDebe.rpt")
            Agregar_Vista(dasRep, modDataView, "tabCdx")
            Agregar_Vista(dasRep, modDataView2, "tabPag")
            Agregar_Vista(dasRep, modDataViewMsg, "tabMsg")
            Agregar_Vista(dasRep, modDataViewProSug, "tabProSug")
            Agregar_Vista(dasRep, modDataViewDsc, "tabDsc")
            Agregar_Vista(dasRep, modDataViewCli, "tabCli")
            Agregar_Vista(dasRep, modDataViewFir, "tabFir")
            Agregar_Vista(dasRep, modDataViewPro, "tabPro")
            Agregar_Vista(dasRep, modDataViewCodbar, "tabCodBar")
            Agregar_Vista(dasRep, modDataViewIva, "tabIva")
            If mdatCodBarW IsNot Nothing Then Agregar_Vista(dasRep, New DataView(mdatCodBarW), "tabCodBarW")
            rptNota.SetDataSource(dasRep)
            rptNota.SetParameterValue("NomEmp", mNomEmp)
            rptNota.SetParameterValue("NomEmpCom", mNomEmpCom)
            rptNota.SetParameterValue("DomEmp", mDomEmp)
            rptNota.SetParameterValue("ColEmp", mColEmp)
            rptNota.SetParameterValue("CiuEmp", mCiuEmp)
            rptNota.SetParameterValue("RfcEmp", mRfcEmp)
            rptNota.SetParameterValue("NomSuc", mNomSuc)
            rptNota.SetParameterValue("Mesero", mAbrNom)
            rptNota.SetParameterValue("Cuenta", mCta)
            rptNota.SetParameterValue("NomCta", mNomCta)
            rptNota.SetParameterValue("Nota", mNumNota)
            rptNota.SetParameterValue("Folio", mImpNot)
            rptNota.SetParameterValue("Articulos", mdecPlus)
            rptNota.SetParameterValue("Subtotal", Format(mdecSub, "#,##0.00"))
            rptNota.SetParameterValue("Iva", Format(mdecIva, "#,##0.00"))
            rptNota.SetParameterValue("TitPro", mTitPro)
            rptNota.SetParameterValue("Propina", Format(mdecPro, "#,##0.00"))
            rptNota.SetParameterValue("PropInc", mPropInc)
            rptNota.SetParameterValue("MsgPro", mMsgPro)
            rptNota.SetParameterValue("Total", Format(mdecTot, "#,##0.00"))
            rptNota.SetParameterValue("Saldo", Format(mdecTotDeb, "#,##0.00"))
            rptNota.SetParameterValue("Dolares", Format(mDecDlls, "#,##0.00"))
            rptNota.SetParameterValue("TipoCambio", Format(mdecTc, "#,##0.00"))
            rptNota.SetParameterValue("ImporteLetra", modImpTxt)
            rptNota.SetParameterValue("Token", mTknCash)
            rptNota.SetParameterValue("LeyendaToken", mLeyTkn)
            rptNota.SetParameterValue("CodigoW", mCodBarW)
            rptNota.PrintOptions.PrinterName = mNomImpNot
            rptNota.PrintToPrinter(1, False, 0, 0)
        Finally
            rptNota.Close()
            Me.Close()
        End Try
    End Sub

End Class
