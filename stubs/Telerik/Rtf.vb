' Stand-in for Telerik UI for WinForms: the RTF export of a rich text document, written from its
' spans.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports Telerik.WinForms.Documents.Model

Namespace Telerik.WinForms.Documents.FormatProviders.Rtf
    Public Class RtfFormatProvider
        ''' <summary>
        ''' Telerik's exporter writes the whole document model. This one writes one paragraph
        ''' holding only each span's font, size, colour and bold, encoded as ASCII.
        ''' </summary>
        Public Sub Export(document As RadDocument, output As Stream)
            Dim fonts As New List(Of String) From {document.FontFamilyName}
            Dim colours As New List(Of Color)
            For Each span In document.Spans
                If Not fonts.Contains(span.FontFamily.Source) Then fonts.Add(span.FontFamily.Source)
                If Not colours.Contains(span.ForeColor) Then colours.Add(span.ForeColor)
            Next

            Dim rtf As New StringBuilder()
            rtf.Append("{\rtf1\ansi\ansicpg1252\deff0\uc1").Append(vbCrLf)
            rtf.Append("{\fonttbl")
            For i = 0 To fonts.Count - 1
                rtf.Append("{\f").Append(i).Append("\fnil ").Append(Escape(fonts(i))).Append(";}")
            Next
            rtf.Append("}").Append(vbCrLf)
            rtf.Append("{\colortbl ;")
            For Each c In colours
                rtf.Append("\red").Append(c.R).Append("\green").Append(c.G).Append("\blue").Append(c.B).Append(";")
            Next
            rtf.Append("}").Append(vbCrLf)
            rtf.Append("\pard\sa").Append(CInt(document.ParagraphSpacingAfter * 15)).Append(vbCrLf)

            For Each span In document.Spans
                rtf.Append("\f").Append(fonts.IndexOf(span.FontFamily.Source))
                rtf.Append("\fs").Append(CInt(span.FontSize * 1.5))
                rtf.Append("\cf").Append(colours.IndexOf(span.ForeColor) + 1)
                rtf.Append(If(span.FontWeight.IsBold, "\b ", "\b0 "))
                rtf.Append(Escape(span.Text))
            Next
            rtf.Append("}").Append(vbCrLf)

            Dim bytes = Encoding.ASCII.GetBytes(rtf.ToString())
            output.Write(bytes, 0, bytes.Length)
        End Sub

        ' Newlines (CRLF, CR or LF) become \par; other control and non-ASCII characters are escaped.
        Private Shared Function Escape(text As String) As String
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < text.Length
                Dim ch = text(i)
                Select Case ch
                    Case ChrW(13), ChrW(10)
                        If ch = ChrW(13) AndAlso i + 1 < text.Length AndAlso text(i + 1) = ChrW(10) Then i += 1
                        sb.Append("\par ").Append(vbCrLf)
                    Case ChrW(9)
                        sb.Append("\tab ")
                    Case "\"c, "{"c, "}"c
                        sb.Append("\"c).Append(ch)
                    Case Else
                        Dim code = AscW(ch)
                        If code < 32 Then
                            sb.Append("\'").Append(code.ToString("x2"))
                        ElseIf code > 126 Then
                            sb.Append("\u").Append(If(code > 32767, code - 65536, code)).Append("?"c)
                        Else
                            sb.Append(ch)
                        End If
                End Select
                i += 1
            End While
            Return sb.ToString()
        End Function
    End Class
End Namespace
