''' <summary>
''' Program-wide state kept as public module fields, so any code in the project reads and writes
''' them by bare name, with no instance and no locking. The module only declares them, and each one
''' starts at its type's default value.
''' </summary>
Module modVariables
    Public mBolNew As Boolean
    Public bolAut As Boolean
    Public bolError As Boolean

    ''' <summary>
    ''' String fields start as Nothing until something assigns them.
    ''' </summary>
    Public strPathUrl As String
    Public mstrPswSql As String
    Public mPathPdf As String
    Public mPswCap As String
    Public mstrSvrSql As String
    Public strPDFname As String
    Public mImpSvr As String
    Public strBDPdv As String
    Public mstrCnnBDPdv As String
    Public mSvrSmtp As String
    Public mCveSmtp As String
    Public mSegSmtp As String
    Public mPtoSmtp As String
    Public mDeEmi As String
    Public mPswEmi As String
    Public mAsuEmi As String
    Public mMsgEmi As String
    Public mCopia As String
    Public mPac As String
    Public mUsuario As String
    Public mPswUsuario As String
    Public mVecSup As String
    Public mStaFecVta As String
    Public mVecPdv As String
    Public mExhRep As String
    Public strTabPagGrl As String
    Public mForNot As String
    Public strVersionSvr As String
    Public mSuc As String
    Public mSvrCer As String
    Public mSvrRec As String
    Public mCodSeg As String
    Public mMetCanjPun As String
    Public mMetAcumPun As String
    Public strLicSie As String
    Public mSvrRfc As String
    Public modNombreEmpresa As String
    Public mSisAut As String
    Public mSisDem As String

    ''' <summary>
    ''' Integer and Decimal fields start at zero.
    ''' </summary>
    Public mintMin1 As Integer
    Public mintMin2 As Integer
    Public mintBtn As Integer
    Public mPunReq As Integer

    Public mdecTc As Decimal
    Public mdecCobExc As Decimal
    Public mdecCmsGrl As Decimal
    Public mDecVentaTotal As Decimal

    ''' <summary>
    ''' Starts at Date.MinValue until assigned.
    ''' </summary>
    Public mdatFecOpe As Date

    ''' <summary>
    ''' Stays Nothing until a DataView is assigned, so using it earlier throws a
    ''' NullReferenceException.
    ''' </summary>
    Public mDavSuc As DataView
End Module
