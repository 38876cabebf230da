' Backs up slots and slot decks so they can be restored, orders priming rules by a chosen
' property, and defines an exception that carries a drill rig and a slot pattern. Each backup
' keeps a reference to its live object plus a copy taken at construction. Its Restore passes the
' backup itself to that object's Restore method. Every class and the module run
' LicenseManager.Validate in a shared constructor, so first use of any of them can throw
' LicenseException.
Imports System.ComponentModel
Imports ZaltaLor.Common.Sorting

Namespace Common.Core
<LicenseProvider(GetType(j.gg))> _
Public Class SlotBackup
    Public ReadOnly Property Slot As Slot

    Public ReadOnly Property DeepCopy As Slot

    Public ReadOnly Property HolesBackup As List(Of HoleBackup)

    Public ReadOnly Property SlotDecksBackup As List(Of SlotDeckBackup)

    ''' <summary>
    ''' The copy keeps the slot's ring, which Restore puts back.
    ''' </summary>
    Public Sub New(slot As Slot)
        Me.Slot = slot
        ' The copy is taken once, here, so a later Restore hands back the state as it was when
        ' this backup was built.
        DeepCopy = slot.Clone()
        DeepCopy.Ring = slot.Ring
        ' Each hole and deck gets its own backup, in the slot's current enumeration order.
        HolesBackup = slot.Holes.Select(Function(h) New HoleBackup(h)).ToList()
        SlotDecksBackup = slot.Decks.Select(Function(d) New SlotDeckBackup(d)).ToList()
    End Sub

    Public Sub Restore()
        If Slot Is Nothing Then Throw New Exception("Missing slot pattern")
        ' The whole backup is passed, so Slot.Restore can use DeepCopy, HolesBackup and
        ' SlotDecksBackup together.
        Slot.Restore(Me)
    End Sub

    Shared Sub New()
        LicenseManager.Validate(GetType(SlotBackup))
    End Sub
End Class

<LicenseProvider(GetType(j.gg))> _
Public Class SlotDeckBackup
    Public ReadOnly Property SlotDeck As SlotDeck

    Public ReadOnly Property DeepCopy As SlotDeck

    ''' <summary>
    ''' The copy holds the deck's parameters, slot and the same charges.
    ''' </summary>
    Public Sub New(slotDeck As SlotDeck)
        Me.SlotDeck = slotDeck
        ' Built through the constructor rather than a clone, so the copy holds only these three
        ' values plus the charges added next.
        DeepCopy = New SlotDeck(slotDeck.CollarParameter, slotDeck.ToeParameter, slotDeck.Slot)
        DeepCopy.Charges.AddRange(slotDeck.Charges)
    End Sub

    Public Sub Restore()
        If SlotDeck Is Nothing Then Throw New Exception("Missing slot deck pattern")
        SlotDeck.Restore(Me)
    End Sub

    Shared Sub New()
        LicenseManager.Validate(GetType(SlotDeckBackup))
    End Sub
End Class

<LicenseProvider(GetType(j.gg))> _
Public Class CustomDrillDirectionAngleValues
    Property StartAngle As Double

    Property EndAngle As Double

    Property UseEndAngle As Boolean

    Shared Sub New()
        LicenseManager.Validate(GetType(CustomDrillDirectionAngleValues))
    End Sub
End Class


<LicenseProvider(GetType(j.gg))> _
Public Class PrimingRuleComparer
    Implements IComparer(Of PrimingRule)

    Private _asc As Boolean
    Private _sortProperty As String

    Public Function Compare(x As PrimingRule, y As PrimingRule) As Integer Implements IComparer(Of PrimingRule).Compare
        ' Values are read by reflection, from the property named by _sortProperty on each rule's
        ' runtime type.
        Dim o1 As Object = x.[GetType]().GetProperty(_sortProperty).GetValue(x)
        Dim o2 As Object = y.[GetType]().GetProperty(_sortProperty).GetValue(y)

        ' MeasurementType values are ordered by their localized description in natural order, not
        ' by enum number. The natural comparer applies _asc itself, which is why this branch
        ' returns early.
        If String.Equals(_sortProperty, NameOf(PrimingRule.MeasurementType)) Then
            Dim enumDescription1 As String = LocalizableDescriptionAttribute.GetEnumDescription(DirectCast(o1, [Enum]), 0)
            Dim enumDescription2 As String = LocalizableDescriptionAttribute.GetEnumDescription(DirectCast(o2, [Enum]), 0)
            Return New ZaltaLor.Common.Sorting.NaturalSortComparer(_asc).CompareValues(enumDescription1, enumDescription2)
        End If

        ' Other properties use the invariant comparer, which relies on IComparable and puts
        ' Nothing first.
        Dim lhs = System.Collections.Comparer.DefaultInvariant.Compare(o1, o2)

        ' A descending sort flips the sign: -1 with _asc False becomes 1.
        Return lhs * If(_asc, 1, -1)
    End Function

    Shared Sub New()
        LicenseManager.Validate(GetType(PrimingRuleComparer))
    End Sub
End Class

<Serializable()> _
<LicenseProvider(GetType(j.gg))> _
Public Class DrillRigMissingHoleDiametersException
    Inherits Exception

    Property Drill As DrillRig
    Property Slot As SlotPattern

    ''' <summary>
    ''' These constructors only forward to Exception; the thrower sets Drill and Slot afterwards.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    <System.Security.SecuritySafeCritical()> _
    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Shared Sub New()
        LicenseManager.Validate(GetType(DrillRigMissingHoleDiametersException))
    End Sub
End Class

<LicenseProvider(GetType(j.gg))> _
Public Module DrillRigPivotType
    ''' <summary>
    ''' In a module, Sub New is the shared constructor, run once before the module is first used.
    ''' </summary>
    Sub New()
        LicenseManager.Validate(GetType(DrillRigPivotType))
    End Sub

    Public Enum TypeOfDrillPivotRegion
        ConstantElevation = 0
    End Enum
End Module

End Namespace
