' Holds an arrow line's appearance: a line style plus start and end caps, with change notification
' and versioned binary persistence. Setting a cap, replacing the line style, or any change inside
' the current line style raises PropertyChanged on this object, so listeners only need to
' subscribe here. Read and Write must keep the same order: version, a presence flag, the line
' style's own data, then both caps.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports ZaltaLor.Common.Core.Interfaces
Imports iRing.Utilities.Serialization.Binary

Namespace Common.ObjectStyles
Public Class ArrowLineStyle
    Implements INotifyPropertyChanged
    Implements IStreamable


    Public Event PropertyChanged( _
            ByVal sender As Object, _
            ByVal e As PropertyChangedEventArgs) Implements _
            INotifyPropertyChanged.PropertyChanged


    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private m_lineStyle As Common.ObjectStyles.LineStyle2

    Public Property LineStyle() As Common.ObjectStyles.LineStyle2
        Get
            ' Creates a default black, width 1, solid style through the setter, so the handler is
            ' attached and a LineStyle change is raised on the first read.
            If m_lineStyle Is Nothing Then
                Me.LineStyle = New LineStyle2(Color.Black, 1, Drawing2D.DashStyle.Solid)
            End If
            Return m_lineStyle
        End Get
        Set(ByVal value As Common.ObjectStyles.LineStyle2)
            ' An equal value returns early, so no event fires and handlers are not swapped.
            If (Equals(value, m_lineStyle)) Then
                Return
            End If

            ' Detaching from the old style first stops its changes from reaching this object's
            ' listeners after it is replaced.
            If Not m_lineStyle Is Nothing Then
                RemoveHandler m_lineStyle.PropertyChanged, AddressOf Me.OnLineStylePropertyChanged
            End If

            m_lineStyle = value
            If Not m_lineStyle Is Nothing Then
                AddHandler m_lineStyle.PropertyChanged, AddressOf Me.OnLineStylePropertyChanged
            End If

            OnPropertyChanged("LineStyle")
        End Set
    End Property
    Public Const PI_LINE_STYLE = "LineStyle"

    Private Sub OnLineStylePropertyChanged( _
                ByVal sender As Object, _
                ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Nested changes are reported under the parent name "LineStyle", not the inner property
        ' name.
        OnPropertyChanged("LineStyle")
    End Sub


    Private m_startCap As System.Drawing.Drawing2D.LineCap

    Public Property StartCap() As System.Drawing.Drawing2D.LineCap
        Get
            Return m_startCap
        End Get
        Set(ByVal value As System.Drawing.Drawing2D.LineCap)
            If (Equals(value, m_startCap)) Then
                Return
            End If
            m_startCap = value
            OnPropertyChanged("StartCap")
        End Set
    End Property
    Public Const PI_START_CAP = "StartCap"

    Private m_endCap As System.Drawing.Drawing2D.LineCap

    Public Property EndCap() As System.Drawing.Drawing2D.LineCap
        Get
            Return m_endCap
        End Get
        Set(ByVal value As System.Drawing.Drawing2D.LineCap)
            If (Equals(value, m_endCap)) Then
                Return
            End If
            m_endCap = value
            OnPropertyChanged("EndCap")
        End Set
    End Property
    Public Const PI_END_CAP = "EndCap"

    Private Const Me_CURRENT_VERSION = 1

    Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
        Dim reader = New BinaryReader(inputStream)
        Dim actualVersion = reader.ReadInt32
        ' The version is checked before any field is read.
        VersionHelpers.CheckVersion(Me_CURRENT_VERSION, actualVersion, Me.GetType().Name)
        With reader
            If actualVersion >= 1 Then
                ' When the flag is False, LineStyle keeps its current value. When it is True,
                ' LineStyle2 reads its own data from the same stream, and the reader continues
                ' after it.
                If .ReadBoolean() Then
                    LineStyle = New LineStyle2(inputStream)
                End If
                ' Caps are stored as their Int32 enum values, matching Write.
                StartCap = CType(.ReadInt32(), System.Drawing.Drawing2D.LineCap)
                EndCap = CType(.ReadInt32(), System.Drawing.Drawing2D.LineCap)
            End If
        End With
    End Sub
    Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim writer = New BinaryWriter(outputStream)

        writer.Write(Me_CURRENT_VERSION)
        ' The getter never returns Nothing, so this flag is written as True and a style is always
        ' serialized.
        Dim hasLineStyle = LineStyle IsNot Nothing
        writer.Write(hasLineStyle)
        If hasLineStyle Then LineStyle.Write(outputStream, saveAsReleaseVersion)
        writer.Write(CType(StartCap, Int32))
        writer.Write(CType(EndCap, Int32))
    End Sub

    Public Overloads Function Equals(ByVal obj As ArrowLineStyle) As Boolean
        If Me Is obj Then Return True
        If obj Is Nothing Then Return False
        ' Only objects of exactly the same runtime type can be equal.
        If obj.GetType() IsNot Me.GetType() Then Return False

        With DirectCast(obj, ArrowLineStyle)
            If Me.StartCap <> .StartCap Then Return False
            If Me.EndCap <> .EndCap Then Return False
            ' Reading LineStyle on either side creates the default style when none is set, so an
            ' unset style is compared as that default.
            If Not Equals(Me.LineStyle, .LineStyle) Then Return False
        End With

        Return True
    End Function
End Class
End Namespace
