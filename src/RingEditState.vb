Imports System.ComponentModel
Imports ZaltaLor.Common.Core.Interfaces

''' <summary>
''' Stores the manual edit state of a ring.
''' </summary>
Partial Public Class RingEditState
    Implements INotifyPropertyChanged, IDeepCloneable(Of RingEditState), ILoadable(Of RingEditState)
    ''' <summary>
    ''' Only HolesManuallyEdited and ChargesManuallyEdited raise this event when set.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public, so callers can raise a notification for any property name.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal str As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The flags in the order RingStateSerialization.Write puts them in the stream.
    ''' </summary>
    Public Sub New(holesManuallyEdited As Boolean, chargesManuallyEdited As Boolean, primersManuallyEdited As Boolean,
                   slotManuallyEdited As Boolean, surveyedHolesImported As Boolean)
        _holesManuallyEdited = holesManuallyEdited
        _chargesManuallyEdited = chargesManuallyEdited
        _primersManuallyEdited = primersManuallyEdited
        _slotManuallyEdited = slotManuallyEdited
        _surveyedHolesImported = surveyedHolesImported
    End Sub

    Public Sub New(other As RingEditState)
        Load(other)
    End Sub

#Region " Manually Edited Settings "

    ''' <summary>
    ''' Returns true if none of the flags of the RingEditState
    ''' indicate this ring was manually edited and no surveyed holes were imported.
    ''' </summary>
    ''' <value>True if unedited; false otherwise.</value>
    Public ReadOnly Property isUnedited As Boolean
        Get
            ' True only when all five flags are false; an import of surveyed holes alone
            ' counts as an edit.
            If Not Me._holesManuallyEdited _
                   AndAlso Not Me._chargesManuallyEdited _
                   AndAlso Not Me._primersManuallyEdited _
               AndAlso Not Me._slotManuallyEdited Then
                Return Not Me._surveyedHolesImported
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns true if holes, charges or primers have been manually edited.
    ''' </summary>
    Public ReadOnly Property isHoleOrProductEdited As Boolean
        Get
            ' Slot edits and surveyed imports are ignored here, unlike in isUnedited.
            Return Me._holesManuallyEdited OrElse Me._chargesManuallyEdited OrElse Me._primersManuallyEdited
        End Get
    End Property

    ''' <summary>
    ''' Passed as the PropertyName of the notification, so listeners can compare against this
    ''' constant.
    ''' </summary>
    Public Const PI_HOLES_MANUALLY_EDITED As String = "HolesManuallyEdited"
    Private _holesManuallyEdited As Boolean

    ''' <summary>
    ''' Indicates whether holes have been manually edited.
    ''' </summary>
    Public Property HolesManuallyEdited As Boolean
        Get
            Return _holesManuallyEdited
        End Get
        Set(ByVal value As Boolean)
            ' Assigning the current value returns early and raises no notification.
            If value = _holesManuallyEdited Then Return
            _holesManuallyEdited = value
            OnPropertyChanged(PI_HOLES_MANUALLY_EDITED)
        End Set
    End Property

    Public Const PI_CHARGES_MANUALLY_EDITED As String = "ChargesManuallyEdited"

    Private _chargesManuallyEdited As Boolean

    ''' <summary>
    ''' Indicates whether charge data has been manually edited.
    ''' </summary>
    Public Property ChargesManuallyEdited As Boolean
        Get
            Return _chargesManuallyEdited
        End Get
        Set(ByVal value As Boolean)
            If value = _chargesManuallyEdited Then Return
            _chargesManuallyEdited = value
            OnPropertyChanged(PI_CHARGES_MANUALLY_EDITED)
        End Set
    End Property

    Private _primersManuallyEdited As Boolean

    ''' <summary>
    ''' Indicates whether primers have been manually edited.
    ''' </summary>
    Public Property PrimersManuallyEdited As Boolean
        Get
            Return _primersManuallyEdited
        End Get
        Set(ByVal value As Boolean)
            If value = _primersManuallyEdited Then Return
            _primersManuallyEdited = value
            ' no change notification is raised here
        End Set
    End Property

    Private _slotManuallyEdited As Boolean

    ''' <summary>
    ''' Indicates whether slots have been manually edited.
    ''' </summary>
    Public Property SlotManuallyEdited As Boolean
        Get
            Return _slotManuallyEdited
        End Get
        Set(ByVal value As Boolean)
            ' Like PrimersManuallyEdited, this setter raises no PropertyChanged.
            If value = _slotManuallyEdited Then Return
            _slotManuallyEdited = value
        End Set
    End Property

    Private _surveyedHolesImported As Boolean
    ''' <summary>
    ''' Indicates that surveyed holes have been imported.
    ''' </summary>
    Public Property SurveyedHolesImported As Boolean
        Get
            Return _surveyedHolesImported
        End Get
        Set(ByVal value As Boolean)
            ' Raises no PropertyChanged, yet still changes the result of isUnedited.
            If _surveyedHolesImported = value Then Return
            _surveyedHolesImported = value
        End Set
    End Property

    ''' <summary>
    ''' Clears all the settings.
    ''' </summary>
    Public Sub Clear()
        ' Writes the backing fields directly, so no PropertyChanged is raised, even for holes
        ' and charges.
        _holesManuallyEdited = False
        _chargesManuallyEdited = False
        _primersManuallyEdited = False
        _surveyedHolesImported = False
        _slotManuallyEdited = False
    End Sub

#End Region


    Public Function DeepClone() As RingEditState Implements IDeepCloneable(Of RingEditState).DeepClone
        ' Builds the copy through the constructor that takes a RingEditState.
        Return New RingEditState(Me)
    End Function

    ''' <summary>
    ''' Copies all five flags over the current ones without raising notifications; a Nothing
    ''' item throws NullReferenceException.
    ''' </summary>
    Public Sub Load(item As RingEditState) Implements ILoadable(Of RingEditState).Load
        Me._primersManuallyEdited = item._primersManuallyEdited
        Me._holesManuallyEdited = item._holesManuallyEdited
        Me._chargesManuallyEdited = item._chargesManuallyEdited
        Me._slotManuallyEdited = item._slotManuallyEdited
        Me._surveyedHolesImported = item._surveyedHolesImported
    End Sub
End Class
