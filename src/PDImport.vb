' Provides an import plugin object that a host reaches through the ISAFImportExportNET interface
' and the COM ProgId "PDImport_NET.PDImport". The host hands in a callback and reads or replaces a
' parameter set, and it reads a file mask from UIStrings. Construction builds that parameter set
' and resets a family of global code-to-ID dictionaries. Because the dictionaries are globals,
' every instance shares them. The remaining fields hold OleDb reading state, per-document header
' values, per-row values and control flags. Option Compare Text makes the = and Like operators
' case-insensitive, but it does not affect Dictionary or HashSet lookups.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFPluginNET
Imports System.Data.OleDb


<System.Runtime.InteropServices.ProgId("PDImport_NET.PDImport")> _
Partial Public Class PDImport
    Implements ISAFImportExportNET
    ''' <summary>
    ''' The constructor and finalizer never touch these OleDb fields, so they stay Nothing until
    ''' something else in the class assigns them.
    ''' </summary>
    Private mOleDataAdapter As OleDbDataAdapter
    Private DT As DataTable
    Private mCurrentRow As DataRow
    Private mOLEConn As OleDbConnection
    Private mOLECommand As OleDbCommand

    ''' <summary>
    ''' The Callback property is write-only and is the only place this field is set, so the host
    ''' must supply the callback itself.
    ''' </summary>
    Private mCallback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Class_Initialize fills this field, so Properties returns a populated object until the host
    ''' replaces it or Class_Terminate clears it.
    ''' </summary>
    Private mProperties As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

    ''' <summary>
    ''' ImportData sets the flag for a .dbf or .accdb file and clears it for any other.
    ''' </summary>
    Private mUseADO As Boolean
    ''' <summary>
    ''' The host can push a callback in but can never read it back through the interface.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ' The mask text comes from the shared string table via UIStrings.SStr, called with two
            ' empty extra arguments.
            ISAFImportExportNET_ImportFileMask = UIStrings.SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the same object the constructor filled, so host changes are visible here.
    ''' The setter swaps the whole object, and that also discards the NeedLicense entry set in
    ''' Class_Initialize.
    ''' </summary>
    Private Property ISAFImportExportNET_Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()
        ' NeedLicense stores one integer made by a bitwise Or of two attribute flags. Both
        ' attributes are therefore requested together, and a reader must test each bit separately.
        SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAFTypeLibNET.SAFServerAttributeEnum.safLongServerRef Or SAFTypeLibNET.SAFServerAttributeEnum.GetOtherUsers

        '==============================================================
        ' Initializing global variables
        '==============================================================
        ' Global tables for storing IDs of objects
        '--------------------------------------------------------------
        gCurIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        ' Each dictionary is built with OrdinalIgnoreCase, so keys that differ only in letter case
        ' share one entry. Calling Add with such a duplicate throws. Because these are globals
        ' recreated in every constructor, creating a second PDImport wipes the ID tables any
        ' earlier instance had filled.
        gPartnerIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gTaxIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gArticleIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gDepartmentIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gAccountIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gTermPIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gPriceListIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)

        ' There are five KontoReg tables and five KorrespReg tables. They line up one-to-one with
        ' the numbered header fields mKontoReg1..5 and mKorrespReg1..5 and the row fields
        ' mRKontoReg1..5 and mRKorrespReg1..5.
        gKontoReg1IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKontoReg2IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKontoReg3IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKontoReg4IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKontoReg5IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)

        gKorrespReg1IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKorrespReg2IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKorrespReg3IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKorrespReg4IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gKorrespReg5IDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)

        ' These three tables line up with the store, worker and project values held at both header
        ' and row level.
        gStoreIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gWorkerIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        gProjectIDColl = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' The .NET constructor calls Class_Initialize so that the parameter setup and global table
    ''' reset run on every construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    ''' <summary>
    ''' Class_Terminate runs before base finalization. It only releases mProperties and leaves the
    ''' OleDb fields as they are.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Class_Terminate()
        MyBase.Finalize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub


    ''' <summary>
    ''' These fields hold header-level values for the document being built. Most have a row-level
    ''' counterpart whose name starts with mR.
    ''' </summary>
    Private mFileRow As String
    Private mImportType As String
    Private mInvoice As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    Private mBDBookingO As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    Private mDocName As String
    Private mLastSaved As String
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mBDocTypeID As Integer
    Private mBDocSeriesID As Integer

    Private mPartnerName As String
    Private mPartner As String
    Private mPayer As String
    Private mPayerName As String
    Private mWorker As String
    Private mProject As String
    Private mProjectName As String
    Private mDocDate As Date
    Private mDealDate As Date
    Private mAccount As String
    Private mAccountName As String
    Private mTax As String
    Private mTaxAmount As Double
    Private mDocNo As String
    Private mTermPayment As String
    Private mPromptDate As Date
    Private mPenaltyPercent As Double
    Private mPriceList As String
    Private mPriceCut As Double
    Private mCurrency As String
    Private mRate As Double
    Private mDescription As String
    Private mDepartment As String
    Private mDepartmentName As String
    Private mStore As String
    Private mKontoReg1 As String
    Private mKontoReg2 As String
    Private mKontoReg3 As String
    Private mKontoReg4 As String
    Private mKontoReg5 As String
    Private mKorrespReg1 As String
    Private mKorrespReg2 As String
    Private mKorrespReg3 As String
    Private mKorrespReg4 As String
    Private mKorrespReg5 As String
    Private mRefNo As String
    Private mLastDocStr As String
    Private mIsApproximated As Boolean
    Private mAddress1 As String
    Private mAddress2 As String
    Private mRegNo As String
    Private mVatRegNo As String

    ' Info for New partners
    Private mCountry As String
    Private mCustGroup As String
    Private mPayPeriod As String
    Private mClntGroup As String
    Private mInRegionFlow As String


    'Invoice row variables
    '---------------------------------------------------------
    Private mAmount As Decimal
    ''' <summary>
    ''' These row-level values mirror the header fields with an R prefix, such as mRTax against mTax
    ''' and mRAccount against mAccount.
    ''' </summary>
    Private mArticle As String
    Private mArticleName As String
    Private mRTax As String
    Private mRTaxAmount As Double
    Private mRAccount As String
    Private mRAccountName As String
    Private mQuantity As Double
    Private mRDepartment As String
    Private mRDepartmentName As String
    Private mRWorker As String
    Private mRStore As String
    Private mRProject As String
    Private mRProjectName As String
    Private mRKontoReg1 As String
    Private mRKontoReg2 As String
    Private mRKontoReg3 As String
    Private mRKontoReg4 As String
    Private mRKontoReg5 As String
    Private mRKorrespReg1 As String
    Private mRKorrespReg2 As String
    Private mRKorrespReg3 As String
    Private mRKorrespReg4 As String
    Private mRKorrespReg5 As String
    Private mRRetailTax As String
    Private mRRetailAmount As Decimal
    Private mRRetailTaxAmount As Decimal

    ''' <summary>
    ''' mUnitPrice is a Decimal, like mAmount, while mQuantity is a Double, so mixed arithmetic
    ''' between them needs explicit conversion.
    ''' </summary>
    Private mUnitPrice As Decimal
    Private mRealKonto As String
    Private mRealKoht As String
    Private mReatKonto As String
    Private mReatKoht As String
    Private mRSelgitus As String
    Private mSisKuup As Date
    Private mSTLLipp As String
    Private mTellimLipp As String
    Private bJae As Boolean

    Private mLog As String
    '---------------------------------------------------------
    Private bFirstScan As Boolean
    Private mStr As String


    '=========================================================================================
    Private mFields As System.Collections.Generic.Dictionary(Of String, Integer)
    ''' <summary>
    ''' Unlike mFields and the global tables, these sets and maps use the default comparer. Lookups
    ''' in them are therefore case-sensitive despite Option Compare Text.
    ''' </summary>
    Private UCol As System.Collections.Generic.HashSet(Of String)
    Private RCol As System.Collections.Generic.HashSet(Of String)
    Private UFields As System.Collections.Generic.Dictionary(Of String, String)
    Private RFields As System.Collections.Generic.Dictionary(Of String, String)

    '=========================================================================================
    Private bNeedCancel As Boolean
    ''' <summary>
    ''' bSkipAll and bSkipInvoice are separate flags, so skipping the current invoice can be tracked
    ''' apart from skipping everything.
    ''' </summary>
    Private bSkipAll As Boolean
    Private bSkipInvoice As Boolean

    ''' <summary>
    ''' eAction and eBAction hold separate eActions values, one for each of the two object kinds
    ''' kept in mInvoice and mBDBookingO.
    ''' </summary>
    Private eAction As eActions
    Private eBAction As eActions

    Private bCreateBDBookingO As Boolean
    Private bReCreateBDBookingO As Boolean

    Private bFromSourceDoc As Boolean
    Private mGDocRel As SAFTypeLibNET.ISAFObject

    ' Error handling
    '=========================================================================================
    Private bUseAccDB As Boolean
    ''' <summary>
    ''' bErrorOccured is a single flag with no count, so it records only that at least one error
    ''' happened.
    ''' </summary>
    Private bErrorOccured As Boolean

    ''' <summary>
    ''' The partner is held both as the code string mPartner and as this integer ID, matching the
    ''' string-to-integer shape of gPartnerIDColl.
    ''' </summary>
    Private mPartnerID As Integer


End Class
