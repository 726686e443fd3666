' Holds the program's shared state as public module fields, such as connection and server strings,
' printer and company data, running sale totals, and the DataViews and DataTables that other code
' loads. It also has two helpers. A module's members are shared and reachable without
' qualification, so any code in the project reads and writes these fields directly. Nothing here
' initialises them or enforces a call order, so each value is whatever the last writer left.
' PreparaStr turns a value into a quoted SQL literal, and Agregar_Vista copies a loaded view into
' a report DataSet under a chosen table name.
Imports System.Data.SqlClient
Imports System.io
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Module Module1
    Public mdatCodBarW As DataTable
    ''' <summary>
    ''' These start at 1024 by 768 and keep those values until other code overwrites them.
    ''' </summary>
    Public mWidht As Integer = 1024
    Public mHeight As Integer = 768
    Public mResolucion As String
    Public mRes As Integer
    '************************************************************************
    '************************************************************************
    Public modstrBDPdv, modPswSql, modstrcnnBDPdv, modstrcnnBDVip, mCnxBdVip, modSvrSql As String
    Public mImp, mNomImp, mVecImp As String
    Public modSvrPos, mAutPdv, mServerPos As String
    Public modRep, mintComp, mTel As Integer
    Public mintFmt, mintMin, mintMaxImp, mTip, mCre As Integer
    ''' <summary>
    ''' A view created with New has no Table until one is assigned, and Agregar_Vista treats that
    ''' state as not loaded.
    ''' </summary>
    Public modDataViewMsg As New DataView
    Public modDataViewDsc As New DataView
    Public modDataViewPro As New DataView
    Public modDataViewIva As New DataView
    Public mDavEmp As New DataView
    Public mDavPos As New DataView
    Public modDataViewProSug As New DataView
    Public modDataViewFir As New DataView
    Public modDataViewCodbar As New DataView
    Public modDataView2 As New DataView
    Public mdavPrg As New DataView
    Public mdavImp As New DataView
    Public modDataViewCla As New DataView
    ''' <summary>
    ''' Declared without New, so this stays Nothing until assigned; Agregar_Vista skips a Nothing
    ''' view as well.
    ''' </summary>
    Public modDataViewCli As DataView
    Public modDataViewEys As New DataView
    Public modDataViewCan As New DataView
    Public modDataView As DataView
    Public modDataViewAnv As New DataView
    Public modDataViewSalCer As New DataView
    Public modDataViewTcr As New DataView
    Public modDataViewCdx As New DataView
    Public mDavTpo As DataView
    Public modDataViewSalPun As New DataView
    Public mstrEnv, mstrEnvCta As String
    Public mMsgDup, mMsgKon, mNomCta As String
    Public mVecPdv, mCli As String
    Public mVecPos, mNomRep, mForNot As String
    Public mCta, mEmp As String, mNomEmpC, mNomEmpL As String
    

    Public mPer, mNumNota, mPos, mExhRep As String
    Public mNomImpCom As String
    Public mVendedor, mNomImpNot, mVecCli, mNomSuc, mSuc As String
    ''' <summary>
    ''' By the comma-list rule, mLic is String while mDecDlls, mdecCamDl and mdecTc are all Decimal.
    ''' </summary>
    Public mLic As String, mDecDlls, mdecCamDl, mdecTc As Decimal
    Public mBolStaNR As Boolean, mNomEmp, mDomEmp, mColEmp As String
    Public mCiuEmp, mRfcEmp, mNomEmpCom, mstrFolio As String
    Public mPathPdf, mTknCash As String, mLeyTkn As String
    '************************************************************************
    '************************************************************************
    Public mMsgPro, modImpTxt, mTitPro As String
    Public mdecCam, mdecSub, mdecIva, mdecTot, mdecPro, mdecTotDeb As Decimal, mdecPlus As Decimal
    Public decSub, mPorIva As Decimal, mImpNot As Integer, mVecEmp, strDesFir As String
    Public mPropInc, mPro As String, mMsgCopCli As String, mNot As Integer
    Public mPtr, mFir, mImpCons, mBasman, mintMsgAut, mNumNotas, mBtnSalir As Integer
    Public mBtnImpTod, mTit, mRepAc, mSec As Integer, mintMin1, mintMin2, mPunReq, mCanPes As Integer
    Public mPswEmp, mPswIng, mTur, mCodBar As String, mSku, mUpc, mNomCli, mNum, mDes, mNomProL As String
    Public mEmail, mCodBarW, mPs1, mPs2, mPs3, mPs4, mPs5, mNota, mVecPlu As String
    Public mTarjPun, mMsg1, mMsg1Aut, mNumCer, mPlu, mNumCert, mAbrNom, mAbr, mLoc, mHorImp, mFecImp As String
    Public mBolNotAsig As Boolean, mdecImp As Decimal, mdecSalAnt, mMaxCre, mdecTotCta As Decimal
    Public mdatCla, mdatCodBar, mdatCodBarQ, mdatProSug, mdatCli, mdatTcr, mdatSalCer, mdatSalPun, mdatCdx, mdatDoc As DataTable
    Public mdecPro929, mdecCamMn, mPre As Decimal, mVen, mNomVen, mCertificado, mSaldo, mPuntos, mFuente, mEmp5, mNom5, mCajPro As String
    Public mTkt As Integer, mPtrUltCtaSel As String, mNumTc, mNomTc, mExpTc As String, mStaFecVta As String
    Public mCodSeg, mMetCanjPun, mMetAcumPun As String, mAlm, mNomAlm As String, mCnxBdCxc, mCnxBdOpe, mCnxBdWeb As Integer
    Public mIntNum, mSoloEnv As Integer, mWeb, mWebOri As Integer, modVersionSoftware As String, modNombreEmpresa As String
    Public mRep, mImpSvr, mDesPlu As String
    Public mdecCmsGrl, mdecCms1, mdecCms2, mdecCms3, mdecCmsDsc, mdecSalCert, mdecSalPunt, mdecCort, mDisp, mdecCmbCub, mdecCms As Decimal
    Public mdecEntEfe, mdecSalEfe, mdecEfeCob As Decimal, mdecSiCert, mdecConCert, mdecSfCert, mdecSfPun As Decimal
    Public mdecProTar, mdecProInc, mdecProCre, mdecProCer, mdecProCua, mdecImpTc, mdecAmtTc, mdecTipTc As Decimal
    Public mdatFecVta As Date, mCodBarQ, mFec, mQRCode, mVecSup As String

    '------------------------------------------------------------------------------
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' The value as a SQL literal: in quotes, inner quotes doubled, numbers with a decimal point.
    ''' </summary>
    Public Function PreparaStr(ByVal valor As Object) As String
        ' InvariantCulture keeps the result the same on any machine culture: 12.5D becomes '12.5'
        ' rather than a comma form, and O'Brien becomes 'O''Brien'.
        Return "'" & Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Adds a copy of the view's visible rows to the report's data under strNom. A view that was
    ''' never loaded adds nothing.
    ''' </summary>
    Public Sub Agregar_Vista(ByVal dasRep As DataSet, ByVal dav As DataView, ByVal strNom As String)
        ' ToTable copies the visible rows in the view's current sort order into a new table named
        ' strNom, so later changes to the view do not reach the report. Tables.Add throws if the
        ' DataSet already has a table with that name, so each call on one DataSet needs a distinct
        ' strNom.
        If dav IsNot Nothing AndAlso dav.Table IsNot Nothing Then dasRep.Tables.Add(dav.ToTable(strNom))
    End Sub

End Module
