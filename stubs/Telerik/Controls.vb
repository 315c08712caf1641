' Stand-in for Telerik UI for WinForms: the form, the plain Rad controls and the progress bar,
' built on System.Windows.Forms.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Telerik.WinControls.Enumerations
    Public Enum ToggleState
        Off
        [On]
        Indeterminate
    End Enum
End Namespace

Namespace Telerik.WinControls
    Public Class RadRootElement
        ''' <summary>
        ''' Nothing in this stub reads this flag, whereas Telerik uses it to clip the form to the
        ''' shape of its root element.
        ''' </summary>
        Public Property ApplyShapeToControl As Boolean
    End Class
End Namespace

Namespace Telerik.WinControls.UI
    Public Class RadForm
        Inherits Form
        Implements ISupportInitialize

        Public ReadOnly Property RootElement As New RadRootElement

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadButton
        Inherits Button
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadLabel
        Inherits Label
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadPanel
        Inherits Panel
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadTextBoxControl
        Inherits TextBox
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadCheckBox
        Inherits CheckBox
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadRadioButton
        Inherits RadioButton
        Implements ISupportInitialize

        Public Property CheckState As CheckState
            Get
                Return If(Checked, CheckState.Checked, CheckState.Unchecked)
            End Get
            Set(value As CheckState)
                Checked = (value = CheckState.Checked)
            End Set
        End Property

        Public Property ToggleState As Enumerations.ToggleState
            Get
                Return If(Checked, Enumerations.ToggleState.On, Enumerations.ToggleState.Off)
            End Get
            Set(value As Enumerations.ToggleState)
                Checked = (value = Enumerations.ToggleState.On)
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ' TrackBar already implements ISupportInitialize.
    Public Class RadTrackBar
        Inherits TrackBar

        ''' <summary>
        ''' Telerik's RadTrackBar types Maximum and Value as Single, but this stub keeps only whole
        ''' numbers: CInt rounds to the nearest integer with halves going to even, so 7.5 becomes 8
        ''' and 2.5 becomes 2.
        ''' </summary>
        Public Shadows Property Maximum As Single
            Get
                Return MyBase.Maximum
            End Get
            Set(value As Single)
                MyBase.Maximum = CInt(value)
            End Set
        End Property

        Public Shadows Property Value As Single
            Get
                Return MyBase.Value
            End Get
            Set(value As Single)
                MyBase.Value = CInt(value)
            End Set
        End Property
    End Class

    Public Class ListViewDataItem
        Private _checkState As Enumerations.ToggleState
        Friend Owner As RadCheckedListBox

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public Property Text As String

        Public Property Enabled As Boolean = True

        Public Property CheckState As Enumerations.ToggleState
            Get
                Return _checkState
            End Get
            Set(value As Enumerations.ToggleState)
                _checkState = value
                If Owner IsNot Nothing Then Owner.ShowState(Me)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class ListViewDataItemCollection
        Inherits ObjectModel.Collection(Of ListViewDataItem)
        Private ReadOnly _owner As RadCheckedListBox

        Friend Sub New(owner As RadCheckedListBox)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As ListViewDataItem)
            MyBase.InsertItem(index, item)
            item.Owner = _owner
            _owner.BaseItems.Insert(index, item)
            _owner.ShowState(item)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each existing In Me
                existing.Owner = Nothing
            Next
            MyBase.ClearItems()
            _owner.BaseItems.Clear()
        End Sub
    End Class

    ' A checked list of ListViewDataItem; the user can't change a disabled item's check.
    Public Class RadCheckedListBox
        Inherits CheckedListBox
        Implements ISupportInitialize

        Private ReadOnly _items As ListViewDataItemCollection
        Private _syncing As Boolean

        Public Sub New()
            _items = New ListViewDataItemCollection(Me)
            CheckOnClick = True
        End Sub

        Public Shadows ReadOnly Property Items As ListViewDataItemCollection
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property BaseItems As CheckedListBox.ObjectCollection
            Get
                Return MyBase.Items
            End Get
        End Property

        Friend Sub ShowState(item As ListViewDataItem)
            Dim index = _items.IndexOf(item)
            If index < 0 Then Return
            Dim state As CheckState
            Select Case item.CheckState
                Case Enumerations.ToggleState.On : state = CheckState.Checked
                Case Enumerations.ToggleState.Indeterminate : state = CheckState.Indeterminate
                Case Else : state = CheckState.Unchecked
            End Select
            _syncing = True
            Try
                SetItemCheckState(index, state)
            Finally
                _syncing = False
            End Try
        End Sub

        Protected Overrides Sub OnItemCheck(e As ItemCheckEventArgs)
            If Not _syncing AndAlso e.Index >= 0 AndAlso e.Index < _items.Count Then
                Dim item = _items(e.Index)
                If Not item.Enabled Then
                    e.NewValue = e.CurrentValue
                Else
                    Select Case e.NewValue
                        Case CheckState.Checked : item.CheckState = Enumerations.ToggleState.On
                        Case CheckState.Indeterminate : item.CheckState = Enumerations.ToggleState.Indeterminate
                        Case Else : item.CheckState = Enumerations.ToggleState.Off
                    End Select
                End If
            End If
            MyBase.OnItemCheck(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class ProgressBarEventArgs
        Inherits EventArgs
    End Class

    ' Draws the share of Value1 between Minimum and Maximum, with Text centred on it.
    Public Class RadProgressBar
        Inherits Control
        Implements ISupportInitialize

        Private _minimum As Integer
        Private _maximum As Integer = 100
        Private _value1 As Integer

        Public Event ValueChanged(sender As Object, e As ProgressBarEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property Minimum As Integer
            Get
                Return _minimum
            End Get
            Set(value As Integer)
                _minimum = value
                If _maximum < value Then _maximum = value
                Value1 = _value1
                Invalidate()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(value As Integer)
                _maximum = value
                If _minimum > value Then _minimum = value
                Value1 = _value1
                Invalidate()
            End Set
        End Property

        Public Property Value1 As Integer
            Get
                Return _value1
            End Get
            Set(value As Integer)
                value = Math.Max(_minimum, Math.Min(_maximum, value))
                If value = _value1 Then Return
                _value1 = value
                Invalidate()
                RaiseEvent ValueChanged(Me, New ProgressBarEventArgs())
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            Dim r = ClientRectangle
            g.Clear(BackColor)
            If _maximum > _minimum Then
                Dim w = CInt(r.Width * CDbl(_value1 - _minimum) / (_maximum - _minimum))
                Using b As New SolidBrush(Color.FromArgb(102, 178, 255))
                    g.FillRectangle(b, 0, 0, w, r.Height)
                End Using
            End If
            g.DrawRectangle(SystemPens.ControlDark, 0, 0, r.Width - 1, r.Height - 1)
            Using b As New SolidBrush(ForeColor),
                  f As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString(Text, Font, b, r, f)
            End Using
            MyBase.OnPaint(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
