''' <summary>
''' Binary writer and reader for the fPut/fGet methods of the model classes. Put and Get calls
''' must come in the same order. A list header is the element count, -1 for a list that is
''' Nothing.
''' </summary>
Class PutGet
    Private W As IO.BinaryWriter
    Private R As IO.BinaryReader

    Public Sub New(ByVal Stream As IO.Stream)
        If Stream.CanWrite Then W = New IO.BinaryWriter(Stream, Text.Encoding.UTF8)
        If Stream.CanRead Then R = New IO.BinaryReader(Stream, Text.Encoding.UTF8)
    End Sub

    Public Sub PutInt(ByVal Value As Integer)
        W.Write(Value)
    End Sub
    Public Function GetInt() As Integer
        Return R.ReadInt32()
    End Function

    Public Sub PutStr(ByVal Value As String)
        W.Write(If(Value, ""))
    End Sub
    Public Function GetStr() As String
        Return R.ReadString()
    End Function

    Public Sub PutBol(ByVal Value As Boolean)
        W.Write(Value)
    End Sub
    Public Function GetBol() As Boolean
        Return R.ReadBoolean()
    End Function

    Public Sub PutDbl(ByVal Value As Double)
        W.Write(Value)
    End Sub
    Public Function GetDbl() As Double
        Return R.ReadDouble()
    End Function

    ''' <summary>Writes the header and returns True when the elements are to follow.</summary>
    Public Function PutListHeader(ByVal List As ICollection) As Boolean
        If List Is Nothing Then
            PutInt(-1)
            Return False
        End If
        PutInt(List.Count)
        Return True
    End Function
    Public Function GetListHeader() As Integer
        Return GetInt()
    End Function

    ''' <summary>Writes the marker and returns True when obj is Nothing.</summary>
    Public Function PutIsObjectNothing(ByVal obj As Object) As Boolean
        PutBol(obj Is Nothing)
        Return obj Is Nothing
    End Function
    Public Function GetIsObjectNothing() As Boolean
        Return GetBol()
    End Function
End Class
