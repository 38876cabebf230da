Imports System.ComponentModel
Imports ZaltaLor.Common.Import
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core

    Public Class SlotDeck
        Implements INotifyPropertyChanged

        Sub New()
            ' Charges is read-only, so this is its only assignment and the list is never Nothing;
            ' callers change its contents, not the list itself.
            Me.Charges = New List(Of Charge)
        End Sub

        Sub New(ByVal collarParameter As Double, ByVal toeParameter As Double, ByVal slot As Slot)
            Me.New()
            _collarParameter = collarParameter
            _toeParameter = toeParameter
            _slot = slot
        End Sub

        ''' <summary>
        ''' The charges contained by the slot
        ''' </summary>
        Public ReadOnly Property Charges As List(Of Charge)

        ''' <summary>
        ''' The collar of the slot
        ''' </summary>
        Public ReadOnly Property Collar As Point3
            Get
                ' Collar sits at -CollarParameter on the local Y axis before mapping back to slot
                ' coordinates; with Slot unset this line throws.
                Return New Point3(0, -CollarParameter, 0).transform(Slot.Coordinates.getInverseXZTransform())
            End Get
        End Property

        ''' <summary>
        ''' The toe of the slot
        ''' </summary>
        Public ReadOnly Property Toe As Point3
            Get
                ' Same mapping as Collar, at -ToeParameter; Slot must be set.
                Return New Point3(0, -ToeParameter, 0).transform(Slot.Coordinates.getInverseXZTransform())
            End Get
        End Property

        ''' <summary>
        ''' The length of the slot
        ''' The length is derived from the collar and toe parameters. The collar parameter may be greater than the toe
        ''' parameter, so that the return value may be negative.
        ''' </summary>
        Public ReadOnly Property Length As Double
            Get
                Return ToeParameter - CollarParameter
            End Get
        End Property

        ''' <summary>
        ''' The total charge length of the slot deck
        ''' </summary>
        Public ReadOnly Property TotalChargeLength As Double
            Get
                ' sum up the charge lengths
                Dim len = 0.0
                For Each charge In Me.Charges
                    ' An empty Charges list gives 0.
                    len += charge.length
                Next
                Return len
            End Get
        End Property

        ''' <summary>
        ''' The total mass of explosives (kg) in the slot
        ''' </summary>
        Public ReadOnly Property MassOfExplosives As Double
            Get
                ' sum up the charge masses
                Dim mass = 0.0
                For Each charge In Me.Charges
                    mass += charge.mass
                Next
                Return mass
            End Get
        End Property

        ''' <summary>
        ''' How many primers are there in all the charge
        ''' </summary>
        Public ReadOnly Property PrimerCount As Integer
            Get
                Dim numPrimers = 0

                ' sum up the primers
                For Each charge In Me.Charges
                    numPrimers += charge.primingPoints.Count
                Next
                Return numPrimers
            End Get
        End Property

        Private _slot As Slot

        Public Property Slot() As Slot
            Get
                Return _slot
            End Get
            Set(ByVal value As Slot)
                ' Reference comparison, so assigning the same instance raises no event.
                If _slot Is value Then Return

                _slot = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Slot)))
            End Set
        End Property

        Private _collarParameter As Double

        ''' <summary>
        ''' collar parameter on the slot axis
        ''' </summary>
        Public Property CollarParameter() As Double
            Get
                Return _collarParameter
            End Get
            Set(value As Double)
                ' Exact Double comparison; any difference, however small, raises the event.
                Dim notEqual As Boolean = _collarParameter <> value
                If Not notEqual Then Return
                _collarParameter = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CollarParameter)))
            End Set
        End Property

        Private _toeParameter As Double

        ''' <summary>
        ''' toe parameter on the slot axis
        ''' </summary>
        Public Property ToeParameter() As Double
            Get
                Return _toeParameter
            End Get
            Set(value As Double)
                Dim notEqual As Boolean = _toeParameter <> value
                If Not notEqual Then Return

                _toeParameter = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ToeParameter)))
            End Set
        End Property

        ''' <summary> 
        ''' We expect all charge points to have the exact same blast ID.
        ''' If so, we set the Blast ID as the slot deck ID. If any charge has a different blast ID, we set the Slot Deck ID to -1 meaning "mixed".
        ''' </summary>
        Public ReadOnly Property BlastId As Integer
            Get
                ' For example, ids {3, 3} give 3 and {3, 4} give -1. An empty Charges list also
                ' gives -1, so -1 alone does not tell "mixed" from "no charges".
                Dim blastIds = Me.Charges.Select(Function(x) x.BlastId).Distinct
                If blastIds.Count = 1 Then
                    Return blastIds.First
                Else
                    Return -1
                End If

            End Get
        End Property


        ''' <summary> 
        ''' Set the charge's primers' blast id 
        ''' </summary>
        Public Sub SetAllBlastIDs(id As Integer)
            ' -1 is accepted so that every charge can be set to the same value BlastId returns for
            ' "mixed".
            If id < -1 Then
                Throw New ArgumentOutOfRangeException(NameOf(id), id, "Blast ID cannot be less than -1")
            End If
            For Each charge In Me.Charges
                charge.BlastId = id
            Next
        End Sub

        ''' <summary> 
        ''' Restore with a backup based on my own implementation of the Clone() method 
        ''' </summary>
        Public Sub Restore(backup As SlotDeckBackup)
            ' Checked first so a null backup leaves the deck unchanged.
            If backup Is Nothing Then Throw New System.Exception("backup is null")
            ' The list is cleared and refilled in place, so holders of the Charges reference see
            ' the restored charges; no PropertyChanged is raised for Charges.
            Charges.Clear()
            Charges.AddRange(backup.DeepCopy.Charges)
            ' These setters raise PropertyChanged only for values that differ from the current
            ' ones.
            Slot = backup.DeepCopy.Slot
            CollarParameter = backup.DeepCopy.CollarParameter
            ToeParameter = backup.DeepCopy.ToeParameter
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' These equal the names passed in PropertyChangedEventArgs, so handlers can compare
        ''' against them.
        ''' </summary>
        Public Const CHARGES_PROPERTY_IDENTIFIER As String = NameOf(Charges)
        Public Const SLOT_PROPERTY_IDENTIFIER As String = NameOf(Slot)
        Public Const COLLAR_PARAMETER_PROPERTY_IDENTIFIER As String = NameOf(CollarParameter)
        Public Const TOE_PARAMETER_PROPERTY_IDENTIFIER As String = NameOf(ToeParameter)
    End Class
End Namespace
