' Stand-in for Aspose.Words' DocumentBuilder, Font and ParagraphFormat: only the members
' Report.vb calls. Each run of text keeps the font in force when it was written; a paragraph
' keeps its own format, which the next paragraph starts from.
Namespace Global.Aspose.Words
    Public Class DocumentBuilder
        Private Doc As Document
        Private Current As Paragraph
        Public ReadOnly Property Font As New Font

        Public Sub New(ByVal _Doc As Document)
            Doc = _Doc
            Current = New Paragraph
            Doc.Paragraphs.Add(Current)
        End Sub

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return Current.Format
            End Get
        End Property

        Public Property Italic As Boolean
            Get
                Return Font.Italic
            End Get
            Set(value As Boolean)
                Font.Italic = value
            End Set
        End Property

        Public Sub Write(ByVal Text As String)
            Current.Runs.Add(New KeyValuePair(Of String, Font)(Text, Font.Clone))
        End Sub

        ''' <summary>Writes the text and ends the paragraph.</summary>
        Public Sub Writeln(Optional ByVal Text As String = "")
            If Text <> "" Then Write(Text)
            Dim NextParagraph As New Paragraph
            NextParagraph.Format = Current.Format.Clone
            Current = NextParagraph
            Doc.Paragraphs.Add(Current)
        End Sub
    End Class

    Public Class Font
        Public Bold As Boolean
        Public Italic As Boolean
        Public Underline As Underline
        Public Size As Double = 12
        Public Color As Color

        Public Sub ClearFormatting()
            Bold = False
            Italic = False
            Underline = Underline.None
            Size = 12
            Color = Color.Empty
        End Sub

        Friend Function Clone() As Font
            Return CType(MemberwiseClone(), Font)
        End Function
    End Class

    Public Class ParagraphFormat
        Public Alignment As ParagraphAlignment
        ' Both indents are in points.
        Public LeftIndent As Double
        Public FirstLineIndent As Double
        Public StyleName As String = "Normal"

        Public Sub ClearFormatting()
            Alignment = ParagraphAlignment.Left
            LeftIndent = 0
            FirstLineIndent = 0
            StyleName = "Normal"
        End Sub

        Friend Function Clone() As ParagraphFormat
            Return CType(MemberwiseClone(), ParagraphFormat)
        End Function
    End Class
End Namespace
