' Design-time behaviour for UnitNumericDisplayTextbox. It adds alignment snap lines taken from the
' control's inner NumericTextBox and removes vertical resize handles.
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Windows.Forms.Design.Behavior

Namespace Common.BindingComponents
    <LicenseProvider(GetType(UULicenseProvider))>
    Public Class UnitNumericDisplayTextboxDesigner
        Inherits ControlDesigner
        Public Overrides ReadOnly Property SnapLines As Collections.IList
            Get
                ' The base collection is cast to ArrayList so extra lines can be appended to it.
                Dim snap_lines As ArrayList = CType(MyBase.SnapLines, ArrayList)

                Dim tb As UnitNumericDisplayTextbox = CType(Control, UnitNumericDisplayTextbox)

                If (Not (tb Is Nothing)) Then
                    If Not tb.NumericTextBox Is Nothing Then
                        ' Left, Right and Top come from the inner box, so neighbouring controls
                        ' align with the editable area rather than the outer control.
                        snap_lines.Add(New SnapLine(SnapLineType.Left, tb.NumericTextBox.Left, SnapLinePriority.Medium))
                        snap_lines.Add(New SnapLine(SnapLineType.Right, tb.NumericTextBox.Right, SnapLinePriority.Medium))

                        snap_lines.Add(New SnapLine(SnapLineType.Top, tb.NumericTextBox.Top, SnapLinePriority.Medium))

                        ' The baseline sits 5 pixels above the inner box's bottom; for example, a
                        ' Bottom of 23 gives a baseline at 18.
                        snap_lines.Add(New SnapLine(SnapLineType.Baseline, tb.NumericTextBox.Bottom - 5, SnapLinePriority.Medium))
                    End If
                End If

                Return snap_lines
            End Get
        End Property

        Public Overrides ReadOnly Property SelectionRules As Windows.Forms.Design.SelectionRules
            Get
                Dim ctrl As UnitNumericDisplayTextbox = CType(Me.Control, UnitNumericDisplayTextbox)
                Dim rules As Windows.Forms.Design.SelectionRules = MyBase.SelectionRules

                ' Clearing the top and bottom sizeable flags leaves only horizontal resizing in
                ' the designer.
                rules = rules And Not Windows.Forms.Design.SelectionRules.BottomSizeable
                rules = rules And Not Windows.Forms.Design.SelectionRules.TopSizeable

                Return rules
            End Get
        End Property
        Shared Sub New()
            LicenseManager.Validate(GetType(UnitNumericDisplayTextboxDesigner))
        End Sub
    End Class
End Namespace
