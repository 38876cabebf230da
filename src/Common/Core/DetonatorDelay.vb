' Holds one detonator delay with change notification, value equality and a versioned binary
' format. The delay is a numeric delay number, a whole-number delay time and a comment. Write and
' Read define the stream format, and Clone round-trips an instance through a memory stream using
' them. The dirty-tracking members build on Clone and Equals: Reset stores a clone as the
' baseline, IsDirty compares against it and Revert hands it back. DataSaveClass is a plain
' property bag for moving the same three values in and out of other save formats, and both classes
' validate their license in a shared constructor before first use.
Imports iRing.Utilities.Serialization.Binary
Imports System.ComponentModel
Imports System.IO
Imports ZaltaLor.Common.Core.Interfaces

Namespace Common.Core
''' <summary>
'''   Creates a delay value to be associated with a detonator, and inserted as 
'''   an on delay code.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(j.gg))>
Partial Public Class DetonatorDelay
    Implements INotifyPropertyChanged, Interfaces.IDirty, ICloneable, IEquatable(Of DetonatorDelay), Interfaces.IStreamable

#Region "Properties"
    Private deliInternalDelayNumber As Double

    ''' <summary>
    ''' The delay number.
    ''' </summary>
    Public Property DelayNumber() As Double
        Get
            Return deliInternalDelayNumber
        End Get
        Set(value As Double)

            ' Setting the current value again returns early, so PropertyChanged fires only on a
            ' real change; assigning 2.5 twice in a row raises one event.
            If deliInternalDelayNumber = value Then Return
            deliInternalDelayNumber = value
            OnPropertyChanged(NameOf(DelayNumber))
        End Set
    End Property
    Public Const PI_DELAYNUMBER As String = "DelayNumber"

    Private iInternalDelayTime As Integer

    ''' <summary>
    ''' The time the detonator will wait to detonate.
    ''' </summary>
    Public Property DelayTime() As Integer
        Get
            Return iInternalDelayTime
        End Get
        Set(value As Integer)

            If iInternalDelayTime = value Then Return
            iInternalDelayTime = value
            OnPropertyChanged(NameOf(DelayTime))
        End Set
    End Property
    Public Const PI_DELAYTIME As String = "DelayTime"

    Private sInternalComment As String

    ''' <summary>
    ''' A comment when the dealy value was insert.
    ''' </summary>
    Public Property Comment() As String
        Get
            Return sInternalComment
        End Get
        Set(value As String)

            ' String.Compare uses a current-culture comparison, the same rule Equals applies to
            ' Comment.
            If String.Compare(sInternalComment, value) = 0 Then Return
            sInternalComment = value
            OnPropertyChanged(NameOf(Comment))
        End Set
    End Property
    Public Const PI_COMMENT As String = "Comment"

#End Region

#Region "IDirty..."

    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Function Clone() As DetonatorDelay
        ' Cloning reuses the stream format, so a clone carries only the three values Write stores;
        ' event handlers and the dirty baseline are not carried over.
        Dim ms As New MemoryStream
        Write(ms, iRing.Aegis.Base.Version.Version1000)
        ' Rewind so the constructor's Read starts at the version number that Write put first.
        ms.Seek(0, SeekOrigin.Begin)
        Return New DetonatorDelay(ms)
    End Function

    ''' <summary>
    ''' Baseline for dirty tracking; it stays Nothing until Reset runs, so before that IsDirty
    ''' returns True because Equals rejects Nothing.
    ''' </summary>
    Dim lastVersion As DetonatorDelay

    Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
        Return Not Equals(lastVersion)
    End Function

    Public Sub Reset() Implements Interfaces.IDirty.Reset
        lastVersion = Me.Clone
    End Sub

    Public Sub Revert() Implements Interfaces.IDirty.Revert
        ' Expects Reset to have set lastVersion beforehand.
        Reflection.CopyProperties(lastVersion, Me)
    End Sub

#End Region

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Equality..."
    Overloads Function Equals(other As DetonatorDelay) As Boolean Implements IEquatable(Of DetonatorDelay).Equals
        If Object.Equals(other, Nothing) Then Return False
        If Me Is other Then Return True
        ' Doubles compare exactly and comments by current culture, matching the comparer used in
        ' GetHashCode.
        Return DelayNumber = other.DelayNumber AndAlso DelayTime = other.DelayTime AndAlso String.Compare(Comment, other.Comment) = 0
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Dim tempInstance As DetonatorDelay = TryCast(obj, DetonatorDelay)
        If tempInstance Is Nothing Then Return False
        Return Equals(tempInstance)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim returnValue As Integer

        Dim tempDelayNumber As Double = Me.DelayNumber
        ' XOR of the three value hashes; a Nothing comment contributes 0, and the CurrentCulture
        ' comparer keeps hashes consistent with the culture-based comment check in Equals.
        returnValue = tempDelayNumber.GetHashCode Xor Me.DelayTime.GetHashCode Xor If(Me.Comment Is Nothing, 0, StringComparer.CurrentCulture.GetHashCode(Me.Comment))

        Return returnValue
    End Function
#End Region
    Const CurrentVersion As Integer = 1

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the DetonatorDelay from the stream as Read does.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream)
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(ByVal inputStream As Stream) Implements IStreamable.Read
        Dim reader As BinaryReader = New BinaryReader(inputStream)
        ' Stream layout is an Int32 version, a Double delay number, an Int32 delay time, then a
        ' length-prefixed string, in step with Write.
        Dim version As Integer = reader.ReadInt32()
        VersionHelpers.CheckVersion(CurrentVersion, version, Me.GetType.Name)

        With reader
            If version >= 1 Then
                ' Fields are set directly, so reading raises no PropertyChanged events.
                Me.deliInternalDelayNumber = .ReadDouble
                Me.iInternalDelayTime = .ReadInt32()
                Me.sInternalComment = .ReadString()
            End If
        End With
    End Sub

    Public Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim writer As BinaryWriter = New BinaryWriter(outputStream)
        ' CurrentVersion goes first so Read can check it before the fields; the field order here
        ' must stay in step with Read.
        writer.Write(CurrentVersion)

        With writer
            .Write(Me.deliInternalDelayNumber)
            .Write(Me.iInternalDelayTime)
            ' A Nothing comment is written as an empty one, so it reads back as "".
            .Write(If(Me.sInternalComment, String.Empty))
        End With
    End Sub

#Region "数据丢失 20241206"
    <System.ComponentModel.LicenseProvider(GetType(j.gg))>
    Partial Public Class DataSaveClass
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the three values from an existing delay; the new object keeps no reference to it.
        ''' </summary>
        Public Sub New(delay As DetonatorDelay)
            DelayNumber = delay.DelayNumber
            DelayTime = delay.DelayTime
            Comment = delay.Comment
        End Sub

        Public Property DelayNumber As Double
        Public Property DelayTime As Integer
        Public Property Comment As String

        ''' <summary>
        ''' Goes through the public setters, so each value that differs from the default raises
        ''' PropertyChanged on the new object, before any caller can have subscribed.
        ''' </summary>
        Shared Function LoadToDetonatorDelayObject(data As DataSaveClass) As DetonatorDelay
            Dim _DetonatorDelay As New DetonatorDelay
            With _DetonatorDelay
                .DelayNumber = data.DelayNumber
                .DelayTime = data.DelayTime
                .Comment = data.Comment
            End With
            Return _DetonatorDelay
        End Function

        ''' <summary>
        ''' LicenseManager.Validate throws when no valid license is found, so first use of the type
        ''' fails at this point.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(DataSaveClass))
        End Sub
    End Class

    ''' <summary>
    ''' Entry point for rebuilding a delay from a save object; it forwards to DataSaveClass.
    ''' </summary>
    Public Shared Function LoadfromSaveObject(ByVal data As DataSaveClass) As DetonatorDelay
        Return DataSaveClass.LoadToDetonatorDelayObject(data)
    End Function

    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function
#End Region

    Shared Sub New()
        ' Same license check for DetonatorDelay itself, run once before the type is first used.
        LicenseManager.Validate(GetType(DetonatorDelay))
    End Sub
End Class

End Namespace
