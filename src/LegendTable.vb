' Builds a legend table as a dbf table whose field definitions depend on the legend type, and
' resolves B_code values from L_code values. The constructor computes the attribute list with
' LegendAttrs and passes it to the base constructor along with the EBZ object and the list of
' additional tables. MTModelAttrs and MTAttrs describe a two-field table of an idF identifier and
' restricted formatted text, one as model definitions and the other as processing attributes.
Imports MapTools

Class LegendTable
    Inherits dbfTable

    Sub New(ByVal LegendPath As String, ByVal _FlagDos As Boolean, ByVal _FlagRusNum As Boolean, _
            ByVal _FlagRigorousTypeCheck As Boolean, _MyEBZ As EBZ, _
            _LegendType As ModelDef.TbType, _LegendBcodeRestriction As ModelBcodeRestriction, _
            _LegendIndexConditions As List(Of ModelTextCondition), ByVal _MTTableList As List(Of AddDbfTable))
        MyBase.New(LegendPath, _FlagDos, _FlagRusNum, _FlagRigorousTypeCheck, _LegendType, _
            LegendAttrs(_MyEBZ, _LegendType, _LegendBcodeRestriction, _LegendIndexConditions), _
            _MyEBZ, Nothing, _MTTableList)
    End Sub
    ''' <summary>
    ''' L_code, B_code and legend text are always included. The index field is added for
    ''' LegendWithIndex and LegendWithIndexAndIDF, and the IdF and TypeF fields only for
    ''' LegendWithIndexAndIDF, in the order L_code, B_code, index, IdF, TypeF, text. For example,
    ''' LegendWithIndexAndIDF gives six entries, and any other type besides these two gives three.
    ''' </summary>
    Shared Function LegendAttrs(_MyEBZ As EBZ, _
            Optional _LegendType As ModelDef.TbType = ModelDef.TbType.LegendWithIndex, _
            Optional _LegendBcodeRestriction As ModelBcodeRestriction = Nothing, _
            Optional _LegendIndexConditions As List(Of ModelTextCondition) = Nothing _
            ) As List(Of AttrProcessingClass)
        Dim RetV As New List(Of AttrProcessingClass)
        Dim MyM_lcodeField As New ModelLegLcodeFieldDef
        Dim MyLcodeAttr As New LegLcodeFieldDef(MyM_lcodeField)
        Dim MyM_bcodeField As New ModelLegBcodeFieldDef(_LegendBcodeRestriction)
        Dim MyBcodeAttr As New LegBcodeFieldDef(MyM_bcodeField, _MyEBZ)
        Dim MyM_lindexField As ModelLegIndexFieldDef
        ' Without supplied index conditions, a single optional condition with id 0 and full
        ' formatted text is used.
        If _LegendIndexConditions Is Nothing Then
            Dim ModCnd As New List(Of ModelTextCondition)
            ModCnd.Add(New ModelTextCondition(0, _
                ModelAddCondition.FieldObligateType.OptionalField, _
                 New ModelTxtFormat(ModelAttrDef.txtFormatType.FullFormattedText)))
            MyM_lindexField = New ModelLegIndexFieldDef(ModCnd)
        Else
            MyM_lindexField = New ModelLegIndexFieldDef(_LegendIndexConditions)
        End If
        Dim MyIndexAttr As New LegIndexFieldDef(MyM_lindexField)

        Dim MyM_IdF_field As New ModelLegIdfFieldDef
        Dim MyM_IdF_attr As New LegIdfFieldDef(MyM_IdF_field)

        Dim MyM_TypeF_field As New ModelLegTypefFieldDef
        Dim MyM_TypeF_attr As New LegTypefFieldDef(MyM_TypeF_field)

        Dim MyM_TextLeg_field As New ModelLegTextFieldDef(New ModelTxtFormat(ModelAttrDef.txtFormatType.FullFormattedText))
        Dim MyTextLeg_Attr As New LegTextFieldDef(MyM_TextLeg_field)
        RetV.Add(MyLcodeAttr)
        RetV.Add(MyBcodeAttr)
        If _LegendType = ModelDef.TbType.LegendWithIndex OrElse _
            _LegendType = ModelDef.TbType.LegendWithIndexAndIDF Then RetV.Add(MyIndexAttr)
        If _LegendType = ModelDef.TbType.LegendWithIndexAndIDF Then
            RetV.Add(MyM_IdF_attr)
            RetV.Add(MyM_TypeF_attr)
        End If
        RetV.Add(MyTextLeg_Attr)
        Return RetV
    End Function
    Shared Function MTModelAttrs() As List(Of ModelAttrDef)
        Dim RetV As New List(Of ModelAttrDef)
        Dim MyM_IdMT_field As New ModelIdFieldDef("idF")
        Dim MyM_TextMT_field As New ModelMTTextFieldDef(New ModelTxtFormat(ModelAttrDef.txtFormatType.RestrictedFormattedText))
        RetV.Add(MyM_IdMT_field)
        RetV.Add(MyM_TextMT_field)
        Return RetV
    End Function
    Shared Function MTAttrs() As List(Of AttrProcessingClass)
        Dim RetV As New List(Of AttrProcessingClass)
        Dim MyModelIdAttr As New ModelIdFieldDef("idF")
        Dim MyM_IdMT_attr As New IdFieldDef(MyModelIdAttr)
        Dim MyModelMTTextAttr As New ModelMTTextFieldDef(New ModelTxtFormat(ModelAttrDef.txtFormatType.RestrictedFormattedText))
        Dim MyM_TextMT_attr As New MTTextFieldDef(MyModelMTTextAttr)
        RetV.Add(MyM_IdMT_attr)
        RetV.Add(MyM_TextMT_attr)
        Return RetV
    End Function

    ''' <summary>
    ''' Runs the base processing at component test level and records its errors in LegErrors.
    ''' </summary>
    Friend Sub PostProcessLegendTable(ByVal LegErrors As MyErrors, _
                                      ByVal MTErrors As MyErrors)
        Process(LegErrors, myError.MyTestLevel.Component, FlagRigorousTypeCheck)
    End Sub

    ''' <summary>
    ''' Scans the rows in order for the first one with a valid L_code equal to Lcode and adds one to
    ''' that row's reference count. Returns its B_code when that field is valid, 0 when it is not,
    ''' and -1 when no row matches. For example, a matching row whose B_code failed processing gives
    ''' 0.
    ''' </summary>
    Function BcodeByLcode(Lcode As Integer) As Integer
        For i As Integer = 0 To Rows.Count - 1
            Dim fld_lCode As FieldName_Status_Value = FieldValue(i, "L_code")
            If fld_lCode.FieldStatus = RowField.FieldStatus.OK Then
                Dim lCodeValue As Object = fld_lCode.FieldValue
                If lCodeValue = Lcode Then
                    Rows(i).kRefs += 1
                    Dim fldBcode As FieldName_Status_Value = FieldValue(i, "B_code")
                    If fldBcode.FieldStatus = RowField.FieldStatus.OK Then Return CInt(fldBcode.FieldValue)
                    Return 0
                End If
            End If
        Next
        Return -1
    End Function
End Class
