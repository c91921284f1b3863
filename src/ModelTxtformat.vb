''' <summary>
''' Форматы текста
''' </summary>
Class ModelTxtFormat
    Public FormatType As ModelAttrDef.txtFormatType    ' Тип форматного текста

    ''' <summary>Создать формат текста
    ''' </summary>
    Public Sub New(Optional _FormatType As ModelAttrDef.txtFormatType = ModelAttrDef.txtFormatType.NoFormattedText)
        FormatType = _FormatType
    End Sub

    ''' <summary>
    ''' root.Value joins all descendant text, so the parameter element passed by
    ''' ModelAddCondition.getXML yields the text of the textFormat child that putXML wrote.
    ''' </summary>
    Public Sub new(root As XElement,myModel As ModelDef)
        Dim FError As Boolean = false
        Me.FormatType = ModelAttrDef.String2txtFormatType(root.Value,FError)
        ' On a bad value only ErrTxt is set, and FormatType keeps whatever String2txtFormatType
        ' returned.
        If FError Then  myModel.ErrTxt = "Ошибка в значении параметра textFormat"
    End Sub

    ReadOnly Property IsEqual(txtformat As ModelTxtFormat) As Boolean
        Get
            Return (FormatType = txtformat.FormatType)
        End Get
    End Property

    Function Clone() As ModelTxtFormat
        Return New ModelTxtFormat(FormatType)
    End Function

    Function putXML() As XElement
        Return New XElement("textFormat", ModelAttrDef.txtFormatType2String(FormatType))
    End Function
    ''' <summary>
    ''' Запись структуры в файл
    ''' </summary>
    ''' <param name="F">ссылка на файл</param>
    ''' <param name="obj">сурукрура</param>
    Shared Sub fPut(F As PutGet, obj As ModelTxtFormat)
        F.PutInt(ModelAddCondition.ModelConditionParameterType.ModelTxtFormatClass)   ' номер типа
        ' The enum is stored as its integer value; fGet passes that integer to the constructor,
        ' which turns it back into the enum.
        F.PutInt(obj.FormatType)
    End Sub

    Shared Function fGet(F As PutGet) As ModelTxtFormat
        Return New ModelTxtFormat(F.GetInt)
    End Function

End Class
