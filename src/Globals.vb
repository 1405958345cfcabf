' Resolves imported text values to record IDs in register tables, normalises raw field values to
' text, reads payment-term deadlines and converts quantities between units of measure.
' GetRegisterID searches a register through mSAFConnect.Parent and, unless told not to, inserts
' the missing row, adding a message for each insert to mLogCol. BaseQuantity relies on
' GetUnitRelation, which resets the shared mUnitNodes visited set and then runs the recursive
' SearchNextUnit over GRUnit rows through mSAFServer. Option Compare Text makes every string
' comparison here case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParams
Imports Mellaria.SAF.SAFServer.SAFServerFunctions.VB6Helper.VB6

Friend Module Globals

    ''' <summary>
    ''' Units already visited by the current SearchNextUnit search, which stops the walk from
    ''' looping through cyclic GRUnit links; it exists only while GetUnitRelation runs.
    ''' </summary>
    Private mUnitNodes As Dictionary(Of Integer, Boolean)

    ''' <summary>
    ''' Declared without New, so each of these maps is Nothing until something assigns it; their
    ''' keys use the dictionary's default comparer, which stays case-sensitive despite Option
    ''' Compare Text.
    ''' </summary>
    Public gPartnerIDColl As Dictionary(Of String, Integer)

    Public gCurIDColl As Dictionary(Of String, Integer)
    Public gTaxIDColl As Dictionary(Of String, Integer)
    Public gArticleIDColl As Dictionary(Of String, Integer)
    Public gDepartmentIDColl As Dictionary(Of String, Integer)
    Public gProjectIDColl As Dictionary(Of String, Integer)
    Public gWorkerIDColl As Dictionary(Of String, Integer)
    Public gAccountIDColl As Dictionary(Of String, Integer)
    Public gTermPIDColl As Dictionary(Of String, Integer)
    Public gPriceListIDColl As Dictionary(Of String, Integer)
    Public gStoreIDColl As Dictionary(Of String, Integer)
    Public gKontoReg1IDColl As Dictionary(Of String, Integer)
    Public gKontoReg2IDColl As Dictionary(Of String, Integer)
    Public gKontoReg3IDColl As Dictionary(Of String, Integer)
    Public gKontoReg4IDColl As Dictionary(Of String, Integer)
    Public gKontoReg5IDColl As Dictionary(Of String, Integer)
    Public gKorrespReg1IDColl As Dictionary(Of String, Integer)
    Public gKorrespReg2IDColl As Dictionary(Of String, Integer)
    Public gKorrespReg3IDColl As Dictionary(Of String, Integer)
    Public gKorrespReg4IDColl As Dictionary(Of String, Integer)
    Public gKorrespReg5IDColl As Dictionary(Of String, Integer)

    ''' <summary>
    ''' Its Parent runs the register lookups, inserts and payment-term query below.
    ''' </summary>
    Friend mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Values are distinct powers of two, so they can be combined with Or and tested with And as
    ''' flags.
    ''' </summary>
    Enum eActions
        eNoAction = 0
        eAdd = 1
        eAddAll = 2
        eSkip = 4
        eSkipAll = 8
        eRecreateBDBookingO = 16
        eRecreateBDBookingOAll = 32
    End Enum

    ''' <summary>
    ''' Collects one message per register row that GetRegisterID inserts; being a set, an identical
    ''' message is kept once.
    ''' </summary>
    Friend mLogCol As HashSet(Of String)
    ''' <summary>
    ''' Runs the GRUnit queries of the unit-relation search.
    ''' </summary>
    Friend mSAFServer As ISAFServer
    ''' <summary>
    ''' Unit given to every GRARTICLE row that the ExportCode path inserts.
    ''' </summary>
    Friend mDefaultIDGRUnit As Integer

    ''' <summary>
    ''' Returns the ID of the RegName row whose Code (the default) or ExportCode equals FieldValue,
    ''' inserting a row when none is found and NotAdd is False. Any other FieldName matches neither
    ''' branch, so the result stays 0, as it does after an error, a rejected insert or a NotAdd
    ''' miss.
    ''' </summary>
    Public Function GetRegisterID(ByVal RegName As String, ByVal FieldValue As String, Optional ByVal FieldName As String = "", Optional ByVal NotAdd As Boolean = False, Optional ByRef FieldValue2 As String = "") As Integer

        ' FieldValue2 is ByRef, so a caller passing an empty variable gets FieldValue written back
        ' into it; it becomes the Name of any inserted row.
        If FieldValue2 = "" Then
            FieldValue2 = FieldValue
        End If

        Dim strEvent As String
        Dim strFieldName As String

        If FieldName = "" Then
            strFieldName = "Code"
        Else
            strFieldName = FieldName
        End If

        ' Any failure in a query, insert or conversion jumps to Err_, returning whatever result
        ' was set before the error.
        On Error GoTo Err_

        If strFieldName = "Code" Then
            With mSAFConnect.Parent
                ' Single quotes in the value are doubled so the value stays one SQL string
                ' literal.
                Dim rsRegister As ISAFObject = mSAFConnect.Parent.InitObject("select ID, SYS_FLAGS from " & RegName & " where " & strFieldName & "='" & Replace(FieldValue, "'", "''") & "'", , , , SAFRecordSetType.astConfig)

                If rsRegister.EOF Then
                    If NotAdd Then
                        GetRegisterID = 0
                    Else
                        ' The filter 0=1 matches no rows, which opens the register empty and ready
                        ' for AddNew.
                        rsRegister = mSAFConnect.Parent.InitObject(RegName, , "0=1", , SAFRecordSetType.astConfig)
                        With rsRegister
                            .AddNew()
                            .Field(strFieldName) = FieldValue
                            .Field("code") = FieldValue
                            .Field("Name") = FieldValue2
                            .Update()
                            ' If the insert is not valid the result is left at 0.
                            If .IsValid Then
                                If CInt(.Field("ID")) <> 0 Then
                                    strEvent = UIStrings.SStr(UIStrings.safStrings.str_Added) & " " & mSAFConnect.Parent.Translate(RegName, Lang_SRB_Cyrillic, CurrentLanguage) & ": " & FieldValue
                                    mLogCol.Add(strEvent)
                                End If
                                GetRegisterID = CInt(.Field("ID"))
                            End If
                        End With
                    End If
                Else
                    GetRegisterID = CInt(rsRegister.Field("ID"))
                End If
            End With

        ElseIf strFieldName = "ExportCode" Then

            With mSAFConnect.Parent
                ' Search order is ExportCode, then Code, then DXCode; the first match by
                ' ExportCode returns its ID unchanged.
                Dim rsRegister As ISAFObject = mSAFConnect.Parent.InitObject("select ID, SYS_FLAGS from " & RegName & " where " & strFieldName & "='" & Replace(FieldValue, "'", "''") & "'", , , , SAFRecordSetType.astConfig)

                If rsRegister.EOF Then
                    Dim rsByCode As ISAFObject = mSAFConnect.Parent.InitObject("select ID,ExportCode, SYS_FLAGS from " & RegName & " where Code='" & Replace(FieldValue, "'", "''") & "'", , , , SAFRecordSetType.astConfig)

                    If rsByCode.EOF Then
                        Dim rsByDXCode As ISAFObject = mSAFConnect.Parent.InitObject("select ID,ExportCode, SYS_FLAGS from " & RegName & " where DXCode='" & Replace(FieldValue, "'", "''") & "'", , , , SAFRecordSetType.astConfig)

                        If rsByDXCode.EOF Then
                            If NotAdd Then
                                GetRegisterID = 0
                            Else
                                rsRegister = mSAFConnect.Parent.InitObject(RegName, , "0=1", , SAFRecordSetType.astConfig)
                                With rsRegister
                                    .AddNew()
                                    .Field(strFieldName) = FieldValue
                                    .Field("code") = FieldValue
                                    .Field("Name") = FieldValue2

                                    ' Inserted articles get QuantityType "B" and the default unit,
                                    ' since the register value supplies neither.
                                    If RegName = "GRARTICLE" Then
                                        .Field("QuantityType") = "B"
                                        .Field("IDGRUnit") = mDefaultIDGRUnit
                                    End If

                                    .Update()
                                    If .IsValid Then
                                        If CInt(.Field("ID")) <> 0 Then
                                            strEvent = UIStrings.SStr(UIStrings.safStrings.str_Added) & " " & mSAFConnect.Parent.Translate(RegName, Lang_SRB_Cyrillic, CurrentLanguage) & ": " & FieldValue
                                            mLogCol.Add(strEvent)
                                        End If
                                        GetRegisterID = CInt(.Field("ID"))
                                    End If
                                End With
                            End If
                        Else
                            ' With NotAdd, a row matched by DXCode is adopted only if its
                            ' ExportCode is empty: the value is stored there and its ID returned,
                            ' so the next call finds it by ExportCode; if ExportCode holds
                            ' something else the result is 0.
                            If NotAdd Then
                                If Convert.ToString(rsByDXCode.Field("ExportCode")) = "" Then
                                    rsByDXCode.Field("ExportCode") = FieldValue
                                    rsByDXCode.Update()
                                    GetRegisterID = CInt(rsByDXCode.Field("ID"))
                                End If
                            Else
                                rsRegister = mSAFConnect.Parent.InitObject(RegName, , "0=1", , SAFRecordSetType.astConfig)
                                With rsRegister
                                    .AddNew()
                                    .Field(strFieldName) = FieldValue
                                    ' A new row is added instead, keeping ExportCode as given but
                                    ' suffixing Code and Name, e.g. "A1" becomes "A1_PDImport", so
                                    ' it can be told apart from the row just matched.
                                    .Field("code") = FieldValue & "_PDImport"
                                    .Field("Name") = FieldValue2 & "_PDImport"

                                    If RegName = "GRARTICLE" Then
                                        .Field("QuantityType") = "B"
                                        .Field("IDGRUnit") = mDefaultIDGRUnit
                                    End If

                                    .Update()
                                    If .IsValid Then
                                        If CInt(.Field("ID")) <> 0 Then
                                            strEvent = UIStrings.SStr(UIStrings.safStrings.str_Added) & " " & mSAFConnect.Parent.Translate(RegName, Lang_SRB_Cyrillic, CurrentLanguage) & ": " & FieldValue & "_PDImport"
                                            mLogCol.Add(strEvent)
                                        End If
                                        GetRegisterID = CInt(.Field("ID"))
                                    End If
                                End With
                            End If
                        End If
                    Else
                        If NotAdd Then
                            ' Example: no ExportCode "A1", but a row with Code "A1" and an empty
                            ' ExportCode; that row gets ExportCode "A1" and its ID is returned
                            ' instead of a new row.
                            If Convert.ToString(rsByCode.Field("ExportCode")) = "" Then
                                rsByCode.Field("ExportCode") = FieldValue
                                rsByCode.Update()
                                GetRegisterID = CInt(rsByCode.Field("ID"))
                            End If
                        Else
                            rsRegister = mSAFConnect.Parent.InitObject(RegName, , "0=1", , SAFRecordSetType.astConfig)
                            With rsRegister
                                .AddNew()
                                .Field(strFieldName) = FieldValue
                                .Field("code") = FieldValue & "_PDImport"
                                .Field("Name") = FieldValue2 & "_PDImport"

                                If RegName = "GRARTICLE" Then
                                    .Field("QuantityType") = "B"
                                    .Field("IDGRUnit") = mDefaultIDGRUnit
                                End If

                                .Update()
                                If .IsValid Then
                                    If CInt(.Field("ID")) <> 0 Then
                                        strEvent = UIStrings.SStr(UIStrings.safStrings.str_Added) & " " & mSAFConnect.Parent.Translate(RegName, Lang_SRB_Cyrillic, CurrentLanguage) & ": " & FieldValue & "_PDImport"
                                        mLogCol.Add(strEvent)
                                    End If
                                    GetRegisterID = CInt(.Field("ID"))
                                End If
                            End With
                        End If
                    End If
                Else
                    GetRegisterID = CInt(rsRegister.Field("ID"))
                End If
            End With

        End If

' Reached both by the normal fall-through and by errors.
Err_:
    End Function

    ''' <summary>
    ''' Turns a field value into trimmed text, mapping Nothing, DBNull and anything whose text is
    ''' "0" to an empty string; errors are skipped, leaving the result as far as it got.
    ''' </summary>
    Public Function FieldToText(ByVal FieldValue As Object) As String
        On Error Resume Next
        If IsNothing(FieldValue) Then
            FieldToText = ""
        ElseIf IsDBNull(FieldValue) Then
            FieldToText = ""
        ElseIf Convert.ToString(FieldValue) = "0" Then
            FieldToText = ""
        Else
            FieldToText = Trim(CType(FieldValue, String))
        End If

        ' One pair of surrounding double quotes is removed when something lies between them: a
        ' five-character "ABC" in quotes gives ABC, while a lone pair of quotes is left as it is.
        If Len(FieldToText) > 2 And Left(FieldToText, 1) = ChrW(34) And Right(FieldToText, 1) = ChrW(34) Then
            FieldToText = Mid(FieldToText, 2, Len(FieldToText) - 2)
        End If
    End Function

    ''' <summary>
    ''' Converts a quantity to the target unit: if one box is 12 pieces, 3 boxes give 36 pieces; an
    ''' unknown relation counts as 1.
    ''' </summary>
    Public Function BaseQuantity(ByRef mIDGRUnit As Integer, ByRef mDefaultUnit As Integer, ByRef mQuantity As Double) As Double
        Dim rel As Double
        rel = GetUnitRelation(mIDGRUnit, mDefaultUnit)
        BaseQuantity = mQuantity * rel

    End Function

    ''' <summary>
    ''' Fills PromptDate and PenaltyPercent from the payment-term row with the longest PromptTime;
    ''' returns True only on error, and leaves both outputs unchanged when the term has no rows.
    ''' </summary>
    Public Function VTermPayment(ByRef TermPaymentID As Integer, ByRef DocDate As Date, ByRef PromptDate As Date, ByRef PenaltyPercent As Double) As Boolean

        On Error GoTo Err_

        Dim strSQL As String
        ' The subquery picks the maximum PromptTime; if several rows share it, the first one
        ' returned is used.
        strSQL = "SELECT A.PromptTime, A.PenaltyPercent FROM GRTermPaymentRow A WHERE A.IDGRTermPayment = " & TermPaymentID & " AND A.PromptTime = " _
             & "(SELECT Max(X.PromptTime) FROM GRTermPaymentRow X WHERE X.IDGRTermPayment = " & TermPaymentID & ")"

        Dim objRS As ISAFObject = mSAFConnect.Parent.InitObject(strSQL, , , , SAFRecordSetType.astDataReportSource)

        If objRS.EOF = False Then
            ' PromptTime is a day count, e.g. 30 gives DocDate plus 30 days.
            PromptDate = DocDate.AddDays(CDbl(objRS.Field("PromptTime")))
            PenaltyPercent = CDbl(objRS.Field("PenaltyPercent"))
        End If

        objRS = Nothing

        Exit Function

Err_:
        VTermPayment = True

    End Function


    ''' <summary>
    ''' Returns the factor that turns a quantity in the source unit into the target unit, or 1 when
    ''' either ID is 0, both are equal or no link between them is found.
    ''' </summary>
    Public Function GetUnitRelation(ByVal pIDSource As Integer, ByVal pIDTarget As Integer) As Double

        GetUnitRelation = 1
        If pIDSource = 0 Or pIDTarget = 0 Or pIDSource = pIDTarget Then Exit Function

        ' Each search starts with a fresh visited set held in a module field, so one search must
        ' finish before another starts.
        mUnitNodes = New Dictionary(Of Integer, Boolean)

        Dim NextRelation As Double = 1
        If SearchNextUnit(pIDSource, pIDTarget, NextRelation) Then
            GetUnitRelation = NextRelation
        End If

        mUnitNodes = Nothing

    End Function

    ''' <summary>
    ''' Depth-first search over GRUnit, where a row with IDFirst P and Relation r means one unit
    ''' equals r of P. Climbing to IDFirst multiplies pRelation by r and descending to a child
    ''' divides by r; a Relation of 0 is treated as 1. On success, pRelation has been multiplied by
    ''' the factor from pIDSource to pIDTarget.
    ''' </summary>
    Public Function SearchNextUnit(ByVal pIDSource As Integer, ByVal pIDTarget As Integer, ByRef pRelation As Double) As Boolean

        ' Dictionary.Add throws on a repeated key, so callers check ContainsKey first and the set
        ' must have been created by GetUnitRelation.
        mUnitNodes.Add(pIDSource, True)

        If pIDSource = pIDTarget Then
            SearchNextUnit = True
            Exit Function
        End If

        Dim IDFirst As Integer
        Dim NextRelation As Double

        Dim rsNext As ISAFObject = mSAFServer.InitObject("SELECT ID, IDFirst, Relation FROM GRUnit WHERE ID = " & pIDSource, , , , SAFRecordSetType.astDataReportSource)

        If Not rsNext.EOF Then
            IDFirst = CInt(rsNext.Field("IDFirst"))

            ' A unit without IDFirst has no parent to climb to, so only the downward search below
            ' remains.
            If IDFirst = 0 Then
            ElseIf Not IDFirst = pIDTarget Then
                If Not mUnitNodes.ContainsKey(IDFirst) Then
                    ' The recursion starts from this unit's own factor. Example: pallet (IDFirst
                    ' box, Relation 10) and box (IDFirst piece, Relation 12) give 10 × 12 = 120
                    ' pieces per pallet.
                    NextRelation = If(CDec(rsNext.Field("Relation")) = 0, 1, CDec(rsNext.Field("Relation")))
                    If SearchNextUnit(IDFirst, pIDTarget, NextRelation) Then
                        pRelation = pRelation * If(NextRelation = 0, 1, NextRelation)
                        SearchNextUnit = True
                    End If
                End If
            Else
                ' The parent is the target: multiply by this unit's factor, e.g. box to piece
                ' gives 12.
                pRelation = pRelation * If(CDec(rsNext.Field("Relation")) = 0, 1, CDec(rsNext.Field("Relation")))
                SearchNextUnit = True
            End If

        End If

        rsNext = Nothing

        ' No upward route worked, so look for the target as a child of the source.
        If SearchNextUnit = False Then
            rsNext = mSAFServer.InitObject("SELECT ID, IDFirst, Relation FROM GRUnit WHERE ID = " & pIDTarget & " AND IDFirst = " & pIDSource, , , , SAFRecordSetType.astDataReportSource)

            If Not rsNext.EOF Then
                ' The target is a direct child: divide by its factor, e.g. piece to box gives
                ' 1/12.
                pRelation = pRelation / If(CDec(rsNext.Field("Relation")) = 0, 1, CDec(rsNext.Field("Relation")))
                SearchNextUnit = True
            Else
                ' Otherwise try each child not yet visited and stop at the first one that reaches
                ' the target.
                rsNext = mSAFServer.InitObject("SELECT ID, IDFirst, Relation FROM GRUnit WHERE IDFirst = " & pIDSource, , , , SAFRecordSetType.astDataReportSource)

                With rsNext
                    While Not (.EOF Or SearchNextUnit)
                        If Not mUnitNodes.ContainsKey(CInt(rsNext.Field("ID"))) Then
                            ' Stepping down to a child divides by its Relation, so the recursion
                            ' is seeded with the reciprocal.
                            NextRelation = 1 / If(CDec(rsNext.Field("Relation")) = 0, 1, CDec(rsNext.Field("Relation")))
                            If SearchNextUnit(CInt(rsNext.Field("ID")), pIDTarget, NextRelation) Then
                                pRelation = pRelation * If(NextRelation = 0, 1, NextRelation)
                                SearchNextUnit = True
                            End If
                        End If

                        .NextRec()

                    End While

                End With
                rsNext = Nothing
            End If
        End If

        rsNext = Nothing

    End Function

End Module
