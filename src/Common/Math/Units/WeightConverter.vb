' Adapts the Weight conversions to the UnitConverter members by holding a base unit and a target
' unit as Weight.unit values. The constructors that take integers cast their indices without
' checking them, while the TargetIndex setter and getName reject undefined values. ConvertFromBase
' and ConvertToBase pass the two stored units to Weight.Convert in opposite orders.
Namespace Common.Math.Units

    Public Partial Class WeightConverter

        Inherits UnitConverter

        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            base_unit = CType(baseUnitIndex, Weight.unit)
            target_unit = CType(targetUnitIndex, Weight.unit)
        End Sub

        '''<summary>
        '''初始化WeightConverter类的新实例
        '''</summary>
        Public Sub New()
            ' Defaults to kilogram as the base unit and pound as the target.
            Me.New(Weight.unit.kilogram, Weight.unit.pound)
        End Sub

        '''<summary>
        '''初始化WeightConverter类的新实例
        '''</summary>
        Public Sub New(ByVal baseUnitIndex As Integer)
            ' Base and target start as the same unit.
            Me.New(baseUnitIndex, baseUnitIndex)
        End Sub

        Private base_unit As Weight.unit
        Private target_unit As Weight.unit

        Public Overrides ReadOnly Property BaseIndex As Integer
            Get
                Return base_unit
            End Get
        End Property

        Public Overrides Property TargetIndex As Integer
            Get
                Return target_unit
            End Get
            Set(ByVal value As Integer)
                ' An undefined index is ignored and the previous target is kept, so this setter
                ' never throws.
                Dim flag As Boolean = [Enum].IsDefined(GetType(Weight.unit), value)
                If flag Then
                    target_unit = CType(value, Weight.unit)
                End If
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            Dim str As String
            ' Returns an empty string for undefined indices instead of calling Weight.getName.
            If Not [Enum].IsDefined(GetType(Weight.unit), unitIndex) Then
                str = String.Empty
            Else
                str = Weight.getName(CType(unitIndex, Weight.unit))
            End If
            Return str
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            Return Weight.Convert(value, base_unit, target_unit)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            Return Weight.Convert(value, target_unit, base_unit)
        End Function

        Public Overrides Function GetUnitType() As Type
            Return GetType(Weight.unit)
        End Function
    End Class
End Namespace
