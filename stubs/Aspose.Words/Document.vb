' Stand-in for Aspose.Words, a paid library not used here: only the members Report.vb calls. The
' document keeps its paragraphs in memory and Save writes them as RTF, which Word and
' LibreOffice open under any name.
Namespace Global.Aspose.Words
    Public Enum ParagraphAlignment
        Left
        Center
        Justify
    End Enum

    Public Enum Underline
        None
        [Single]
    End Enum

    Public Class Document
        Friend Paragraphs As New List(Of Paragraph)

        ''' <summary>Writes the document as RTF: fonts, colour table, then one \par a paragraph.</summary>
        Public Sub Save(ByVal FileName As String)
            Dim Colors As New List(Of Color)
            Dim Body As New Text.StringBuilder
            For Each p As Paragraph In Paragraphs
                p.WriteRtf(Body, Colors)
            Next
            Dim rtf As New Text.StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Times New Roman;}}{\colortbl;")
            For Each c As Color In Colors
                rtf.Append("\red" & c.R & "\green" & c.G & "\blue" & c.B & ";")
            Next
            rtf.Append("}" & vbCrLf).Append(Body).Append("}")
            ' Writes RTF whatever extension the file name has, unlike Aspose.Words, whose
            ' Save(fileName) chooses the output format from the extension, such as .docx or .pdf.
            IO.File.WriteAllText(FileName, rtf.ToString, Text.Encoding.ASCII)
        End Sub
    End Class

    Friend Class Paragraph
        Public Format As New ParagraphFormat
        Public Runs As New List(Of KeyValuePair(Of String, Font))

        Public Sub WriteRtf(ByVal rtf As Text.StringBuilder, ByVal Colors As List(Of Color))
            rtf.Append("\pard")
            Select Case Format.Alignment
                Case ParagraphAlignment.Center : rtf.Append("\qc")
                Case ParagraphAlignment.Justify : rtf.Append("\qj")
                Case Else : rtf.Append("\ql")
            End Select
            rtf.Append("\li" & Twips(Format.LeftIndent) & "\fi" & Twips(Format.FirstLineIndent) & " ")
            For Each r In Runs
                Dim f As Font = r.Value
                rtf.Append("{\f0\fs" & CInt(f.Size * 2))
                If f.Bold Then rtf.Append("\b")
                If f.Italic Then rtf.Append("\i")
                If f.Underline = Underline.Single Then rtf.Append("\ul")
                If Not f.Color.IsEmpty Then
                    Dim c As Color = Color.FromArgb(f.Color.R, f.Color.G, f.Color.B)
                    If Not Colors.Contains(c) Then Colors.Add(c)
                    rtf.Append("\cf" & Colors.IndexOf(c) + 1)
                End If
                rtf.Append(" ")
                For Each ch As Char In r.Key
                    Select Case ch
                        Case "\"c, "{"c, "}"c : rtf.Append("\" & ch)
                        Case ChrW(0) To ChrW(127) : rtf.Append(ch)
                        Case Else : rtf.Append("\u" & If(AscW(ch) > 32767, AscW(ch) - 65536, AscW(ch)) & "?")
                    End Select
                Next
                rtf.Append("}")
            Next
            rtf.Append("\par" & vbCrLf)
        End Sub

        Private Shared Function Twips(ByVal Points As Double) As Integer
            Return CInt(Points * 20)
        End Function
    End Class
End Namespace
