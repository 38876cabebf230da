' A Windows Forms combo box that keeps a list of doubles in base units and shows each one as
' rounded text, converted through a UnitConverter unless base units are displayed. The nested
' DoubleCollection keeps the base-unit list and the inherited list of shown strings in step, index
' by index, so SelectedIndex maps a shown string back to its base value. Key presses and pastes
' are filtered. On validation the text is parsed, range-checked, converted to base and stored in
' Value; text that fails either check is replaced by the last accepted text. Changing unit display
' or rounding rebuilds the shown strings.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Units
Imports System.Windows.Forms
Imports ZaltaLor.Common.Math.Rounding
Imports ZaltaLor.Common.Math

Namespace Common.BindingComponents
<System.ComponentModel.LicenseProvider(GetType(UULicenseProvider))> Public Class NumericComboBox
    Implements IUnitDisplay
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Windows message for a paste into the edit portion, caught in WndProc so bad clipboard text
    ''' can be refused.
    ''' </summary>
    Const WM_PASTE As Int32 = &H302

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region " Properties "
    Public Property MinimumValue() As Double

    Public Property MaximumValue() As Double

    Private m_RoundToNearest As Double
    Public Property RoundToNearest() As Double
        Get
            Return m_RoundToNearest
        End Get
        Set(ByVal Value As Double)
            m_RoundToNearest = Value
            ' Rebuilds the shown list strings with the new step; the current Text is not
            ' reformatted here.
            UpdateAvailableItems()
        End Set
    End Property

    Private m_RoundingOptions As RoundingOptions
    Public Property RoundingOptions() As RoundingOptions
        Get
            Return m_RoundingOptions
        End Get
        Set(ByVal Value As RoundingOptions)
            m_RoundingOptions = Value
            UpdateAvailableItems()
        End Set
    End Property

    Private m_DisplayBaseUnits As Boolean
    Public Property DisplayBaseUnits() As Boolean Implements IUnitDisplay.DisplayBaseUnits
        Get
            Return m_DisplayBaseUnits
        End Get
        Set(ByVal Value As Boolean)
            ' UpdateUnits compares against the stored flag and sets it itself, so it must run
            ' while the field still holds the old mode.
            If Value = m_DisplayBaseUnits Then Exit Property
            UpdateUnits(Value)
            m_DisplayBaseUnits = Value
        End Set
    End Property

    Public Property Units() As UnitConverter Implements IUnitDisplay.Units

    <System.ComponentModel.Browsable(False)> _
  <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Value() As Double Implements IUnitDisplay.Value
        Get
            Return m_Value
        End Get
        Set(ByVal Value As Double)
            ' In the designer the setter changes neither the text nor m_Value.
            If Me.DesignMode Then Exit Property

            ' Value is held in base units, so text is converted only when the other unit is
            ' displayed.
            If DisplayBaseUnits Then
                Me.Text = MakeTextString(Value)
            Else
                Me.Text = MakeTextString(FromBase(Value))
            End If
            ' Handlers that read Value during this event get the new value, because
            ' m_Value is assigned before the event.
            'Note m_value is set in the select index changed event if the user enters the data in that way
            'or it is set on the validateing event if the user enters the data in that way.
            m_Value = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            Exit Property
        End Set
    End Property
    ''' <summary>
    ''' Built with a reference to this control so that list changes reach the shown strings too.
    ''' </summary>
    Private m_Items As New DoubleCollection(Me)
    Private m_Value As Double
    ''' <summary>
    ''' Last text that passed validation; while it is Nothing, RestoreBackup leaves the text as it
    ''' is.
    ''' </summary>
    Private m_BackupText As String
    <System.ComponentModel.Category("Behavior")> _
    <System.ComponentModel.Description("List of Doules(in Base Units) that the User May Choose From")> _
 <System.ComponentModel.DisplayName("Items")> _
 Public ReadOnly Property Items() As DoubleCollection
        Get
            Return m_Items
        End Get
    End Property
    ''' <summary>
    ''' The inherited string list that the combo box actually draws, hidden behind the public Items
    ''' of doubles.
    ''' </summary>
    Private ReadOnly Property DoubleItems() As ObjectCollection
        Get
            Return MyBase.Items
        End Get
    End Property

    ''' <summary>
    ''' The getter gives Nothing and the setter refuses any non-null value, so the shown list cannot
    ''' be bound apart from Items.
    ''' </summary>
    Public Property DataSource() As Object
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
            If Value IsNot Nothing Then Throw New NotImplementedException("DataSource Not allowed in This Control")
        End Set
    End Property

    Public Property DisplayMember() As String
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then Throw New NotImplementedException("DisplayMember Not Allowed in This Control")
        End Set
    End Property

    Public Property ValueMember() As String
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then Throw New NotImplementedException("ValueMember Not Allowed in This Control")
        End Set
    End Property

    Public Property SelectedValue() As Object
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
            If Value IsNot Nothing Then Throw New NotImplementedException("SelectedValue Not Allowed in This Control")
        End Set
    End Property
#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' A SelectedIndex of -1, meaning no selection, leaves Value unchanged.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)
        ' Items holds base-unit values in the same order as the shown strings, so SelectedIndex
        ' addresses both. Value is stored first, so SelectedIndexChanged and SelectedValueChanged
        ' handlers read the new value.
        If Me.SelectedIndex >= 0 Then Me.Value = Me.Items(Me.SelectedIndex)
        MyBase.OnSelectedIndexChanged(e)
    End Sub

    ''' <summary>
    ''' Returns the number unchanged when there is no converter or base units are displayed; ToBase
    ''' below follows the same rule in reverse.
    ''' </summary>
    Private Function FromBase(ByVal number As Double) As Double
        If Me.Units Is Nothing OrElse Me.DisplayBaseUnits Then Return number
        Return Me.Units.ConvertFromBase(number)
    End Function

    Private Function ToBase(ByVal number As Double) As Double
        If Me.Units Is Nothing OrElse Me.DisplayBaseUnits Then Return number
        Return Me.Units.ConvertToBase(number)
    End Function

    ''' <summary>
    ''' The flag is stored first because FromBase and UpdateAvailableItems read it. In DropDownList
    ''' mode, Value is assigned again so the text is rewritten from the stored value and
    ''' PropertyChanged is raised.
    ''' </summary>
    Public Sub UpdateUnits(ByVal is_baseunit As Boolean) Implements IUnitDisplay.UpdateUnits
        If DesignMode Then Return
        If (is_baseunit = DisplayBaseUnits) Then Exit Sub
        m_DisplayBaseUnits = is_baseunit
        If is_baseunit Then
            Text = MakeTextString(m_Value)
            UpdateAvailableItems()
            If DropDownStyle = ComboBoxStyle.DropDownList Then Value = Me.m_Value
        Else
            Text = MakeTextString(FromBase(m_Value))
            UpdateAvailableItems()
            If DropDownStyle = ComboBoxStyle.DropDownList Then Value = Me.m_Value
        End If
    End Sub

    ''' <summary>
    ''' Clears only the shown strings and refills them from m_Items in the same order, so indexes
    ''' still line up.
    ''' </summary>
    Private Sub UpdateAvailableItems()
        DoubleItems.Clear()

        For Each i As Double In m_Items
            DoubleItems.Add(MakeTextString(FromBase(i)))
        Next
    End Sub


    ''' <summary>
    ''' Judges the key against the text as it would look after the key replaces the selection.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)

        Dim _DecimalSep As String
        Dim _NegativeSep As String
        _DecimalSep = CultureHelper.NumberDecimalSeparator
        _NegativeSep = CultureHelper.NegativeSign

        Dim n As String = Text
        n = n.Remove(SelectionStart, SelectionLength)
        n = n.Insert(SelectionStart, e.KeyChar)

        ' Rejected if the result has a minus sign past position 0, or if the key is a printable
        ' non-digit that is not an allowed decimal separator or a leading negative sign. For
        ' example, text "12" with the caret at 1 becomes "1-2" when "-" is typed, so the key is
        ' refused.
        e.Handled = n.LastIndexOf("-") > 0 Or _
            (Not Char.IsControl(e.KeyChar) AndAlso _
             Not Char.IsDigit(e.KeyChar) AndAlso _
            Not ((e.KeyChar = _DecimalSep And Not Me.Text.Contains(_DecimalSep)) Or (e.KeyChar = _DecimalSep And Me.SelectedText.Contains(_DecimalSep))) AndAlso _
            (Not (e.KeyChar = _NegativeSep And Me.SelectionStart = 0)))

        MyBase.OnKeyPress(e)
    End Sub

    ''' <summary>
    ''' For a paste, the text that would result is built from the selection and the clipboard. If it
    ''' does not parse as a Double, the message is dropped and nothing is pasted; for example, "abc"
    ''' pasted over all of "12" is refused.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim DoPaste As Boolean
        DoPaste = (m.Msg = WM_PASTE)
        If DoPaste Then
            Dim s As String = Me.Text

            s = s.Remove(Me.SelectionStart, Me.SelectionLength)
            s = s.Insert(Me.SelectionStart, My.Computer.Clipboard.GetText)

            If Not TryParseString(s) Then
                Exit Sub
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' The range check uses the typed number in displayed units, before ToBase. With MinimumValue 0
    ''' and MaximumValue 10, "12" is refused: the backup text comes back and Cancel keeps focus in
    ''' the control. Both bounds default to 0, so only 0 passes until they are set.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)


        Dim result As Double

        If TryParseString(Me.Text) Then
            result = ParseString(Me.Text)

            If Not (result >= Me.MinimumValue AndAlso result <= Me.MaximumValue) Then
                RestoreBackup()
                e.Cancel = True
            Else
                ' The backup moves forward only after the text passes both checks.
                m_BackupText = Me.Text
                Dim parsed As Double = ParseString(Me.Text)
                Me.Value = ToBase(parsed)
            End If
        Else
            RestoreBackup()
            e.Cancel = True
        End If

        MyBase.OnValidating(e)
    End Sub

    Private Sub RestoreBackup()
        If Not m_BackupText Is Nothing Then
            Me.Text = m_BackupText
        End If
        ' Selecting all lets the user retype straight over the restored text.
        Me.SelectAll()
    End Sub

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' Parses with the current culture and throws the number away; only success matters here.
    ''' </summary>
    Private Function TryParseString(ByVal s As String) As Boolean
        Dim st As Double
        Return Double.TryParse(s, st)
    End Function


    ''' <summary>
    ''' Gives def, which defaults to 0, when parsing fails; the callers here only call it after
    ''' TryParseString has passed.
    ''' </summary>
    Private Function ParseString(ByVal s As String, Optional ByVal def As Double = 0) As Double
        Dim d As Double
        If Double.TryParse(s, d) Then
            Return d
        Else
            Return def
        End If
    End Function

    ''' <summary>
    ''' NaN and the infinities skip Rounding and use Double's own strings. Any other number is
    ''' rounded with a new Rounding built from the current RoundingOptions and RoundToNearest.
    ''' </summary>
    Private Function MakeTextString(ByVal number As Double) As String
        Dim p As String = number.ToString
        If Double.IsNaN(number) Then
            p = Double.NaN.ToString
        ElseIf Double.IsPositiveInfinity(number) Then
            p = Double.PositiveInfinity.ToString
        ElseIf Double.IsNegativeInfinity(number) Then
            p = Double.NegativeInfinity.ToString
        Else
            Dim t As New Rounding(RoundingOptions, Me.RoundToNearest)
            p = t.RoundToString(number)
        End If
        Return p
    End Function

    ''' <summary>
    ''' Text that does not parse comes back as "0".
    ''' </summary>
    Private Function MakeTextString(ByVal input As String) As String
        Dim parsed As Double
        If Double.TryParse(input, parsed) Then
            Dim t As New Rounding(RoundingOptions, Me.RoundToNearest)
            Return t.RoundToString(parsed)
        Else
            Return "0"
        End If
    End Function

#End Region

    ''' <summary>
    ''' Runs once for the type before its first use; a failed license check throws there.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(NumericComboBox))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        Me.New()
        ' Joining the container lets the container dispose the control together with its other
        ' components.
        container.Add(Me)
    End Sub

    ''' <summary>
    ''' A list of base values whose changing members also apply the same change to the combo box's
    ''' shown strings at the same index. These members hide List's members rather than override
    ''' them.
    ''' </summary>
    <System.ComponentModel.LicenseProvider(GetType(UULicenseProvider))> _
    Public Class DoubleCollection
        Inherits List(Of Double)
        Private p_ComboBox As NumericComboBox

        Shared Sub New()
            LicenseManager.Validate(GetType(DoubleCollection))
        End Sub

        Public Sub New(ByVal cb As NumericComboBox)
            p_ComboBox = cb
        End Sub

        ''' <summary>
        ''' The value and its shown string both go to the end, so their indexes match.
        ''' </summary>
        Public Sub add(ByVal Value As Double)
            MyBase.Add(Value)
            p_ComboBox.DoubleItems.Add(p_ComboBox.MakeTextString(p_ComboBox.FromBase(Value)))
        End Sub

        ''' <summary>
        ''' Each element gets its string and its value in turn, keeping both lists the same length
        ''' as they grow.
        ''' </summary>
        Public Overloads Sub AddRange(ByVal values As IEnumerable(Of Double))
            For Each d As Double In values
                p_ComboBox.DoubleItems.Add(p_ComboBox.MakeTextString(p_ComboBox.FromBase(d)))
                MyBase.Add(d)
            Next
        End Sub

        Public Overloads Sub Clear()
            MyBase.Clear()
            p_ComboBox.DoubleItems.Clear()
        End Sub

        Public Overloads Function Contains(ByVal value As Double) As Boolean
            Return MyBase.Contains(value)
        End Function

        Public Overloads Function IndexOf(ByVal value As Double) As Integer
            Return MyBase.IndexOf(value)
        End Function

        ''' <summary>
        ''' Removes the first equal value and the string at the same index; a value that is absent
        ''' does nothing.
        ''' </summary>
        Public Overloads Sub Remove(ByVal value As Double)
            Dim index As Integer = MyBase.IndexOf(value)
            If index < 0 Then Exit Sub
            p_ComboBox.DoubleItems.RemoveAt(index)
            MyBase.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' The shown string is removed first, so a bad index throws before either list changes.
        ''' </summary>
        Public Overloads Sub RemoveAt(ByVal index As Integer)
            p_ComboBox.DoubleItems.RemoveAt(index)
            MyBase.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Inserting at the same index in both lists keeps later entries aligned.
        ''' </summary>
        Public Overloads Sub insert(ByVal index As Integer, ByVal value As Double)
            p_ComboBox.DoubleItems.Insert(index, p_ComboBox.MakeTextString(p_ComboBox.FromBase(value)))
            MyBase.Insert(index, value)
        End Sub

        Default Public Overloads Property Item(ByVal index As Integer) As Double
            Get
                Return MyBase.Item(index)
            End Get
            Set(ByVal value As Double)
                ' The stored base value changes and the shown string at the same position follows it.
                MyBase.Item(index) = value
                p_ComboBox.DoubleItems(index) = p_ComboBox.MakeTextString(p_ComboBox.FromBase(value))
            End Set
        End Property
    End Class


End Class
End Namespace
