' Holds the plugin's user-interface texts in English, Estonian and Russian and returns them by
' identifier for the current language. LoadSAFStrings must run before SStr, because it creates the
' shared two-dimensional array and fills one row per enum entry through Map_Str. Map_Str copies
' the English text into any language column left empty. SStr reads the cell for gSAFLanguage,
' falls back to English when that cell is empty, and replaces each %s marker with an optional
' argument, in order.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET

Module UIStrings
    ''' <summary>
    ''' Row identifiers for the text table; str_First and str_Last are bound markers that SStr
    ''' rejects, and every entry between them is given text in LoadSAFStrings.
    ''' </summary>
    Public Enum safStrings
        str_First

        str_ImportOK
        strFileMask
        str52FileMask
        strBDFileMask
        str_DBFFileMask

        str_ImportBank
        str_Date
        str_Added
        str_row
        str_ErrDataError
        str_ErrExportCodesNotFound
        str_ErrInvalidTableFormat
        str_ErrInsertRecord
        str_ErrInvalidBounds
        str_ErrInvalidType
        str_ErrInvalidTypeB
        str_ErrNoCorrectRows

        str_ErrTaxPercent
        str_ErrDocDate
        str_ErrPartnerCode
        str_ErrArticleCode
        str_ErrAmountIsEmpty
        str_ErrQuantityIsEmpty
        str_ErrQuantityAmountIsEmpty
        str_ErrRefNoEmpty
        str_ErrDocNoEmpty
        '23.01.2012 BMP2138
        str_ErrAdd
        str_ErrTaxMissing
        str_ErrCurrencyMissing
        str_ErrSameDocNo
        str_ErrUnit

        str_ErrMissing
        str_ErrSeveralCodes
        str_FieldMissing

        str_CheckResults
        str_ImportResults
        str_DocumentExists
        str_Add
        str_Skip
        str_AddAll
        str_SkipAll
        str_RecreateBDBookingO 'change booking date for current booking order
        str_RecreateBDBookingOAll 'change booking date for all booking orders

        str_Canceled
        str_Skipped

        str_ErrOpenFile
        str_ErrLogQuestion
        str_Last
    End Enum

    ' функциональные переменные
    Public gSAFLanguage As SAFLanguageEnum

    ' массив текстов с разными языками
    Dim strArray(,) As String

    Sub LoadSAFStrings()
        ' Rows run from 0 to str_Last and columns up to the Russian language value, so every enum
        ' entry has a row; being a ReDim without Preserve, calling this again discards all earlier
        ' text.
        ReDim strArray(safStrings.str_Last, SAFLanguageEnum.safSAFLanguage_Russian)

        ' No call passes a Russian text, so Map_Str fills the Russian column with the English text
        ' for every entry.
        Call Map_Str(safStrings.str_ImportOK, "Data imported successfully", "Andmete import õnnestus")
        ' Each %s marker is filled by an SStr argument in order; with a single argument only the
        ' first marker is replaced and the rest disappear, because SStr adds nothing for markers
        ' beyond the argument count.
        Call Map_Str(safStrings.strFileMask, "PDImport invoices file (*%s.txt;*%s.dbf;*%s.csv;*%s.accdb)|*%s.txt;*%s.dbf;*%s.csv;*%s.accdb", "PDImport arvete fail (*%s.txt;*%s.dbf;*%s.csv;*%s.accdb)|*%s.txt;*%s.dbf;*%s.csv;*%s.accdb")
        Call Map_Str(safStrings.str52FileMask, "PDImport invoices file (*%s.txt)|*%s.txt", "PDImport arvete fail (*%s.txt)|*%s.txt")
        Call Map_Str(safStrings.strBDFileMask, "PDImport file (*%s.dbf;*%s.txt;*%s.csv)|*%s.dbf;*%s.txt;*%s.csv", "PDImport fail (*%s.dbf;*%s.txt;*%s.csv)|*%s.dbf;*%s.txt;*%s.csv")
        Call Map_Str(safStrings.str_DBFFileMask, "SAF 5.2 file (K*%s.dbf)|K*%s.dbf", "SAF 5.2 fail (K*%s.dbf)|K*%s.dbf")

        Call Map_Str(safStrings.str_row, "Row:", "Rida:")
        Call Map_Str(safStrings.str_ImportBank, "Import Bank Documents...", "Pangadokumentide import...")
        Call Map_Str(safStrings.str_Date, "Date", "Kuupäev")
        Call Map_Str(safStrings.str_Added, "Added", "Lisatud")
        Call Map_Str(safStrings.str_Canceled, "Import canceled", "Import katkestatud")
        Call Map_Str(safStrings.str_Skipped, "Skipped", "Vahele jäetud")
        Call Map_Str(safStrings.str_DocumentExists, "Document already exists", "Dokument juba olemas")

        Call Map_Str(safStrings.str_Add, "Add", "Lisa")
        Call Map_Str(safStrings.str_AddAll, "Add all", "Lisa kõik")
        Call Map_Str(safStrings.str_Skip, "Skip", "Jäta vahele")
        Call Map_Str(safStrings.str_SkipAll, "Skip all", "Jäta vahele kõik")
        Call Map_Str(safStrings.str_RecreateBDBookingO, "Recreate booking order", "Tekita rmp.order üle")
        Call Map_Str(safStrings.str_RecreateBDBookingOAll, "Recreate all booking orders", "Tekita kõik rmp.orderid üle")
        Call Map_Str(safStrings.str_ErrLogQuestion, "Ignore errors and continue import?", "Kas jätkata importi sõltumata vigadest?")
        Call Map_Str(safStrings.str_ErrMissing, "Missing", "Puudub")
        Call Map_Str(safStrings.str_ErrSeveralCodes, "Export code not unique in", "Ekspordikood pole unikaalne registris")
        Call Map_Str(safStrings.str_FieldMissing, "Missing field %s", "SAFis puudub väli nimega %s")

        Call Map_Str(safStrings.str_ErrDataError, "Data import error: ", "Viga andmete impordil: ")
        Call Map_Str(safStrings.str_ErrExportCodesNotFound, "Export codes for %s not found", "Puuduvad %s koodid")

        Call Map_Str(safStrings.str_ErrInvalidTableFormat, "Import table in wrong format", "Imporditavad andmed on vale struktuuriga")
        Call Map_Str(safStrings.str_ErrInsertRecord, "Error on inserting record!", "Viga kirje lisamisel!")
        Call Map_Str(safStrings.str_ErrInvalidBounds, "Invalid fields count!", "Vale väljade arv!")
        Call Map_Str(safStrings.str_ErrInvalidTypeB, "Second symbol in filename should be 'M' or 'O'", "Failinime teine sümbol peab olema 'M' või 'O'")
        Call Map_Str(safStrings.str_ErrInvalidType, "Second symbol in filename should be 'M', 'O' or 'J'", "Failinime teine sümbol peab olema 'M', 'O' või 'J'")
        Call Map_Str(safStrings.str_ErrNoCorrectRows, "Import file does not contain correct records!", "Imporditav fail ei sisalda õigeid kirjeid!")
        Call Map_Str(safStrings.str_ErrRefNoEmpty, "Reference number is empty!", "Viitenumber on tühi!")
        Call Map_Str(safStrings.str_ErrDocNoEmpty, "Document number is empty!", "Dokumendi number on tühi!")
        Call Map_Str(safStrings.str_ErrDocDate, "Document date is missing or represented in wrong format!", "Dokumendi kuupäev on vigane või puudub!")
        Call Map_Str(safStrings.str_ErrPartnerCode, "Customer code is empty!", "Kliendi kood on tühi!")
        Call Map_Str(safStrings.str_ErrArticleCode, "Article code is empty!", "Artikli kood on tühi!")
        Call Map_Str(safStrings.str_ErrAmountIsEmpty, "Amount is empty!", "Summa on täitmata!")
        Call Map_Str(safStrings.str_ErrQuantityIsEmpty, "Quantity is empty!", "Kogus on täitmata!")
        Call Map_Str(safStrings.str_ErrQuantityAmountIsEmpty, "Quantity and amount are empty!", "Kogus ja summa on täitmata")
        Call Map_Str(safStrings.str_ErrTaxPercent, "Tax percent is empty!", "Maksuprotsent on täitmata!")
        '23.01.2012 BMP2138
        Call Map_Str(safStrings.str_ErrAdd, "Can not add ", " lisamine ebaõnnestus!")
        Call Map_Str(safStrings.str_ErrTaxMissing, "There is not current tax percent in SAF - ", "SAFis ei ole kasutusel maksu protsendiga ")
        Call Map_Str(safStrings.str_ErrCurrencyMissing, "Document currency is missing!", "Dokumendi valuuta puudub!")
        Call Map_Str(safStrings.str_ErrSameDocNo, "There is already same document number!", "Eksisteerib juba sama numbriga dokument!")
        Call Map_Str(safStrings.str_ErrUnit, "Default unit is missing", "Baasis puudub vaikimisi ühik (tk,-)")


        Call Map_Str(safStrings.str_CheckResults, "Check results:", "Eelkontrolli tulemused:")
        Call Map_Str(safStrings.str_ImportResults, "Import results:", "Impordi tulemused:")

        Call Map_Str(safStrings.str_ErrOpenFile, "Error on opening import file!", "Viga importfaili avamisel!")
    End Sub
    ' функция, возвращающая текст по его идентификатору, учитывая язык
    Function SStr(ByVal sID As safStrings, ParamArray Params() As Object) As String
        ' Returns the text for sID in the current language; with no arguments the text comes back
        ' unchanged, including any literal %s, and an identifier not strictly between str_First
        ' and str_Last yields an empty string.
        Dim out As String
        Dim dt() As String
        Dim i, mx As Integer

        ' проверяем входные параметры
        If sID <= safStrings.str_First Or sID >= safStrings.str_Last Then
            out = ""
            GoTo PreCall_Exit
        End If

        ' возвращаем текст без форматирования
        out = ""

        ' A language outside this range skips the lookup, leaving out empty so the English
        ' fallback below applies.
        If gSAFLanguage >= SAFLanguageEnum.safSAFLanguage_English And gSAFLanguage <= SAFLanguageEnum.safSAFLanguage_Russian Then
            out = strArray(sID, gSAFLanguage)
        End If

        ' An empty cell, whether filled with an empty text or never filled, falls back to the
        ' English column.
        If Len(out) = 0 Then out = strArray(sID, SAFLanguageEnum.safSAFLanguage_English)

        ' проверяем необходимость форматирования для простого вывода
        If UBound(Params) >= 0 Then
            ' Split gives one more piece than there are markers, e.g. "Missing field %s" becomes
            ' "Missing field " and "".
            dt = Split(out, "%s")
            out = ""
            mx = UBound(Params)
            ' Looping to the larger upper bound appends surplus arguments after the last piece and
            ' joins surplus pieces with nothing between them; e.g. "Missing field %s" with
            ' argument "Qty" gives mx = 1, step 0 adds "Missing field " and "Qty", step 1 adds "",
            ' result "Missing field Qty".
            If UBound(dt) > mx Then mx = UBound(dt)

            For i = 0 To mx
                If i <= UBound(dt) Then
                    out = out & dt(i)
                End If
                If i <= UBound(Params) Then
                    ' Convert.ToString turns a Nothing argument into an empty string.
                    out = out & Convert.ToString(Params(i))
                End If
            Next
        End If
PreCall_Exit:
        SStr = out
    End Function

    ''' <summary>
    ''' Writes one row of the table; the Estonian and Russian columns take the English text when
    ''' their argument is empty, so a mapped row with English text has text in all three columns.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, SAFLanguageEnum.safSAFLanguage_English) = s_Eng
        strArray(sID, SAFLanguageEnum.safSAFLanguage_Estonian) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.safSAFLanguage_Russian) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub
End Module
