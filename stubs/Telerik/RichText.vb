' Stand-in for Telerik UI for WinForms: the rich text editor, its document, spans and fonts,
' built on a RichTextBox hosted in a UserControl.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Telerik.WinControls.RichTextEditor.UI
    Public Class FontFamily
        Public Sub New(name As String)
            Source = name
        End Sub

        Public ReadOnly Property Source As String
    End Class

    Public Structure FontWeight
        Private ReadOnly _weight As Integer

        Friend Sub New(weight As Integer)
            _weight = weight
        End Sub

        Friend ReadOnly Property IsBold As Boolean
            Get
                Return _weight >= 600
            End Get
        End Property

        Public Shared Operator =(a As FontWeight, b As FontWeight) As Boolean
            Return a._weight = b._weight
        End Operator

        Public Shared Operator <>(a As FontWeight, b As FontWeight) As Boolean
            Return a._weight <> b._weight
        End Operator
    End Structure

    Public NotInheritable Class FontWeights
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Regular As New FontWeight(400)
        Public Shared ReadOnly Property Bold As New FontWeight(700)
    End Class
End Namespace

Namespace Telerik.WinForms.Documents
    Public Class DocumentPosition
        Private ReadOnly _document As Model.RadDocument

        Friend Sub New(document As Model.RadDocument)
            _document = document
        End Sub

        Public Sub MoveToLastPositionInDocument()
            If _document.Editor IsNot Nothing Then _document.Editor.ScrollToEnd()
        End Sub
    End Class
End Namespace

Namespace Telerik.WinForms.Documents.Model
    ' Sizes are in device independent pixels (1/96 inch).
    Public Class Span
        Implements IDisposable

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public Property Text As String
        Public Property ForeColor As Color = Color.Black
        Public Property FontFamily As Telerik.WinControls.RichTextEditor.UI.FontFamily
        Public Property FontWeight As Telerik.WinControls.RichTextEditor.UI.FontWeight = Telerik.WinControls.RichTextEditor.UI.FontWeights.Regular
        Public Property FontSize As Double

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class RadDocument
        Friend ReadOnly Spans As New List(Of Span)
        Friend Editor As Telerik.WinControls.UI.RadRichTextEditor
        Friend FontFamilyName As String = Control.DefaultFont.Name
        Friend FontSize As Double = Control.DefaultFont.SizeInPoints * 96 / 72
        Friend ParagraphSpacingAfter As Double

        Public Sub New()
            CaretPosition = New DocumentPosition(Me)
        End Sub

        Public ReadOnly Property CaretPosition As DocumentPosition
    End Class

    Public Class RadDocumentEditor
        Private ReadOnly _document As RadDocument

        Public Sub New(document As RadDocument)
            _document = document
        End Sub

        ' Keeps a copy with the document's font and size filled in where the span has none.
        Public Sub InsertInline(span As Span)
            Dim copy As New Span(span.Text) With {
                .ForeColor = span.ForeColor,
                .FontFamily = If(span.FontFamily, New Telerik.WinControls.RichTextEditor.UI.FontFamily(_document.FontFamilyName)),
                .FontWeight = span.FontWeight,
                .FontSize = If(span.FontSize > 0, span.FontSize, _document.FontSize)}
            ' Telerik inserts the span at the caret. This stub always appends it after all earlier
            ' spans and at the end of the box's text, wherever the caret or selection is.
            _document.Spans.Add(copy)
            If _document.Editor IsNot Nothing Then _document.Editor.ShowSpan(copy)
        End Sub
    End Class
End Namespace

Namespace Telerik.WinControls.UI
    Public Class RichTextEditorElement
        Private ReadOnly _editor As RadRichTextEditor

        Friend Sub New(editor As RadRichTextEditor)
            _editor = editor
        End Sub

        ''' <summary>
        ''' Telerik applies a font change to the current selection. Here, and in ChangeFontSize, the
        ''' change replaces the document default used by later InsertInline calls, and
        ''' ApplyDocumentFont sets that font on all text already in the box.
        ''' </summary>
        Public Sub ChangeFontFamily(family As Telerik.WinControls.RichTextEditor.UI.FontFamily)
            _editor.Document.FontFamilyName = family.Source
            _editor.ApplyDocumentFont()
        End Sub

        Public Sub ChangeFontSize(size As Double)
            _editor.Document.FontSize = size
            _editor.ApplyDocumentFont()
        End Sub
    End Class

    Public Class RadRichTextEditor
        Inherits UserControl
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly _box As New RichTextBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None}

        Public Sub New()
            Document = New Telerik.WinForms.Documents.Model.RadDocument With {.Editor = Me}
            RichTextBoxElement = New RichTextEditorElement(Me)
            Controls.Add(_box)
            BackColor = SystemColors.Window
            AddHandler _box.KeyPress, Sub(s, e) OnKeyPress(e)
            AddHandler _box.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler _box.MouseMove, Sub(s, e) OnMouseMove(e)
            AddHandler _box.MouseUp, Sub(s, e) OnMouseUp(e)
        End Sub

        Public ReadOnly Property Document As Telerik.WinForms.Documents.Model.RadDocument
        Public ReadOnly Property RichTextBoxElement As RichTextEditorElement

        Public Property IsReadOnly As Boolean
            Get
                Return _box.ReadOnly
            End Get
            Set(value As Boolean)
                _box.ReadOnly = value
            End Set
        End Property

        ''' <summary>
        ''' Telerik sets this spacing on the selected paragraphs. Here the value is only kept for
        ''' RtfFormatProvider's export, and the spacing of the displayed text does not change.
        ''' </summary>
        Public Sub ChangeParagraphSpacingAfter(spacing As Double)
            Document.ParagraphSpacingAfter = spacing
        End Sub

        Public Overrides Property Text As String
            Get
                Return _box.Text
            End Get
            Set(value As String)
                _box.Text = value
            End Set
        End Property

        Protected Overrides Sub OnBackColorChanged(e As EventArgs)
            MyBase.OnBackColorChanged(e)
            _box.BackColor = BackColor
        End Sub

        Public Overrides Sub ResetText()
            _box.Clear()
            Document.Spans.Clear()
        End Sub

        Friend Sub ApplyDocumentFont()
            _box.Font = New Font(Document.FontFamilyName, CSng(Document.FontSize), GraphicsUnit.Pixel)
        End Sub

        Friend Sub ShowSpan(span As Telerik.WinForms.Documents.Model.Span)
            _box.Select(_box.TextLength, 0)
            _box.SelectionColor = span.ForeColor
            _box.SelectionFont = New Font(span.FontFamily.Source, CSng(span.FontSize),
                                          If(span.FontWeight.IsBold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel)
            _box.SelectedText = span.Text
        End Sub

        Friend Sub ScrollToEnd()
            _box.Select(_box.TextLength, 0)
            _box.ScrollToCaret()
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
