''' <summary>
''' Turns a model attribute definition into a field checker that holds that attribute's validation
''' rules. Translate2AttrProcessingClass picks a subclass by the model definition's runtime type.
''' Each subclass constructor calls one Translate method, which replaces AddConditions with rules of
''' the subtype that the subclass's SplTest expects. SelectCondition picks the rule for a set of
''' class ids. When no stored rule applies, SplCondition makes a fresh one typed to match the
''' checker. SplTest and NullValueTest take a RowField and change nothing but its Status.
''' </summary>
Friend Class AttrProcessingClass
    ''' <summary>
    ''' Stays False unless the AttrLcodeRefFieldDef constructor sets it. That class's SplTest reads
    ''' it to let fields whose TagValue is -1 through unchecked.
    ''' </summary>
    Public FlagSplLcode As Boolean
    Public ModelAttr As ModelAttrDef
    ''' <summary>
    ''' Rules for this attribute. Each Translate method rebuilds the list as a whole, and
    ''' SelectCondition searches it in list order, so the order set here decides which rule wins.
    ''' </summary>
    Public AddConditions As List(Of AddCondition)
    Public Sub New(ByVal _ModelAttr As ModelAttrDef)
        ModelAttr = _ModelAttr
        FlagSplLcode = False
        AddConditions = New List(Of AddCondition)
    End Sub
    ''' <summary>
    ''' Does nothing here, and only AttrAzimuthFieldDef overrides it, so no other checker marks a
    ''' field as NullValue through this call.
    ''' </summary>
    Public Overridable Sub NullValueTest(ByVal fRowField As RowField)

    End Sub

    ''' <summary>
    ''' Does nothing here, so checkers without an override, such as IdFieldDef or AttrCellFieldDef,
    ''' leave the status unchanged. Cond may be Nothing, and every override then skips its
    ''' rule-based check.
    ''' </summary>
    Public Overridable Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)

    End Sub
    '==================================================================================
    Public Sub TranslateModelBaseConditions(ByVal _AddConditions As List(Of ModelAddCondition))
        ' Each Translate method replaces the list rather than appending to it. A Nothing source
        ' leaves the list empty, so SelectCondition falls back to SplCondition.
        AddConditions = New List(Of AddCondition)
        If _AddConditions IsNot Nothing Then
            For i As Integer = 0 To _AddConditions.Count - 1
                AddConditions.Add(New AddCondition(_AddConditions(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same as the base version, but each model rule is wrapped in a TextCondition, which copies a
    ''' text format when the model rule is a ModelTextCondition carrying parameters.
    ''' </summary>
    Public Sub TranslateModelTextConditions(ByVal _AddTextConditions As List(Of ModelAddCondition))
        AddConditions = New List(Of AddCondition)
        If _AddTextConditions IsNot Nothing Then
            For i As Integer = 0 To _AddTextConditions.Count - 1
                AddConditions.Add(New TextCondition(_AddTextConditions(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Wraps each model rule in a NumCondition, which copies Min and Max into a NumDef when the
    ''' model rule is a ModelNumCondition carrying parameters.
    ''' </summary>
    Public Sub TranslateModelNumConditions(ByVal _AddNumConditions As List(Of ModelAddCondition))
        AddConditions = New List(Of AddCondition)
        If _AddNumConditions IsNot Nothing Then
            For i As Integer = 0 To _AddNumConditions.Count - 1
                AddConditions.Add(New NumCondition(_AddNumConditions(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Wraps each model rule in an LcodeCondition and hands every one of them the same MyLegend.
    ''' </summary>
    Public Sub TranslateModelLcodeConditions(ByVal _AddLcodeConditions As List(Of ModelAddCondition), ByVal MyLegend As LegendTable)
        AddConditions = New List(Of AddCondition)
        If _AddLcodeConditions IsNot Nothing Then
            For i As Integer = 0 To _AddLcodeConditions.Count - 1
                AddConditions.Add(New LcodeCondition(_AddLcodeConditions(i), MyLegend))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Wraps each model rule in a LegBcodeCondition, and every one of them gets the same MyEBZ.
    ''' </summary>
    Public Sub TranslateModelLegBcodeConditions(ByVal _AddLegBcodeConditions As List(Of ModelAddCondition), ByVal MyEBZ As EBZ)
        AddConditions = New List(Of AddCondition)
        If _AddLegBcodeConditions IsNot Nothing Then
            For i As Integer = 0 To _AddLegBcodeConditions.Count - 1
                AddConditions.Add(New LegBcodeCondition(_AddLegBcodeConditions(i), MyEBZ))
            Next
        End If
    End Sub
    '==================================================================================
    Public Function SelectCondition(Optional ByVal ClassCondIds As List(Of Int32) = Nothing) As AddCondition
        ' Nothing means there are no class ids at all. The list is not searched, and a fresh
        ' optional fallback rule is returned.
        If ClassCondIds Is Nothing Then
            Return SplCondition(ModelAddCondition.FieldObligateType.OptionalField)
        End If
        If ClassCondIds.Count = 0 Then
            ' AddConditions is only checked for Nothing on this branch. Below it is read directly,
            ' which holds while it is only set by the constructor and the Translate methods.
            If AddConditions Is Nothing OrElse AddConditions.Count = 0 Then
                Return SplCondition(ModelAddCondition.FieldObligateType.OptionalField)
            End If
            ' With an empty id list, the first rule whose IdCondition is 0 serves as the default.
            ' Rules with other ids are never returned on this branch.
            For Each Cond As AddCondition In AddConditions
                If Cond.IdCondition = 0 Then
                    Return Cond
                End If
            Next
            Return SplCondition(ModelAddCondition.FieldObligateType.OptionalField)
        End If

        '---
        For Each Cond As AddCondition In AddConditions
            ' The outer loop runs over AddConditions, so list order sets priority, not
            ' ClassCondIds order. With rule ids [5, 3] and ClassCondIds [3, 5], the rule with id 5
            ' is returned.
            For Each ClassCond As Integer In ClassCondIds
                If Cond.IdCondition = ClassCond Then
                    Return Cond
                End If
            Next
        Next
        '---
        For Each Cond As AddCondition In AddConditions
            ' No id matched, so the first rule with id 0 acts as the default before the method
            ' falls back to a synthesized rule.
            If Cond.IdCondition = 0 Then
                Return Cond
            End If
        Next
        '---


        Return SplCondition(ModelAddCondition.FieldObligateType.OptionalField)
    End Function
    ''' <summary>
    ''' Builds the fallback rule, creating a new one on each call and never adding it to
    ''' AddConditions. The first matching TypeOf wins. The subtype must fit what the checker's
    ''' SplTest casts or reads: Leg text checkers get a TextCondition for their DirectCast, and
    ''' LegBcodeFieldDef gets a LegBcodeCondition. No parameters are set, so a NumCondition or
    ''' TextCondition made here accepts any OK value.
    ''' </summary>
    Private Function SplCondition(ByVal ObligateType As ModelAddCondition.FieldObligateType) As AddCondition
        If TypeOf (Me) Is LegLcodeFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is LegBcodeFieldDef Then
            Return New LegBcodeCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is LegIdfFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is LegTypefFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is LegIndexFieldDef Then
            Return New TextCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is LegTextFieldDef Then
            Return New TextCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is MTTextFieldDef Then
            Return New TextCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is IdFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrIdFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrIdRefFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrIdObjFieldDef Then
            Return New TextCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrLcodeRefFieldDef Then
            Return New LcodeCondition(-1, ObligateType)
        End If
        ' A plain AddCondition has Nothing as its parameters, so AttrMarkerFieldDef.SplTest finds
        ' no NumDef and leaves the status as it is.
        If TypeOf (Me) Is AttrMarkerFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrAzimuthFieldDef Then
            Return New NumCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrCellFieldDef Then
            Return New AddCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrIntFieldDef Then
            Return New NumCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrDblFieldDef Then
            Return New NumCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttraDblFieldDef Then
            Return New NumCondition(-1, ObligateType)
        End If
        If TypeOf (Me) Is AttrTextFieldDef Then
            Return New TextCondition(-1, ObligateType)
        End If
        ' Any other checker, including a base AttrProcessingClass, gets a plain AddCondition. Its
        ' IsCorrectValue looks only at status and obligation.
        Return New AddCondition(-1, ObligateType)
    End Function

    ''' <summary>
    ''' Factory in which the first TypeOf test the model definition passes picks the checker. Each
    ''' constructor takes the matching model subtype, and the preceding TypeOf test makes that
    ''' conversion succeed. An unmatched type, or Nothing (for which every TypeOf is False), yields
    ''' a base AttrProcessingClass with an empty rule list whose tests do nothing. MyEBZ reaches
    ''' only LegBcodeFieldDef, and MyLegend and FlagSplLcode reach only AttrLcodeRefFieldDef.
    ''' </summary>
    Public Shared Function Translate2AttrProcessingClass(ByVal ModelAttributeDef As ModelAttrDef, ByVal MyEBZ As EBZ, ByVal MyLegend As LegendTable, ByVal FlagSplLcode As Boolean) As AttrProcessingClass
        If TypeOf (ModelAttributeDef) Is ModelLegLcodeFieldDef Then
            Return New LegLcodeFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelLegBcodeFieldDef Then
            Return New LegBcodeFieldDef(ModelAttributeDef, MyEBZ)
        End If
        If TypeOf (ModelAttributeDef) Is ModelLegIdfFieldDef Then
            Return New LegIdfFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelLegTypefFieldDef Then
            Return New LegTypefFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelLegIndexFieldDef Then
            Return New LegIndexFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelLegTextFieldDef Then
            Return New LegTextFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelMTTextFieldDef Then
            Return New MTTextFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelIdFieldDef Then
            Return New IdFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrIdFieldDef Then
            Return New AttrIdFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrIdRefFieldDef Then
            Return New AttrIdRefFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrIdObjFieldDef Then
            Return New AttrIdObjFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrLcodeRefFieldDef Then
            Return New AttrLcodeRefFieldDef(ModelAttributeDef, MyLegend, FlagSplLcode)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrMarkerFieldDef Then
            Return New AttrMarkerFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrAzimuthFieldDef Then
            Return New AttrAzimuthFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrCellFieldDef Then
            Return New AttrCellFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrIntFieldDef Then
            Return New AttrIntFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrDblFieldDef Then
            Return New AttrDblFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttraDblFieldDef Then
            Return New AttraDblFieldDef(ModelAttributeDef)
        End If
        If TypeOf (ModelAttributeDef) Is ModelAttrTextFieldDef Then
            Return New AttrTextFieldDef(ModelAttributeDef)
        End If
        Return New AttrProcessingClass(ModelAttributeDef)
    End Function
End Class

''' <summary>
''' Checker with plain AddCondition rules and no overrides, so its SplTest and NullValueTest leave
''' the field as it is.
''' </summary>
Friend Class LegLcodeFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelLegLcodeFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub

End Class

''' <summary>
''' Checker whose stored rules are LegBcodeConditions built with MyEBZ. Its SplTest hands the field
''' to the chosen rule's own SplTest.
''' </summary>
Friend Class LegBcodeFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelLegBcodeFieldDef, ByVal MyEBZ As EBZ)
        MyBase.New(_ModelAttr)
        TranslateModelLegBcodeConditions(_ModelAttr.AddConditions, MyEBZ)
    End Sub

    ''' <summary>
    ''' The DirectCast throws InvalidCastException unless Cond is a LegBcodeCondition. Both
    ''' TranslateModelLegBcodeConditions and SplCondition produce only that type for this checker.
    ''' </summary>
    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            DirectCast(Cond, LegBcodeCondition).SplTest(fRowField)
        End If
    End Sub

End Class

Friend Class LegIdfFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelLegIdfFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub

End Class

Friend Class LegTypefFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelLegTypefFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub

End Class

''' <summary>
''' Text-rule checker. LegTextFieldDef and MTTextFieldDef have the same constructor and SplTest.
''' </summary>
Friend Class LegIndexFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelLegIndexFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelTextConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            ' IsCorrectValue also weighs status and obligation, and any failure is written as
            ' TextFormatError. For example, a NullValue field under an ObligateField rule ends up
            ' marked TextFormatError instead of staying NullValue.
            If Not DirectCast(Cond, TextCondition).IsCorrectValue(fRowField) Then
                fRowField.Status = RowField.FieldStatus.TextFormatError
            End If
        End If
    End Sub
End Class

Friend Class LegTextFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelLegTextFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelTextConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            ' Same rule as in LegIndexFieldDef: any IsCorrectValue failure, including one caused
            ' by the status alone, becomes TextFormatError.
            If Not DirectCast(Cond, TextCondition).IsCorrectValue(fRowField) Then
                fRowField.Status = RowField.FieldStatus.TextFormatError
            End If
        End If
    End Sub

End Class

Friend Class MTTextFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelMTTextFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelTextConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            ' Same check as the other two Leg text checkers, so a failing status or format is
            ' always reported as TextFormatError here.
            If Not DirectCast(Cond, TextCondition).IsCorrectValue(fRowField) Then
                fRowField.Status = RowField.FieldStatus.TextFormatError
            End If
        End If
    End Sub

End Class

''' <summary>
''' Plain-rule checker with no overrides, so its tests never change a field's status.
''' </summary>
Friend Class IdFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelIdFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub
End Class

''' <summary>
''' Plain-rule checker without overrides. A chosen rule matters here only to callers that use
''' IsCorrectValue themselves.
''' </summary>
Friend Class AttrIdFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrIdFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub

End Class

Friend Class AttrIdRefFieldDef
    Inherits AttrProcessingClass
    ''' <summary>
    ''' Copied from the model definition once, in the constructor.
    ''' </summary>
    Public RefTableID As Integer
    Public Sub New(ByVal _ModelAttr As ModelAttrIdRefFieldDef)
        MyBase.New(_ModelAttr)
        RefTableID = _ModelAttr.RefTableID
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub
End Class

''' <summary>
''' Stored rules are plain AddConditions, while SplCondition gives this checker a TextCondition.
''' Either way it has no SplTest override.
''' </summary>
Friend Class AttrIdObjFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrIdObjFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub

End Class

Friend Class AttrLcodeRefFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrLcodeRefFieldDef, ByVal MyLegend As LegendTable, ByVal myTheme_FlagSplLcode As Boolean)
        MyBase.New(_ModelAttr)
        ' Skipping of -1 values is allowed only when the theme flag is on and the field has the
        ' Classifying role. For any other role the flag stays False, even if the theme sets it.
        FlagSplLcode = (myTheme_FlagSplLcode AndAlso _ModelAttr.FieldRole = ModelAttrDef.FieldRoleType.Classifying)
        TranslateModelLcodeConditions(_ModelAttr.AddConditions, MyLegend)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        ' With the flag set, a TagValue of -1 is accepted without consulting any rule.
        If FlagSplLcode AndAlso fRowField.TagValue = -1 Then
            Return
        End If

        If Cond IsNot Nothing Then
            ' The parameters of the chosen rule must be an LcodeRestriction or Nothing for this
            ' conversion to succeed. Nothing skips the check.
            Dim LcodeRes As LcodeRestriction = Cond.ConditionParameters
            If LcodeRes IsNot Nothing Then
                ' LcodeRefStatus returns a status for the code. Only a non-OK result is copied, so
                ' a status set earlier is never reset to OK here.
                Dim Chk As RowField.FieldStatus = LcodeRes.LcodeRefStatus(fRowField.TagValue)
                If Chk <> RowField.FieldStatus.OK Then
                    fRowField.Status = Chk
                End If
            End If
        End If
    End Sub

End Class

''' <summary>
''' Numeric checker whose stored rules are NumConditions. The other numeric checkers below repeat
''' its SplTest.
''' </summary>
Friend Class AttrMarkerFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrMarkerFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelNumConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            ' Only a NumDef in the parameters triggers the interval check. Nothing, as with model
            ' rules that carry no ModelNumDef, leaves the status unchanged.
            Dim NumRes As NumDef = Cond.ConditionParameters
            If NumRes IsNot Nothing AndAlso Not NumRes.InInterval(fRowField.TagValue) Then
                fRowField.Status = RowField.FieldStatus.InvalidValue
            End If
        End If
    End Sub


End Class

Friend Class AttrAzimuthFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrAzimuthFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelNumConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        ' Fixed upper bound, applied whether or not a rule was given: 360 passes and 361 becomes
        ' InvalidValue. The interval check below can also set InvalidValue but never clears it.
        If fRowField.TagValue > 360 Then
            fRowField.Status = RowField.FieldStatus.InvalidValue
        End If

        If Cond IsNot Nothing Then
            Dim NumRes As NumDef = Cond.ConditionParameters
            If NumRes IsNot Nothing AndAlso Not NumRes.InInterval(fRowField.TagValue) Then
                fRowField.Status = RowField.FieldStatus.InvalidValue
            End If
        End If
    End Sub

    Public Overrides Sub NullValueTest(ByVal fRowField As RowField)
        ' Negative values mark the field as null: -1 becomes NullValue, while 0 is left as it is.
        If fRowField.TagValue < 0 Then
            fRowField.Status = RowField.FieldStatus.NullValue
        End If
    End Sub

End Class

Friend Class AttrCellFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrCellFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelBaseConditions(_ModelAttr.AddConditions)
    End Sub

End Class

''' <summary>
''' Same interval check as AttrMarkerFieldDef, with no fixed bound of its own.
''' </summary>
Friend Class AttrIntFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrIntFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelNumConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            Dim NumRes As NumDef = Cond.ConditionParameters
            If NumRes IsNot Nothing AndAlso Not NumRes.InInterval(fRowField.TagValue) Then
                fRowField.Status = RowField.FieldStatus.InvalidValue
            End If
        End If
    End Sub

End Class

''' <summary>
''' Same interval check as AttrMarkerFieldDef. TagValue goes to NumDef.InInterval exactly as read
''' from the field.
''' </summary>
Friend Class AttrDblFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrDblFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelNumConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            Dim NumRes As NumDef = Cond.ConditionParameters
            If NumRes IsNot Nothing AndAlso Not NumRes.InInterval(fRowField.TagValue) Then
                fRowField.Status = RowField.FieldStatus.InvalidValue
            End If
        End If
    End Sub
End Class

''' <summary>
''' Same interval check as AttrDblFieldDef.
''' </summary>
Friend Class AttraDblFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttraDblFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelNumConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            Dim NumRes As NumDef = Cond.ConditionParameters
            If NumRes IsNot Nothing AndAlso Not NumRes.InInterval(fRowField.TagValue) Then
                fRowField.Status = RowField.FieldStatus.InvalidValue
            End If
        End If
    End Sub

End Class

Friend Class AttrTextFieldDef
    Inherits AttrProcessingClass
    Public Sub New(ByVal _ModelAttr As ModelAttrTextFieldDef)
        MyBase.New(_ModelAttr)
        TranslateModelTextConditions(_ModelAttr.AddConditions)
    End Sub

    Public Overrides Sub SplTest(ByVal fRowField As RowField, Optional ByVal Cond As AddCondition = Nothing)
        If Cond IsNot Nothing Then
            ' Unlike the Leg text checkers, this calls IsValidFormat directly, so the field status
            ' and the rule's obligation level play no part. A Nothing format skips the check.
            Dim TextFormatRes As txtFormat = Cond.ConditionParameters
            If TextFormatRes IsNot Nothing AndAlso Not TextFormatRes.IsValidFormat(fRowField.TagValue) Then
                fRowField.Status = RowField.FieldStatus.TextFormatError
            End If
        End If
    End Sub

End Class
