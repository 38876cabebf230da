' Saves and loads PrimingParameters in two forms: a versioned binary stream and a plain property
' bag, DataSaveClass. The writer always emits the newest layout, while the reader branches on the
' saved version to accept older ones, so writeToStream and the newest read branch must keep the
' same field order. Nested primer, detonator and spacing objects read and write directly on the
' shared stream, between the reader's or writer's own values. The property bag copies each value
' through the public properties.
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Serialization

Namespace RingGeneration
Partial Public Class PrimingParameters

#Region "Save / Load"
    ''' <summary>
    ''' Set by the constructor. It is both the version written at the head of every stream and the
    ''' version passed as expected when reading.
    ''' </summary>
    Private EXPECTED_STREAM_VERSION As Integer

    ''' <summary>
    ''' The fractional list starts empty; the stream reader adds to it and the writer counts it.
    ''' </summary>
    Public Sub New()
        EXPECTED_STREAM_VERSION = 5
        _fractionalDistances = New List(Of PrimerFractionalSpacing)
    End Sub

    Public Sub New(ByVal inputStream As Stream)
        ' Must run first. It sets the expected version and creates the list that the version 4
        ' branch adds into. Without it the check would see zero and that Add would fail on
        ' Nothing.
        Me.New()
        readFromStream(inputStream)
    End Sub

    Private Sub readFromStream(ByVal inputStream As Stream)
        Dim reader As BinaryReader
        Dim usingFractionalSpacing As Boolean
        Dim listCount As Integer

        Dim savedVersion As Integer

        ' The reader is never disposed, so the caller's stream stays open for later use.
        reader = New BinaryReader(inputStream)
        savedVersion = reader.ReadInt32()
        ' Hands the expected version, the saved version and the type name to
        ' VersionHelpers.CheckVersion. The layout below is still chosen from savedVersion alone.
        Call VersionHelpers.CheckVersion(EXPECTED_STREAM_VERSION, savedVersion, Me.GetType().Name)

        _maxPrimerSpacing = reader.ReadDouble()
        _distanceToEndOfCharge = reader.ReadDouble()
        _minimumDistanceToVoid = reader.ReadDouble()
        If Double.IsNaN(_minimumDistanceToVoid) Then
            _minimumDistanceToVoid = DEFAULT_END_OF_CHARGE_SPACING
        End If
        _startPosition = CType(reader.ReadInt32(), PrimerPlacementStart)

        ' Versions below 3 store the primer and detonator with no presence flags. From version 3
        ' on, each is preceded by a Boolean and is skipped when that Boolean is False, leaving the
        ' field Nothing.
        usingFractionalSpacing = (savedVersion < 3)

        If usingFractionalSpacing Then
            _primer = New Primer(inputStream)
            _detonator = New Detonator(inputStream)
        Else
            If savedVersion >= 3 Then
                If reader.ReadBoolean() Then
                    _primer = New Primer(inputStream)
                End If

                If reader.ReadBoolean() Then
                    _detonator = New Detonator(inputStream)
                End If
            End If
        End If

        _numberOfPrimers = reader.ReadInt32()
        _numberOfDetonators = reader.ReadInt32()

        ' In version 4 a flag comes first, then a count that is read whatever the flag says, then
        ' that many raw Doubles. A False flag keeps the constructor's empty list, so Add still
        ' works. Versions below 4 carry no list.
        If savedVersion = 4 Then 'read as going backward
            If reader.ReadBoolean() Then
                _fractionalDistances = New List(Of PrimerFractionalSpacing)
            End If

            listCount = reader.ReadInt32()
            If listCount > 0 Then
                For fracCount As Integer = 1 To listCount
                    Call _fractionalDistances.Add(New PrimerFractionalSpacing(reader.ReadDouble()))
                Next
            End If
        End If

        ' From version 5 on, the count is read only when the flag is set, and each item reads its
        ' own data from the stream. A False flag leaves the empty list, so a list saved as Nothing
        ' loads as empty.
        If savedVersion >= 5 Then
            'read as going forward
            If reader.ReadBoolean() Then
                _fractionalDistances = New List(Of PrimerFractionalSpacing)

                Dim count As Integer = reader.ReadInt32()
                For counter As Integer = 1 To count
                    _fractionalDistances.Add(New PrimerFractionalSpacing(inputStream))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always writes the version 5 layout: version, three Doubles, start position as Int32, flagged
    ''' primer, flagged detonator, the two counts, then a flagged spacing list with its count.
    ''' </summary>
    Public Sub writeToStream(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
        Dim writer As BinaryWriter

        ' Not disposed, so outputStream stays open and Clone can rewind and read it back.
        writer = New BinaryWriter(outputStream)

        Call writer.Write(EXPECTED_STREAM_VERSION)

        Call writer.Write(_maxPrimerSpacing)
        Call writer.Write(_distanceToEndOfCharge)
        Call writer.Write(_minimumDistanceToVoid)
        Call writer.Write(CInt(_startPosition))

        Call writer.Write(_primer IsNot Nothing) 'has a primer
        If _primer IsNot Nothing Then
            Call _primer.Write(outputStream, saveAsReleaseVersion)
        End If

        Call writer.Write(_detonator IsNot Nothing) 'has a detonator
        If _detonator IsNot Nothing Then
            Call _detonator.Write(outputStream, saveAsReleaseVersion)
        End If

        Call writer.Write(NumberOfPrimers)
        Call writer.Write(NumberOfDetonators)

        Call writer.Write(_fractionalDistances IsNot Nothing)
        If _fractionalDistances IsNot Nothing Then
            Call writer.Write(_fractionalDistances.Count)
            For Each fractional As PrimerFractionalSpacing In _fractionalDistances
                Call fractional.Write(outputStream, saveAsReleaseVersion)
            Next
        End If
    End Sub
#End Region

#Region "Data save load"

    Public Shared Function LoadfromSaveObject(data As DataSaveClass) As PrimingParameters
        Return DataSaveClass.LoadToPrimingParametersObject(data)
    End Function

    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function

    Partial Public Class DataSaveClass
        Public Property MaxPrimerSpacing As Double
        Public Property NumberOfPrimers As Integer
        Public Property NumberOfDetonators As Integer
        Public Property DistanceToEndOfCharge As Double
        Public Property MinimumDistanceToVoid As Double
        Public Property StartPosition As PrimingParameters.PrimerPlacementStart
        Public Property Primer As PrimerDP
        Public Property Detonator As DetonatorDP

        Public Property FractionalDistances As List(Of PrimerFractionalSpacing.DataSaveClass)

        ''' <summary>
        ''' Leaves every property at its default, including Nothing for Primer, Detonator and
        ''' FractionalDistances.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(source As PrimingParameters)
            MaxPrimerSpacing = source.MaxPrimerSpacing
            NumberOfPrimers = source.NumberOfPrimers
            NumberOfDetonators = source.NumberOfDetonators
            DistanceToEndOfCharge = source.DistanceToEndOfCharge
            MinimumDistanceToVoid = source.MinimumDistanceToVoid
            StartPosition = source.StartPosition
            Primer = PrimerDP.GetDataPackage(source.Primer)
            Detonator = DetonatorDP.GetDataPackage(source.Detonator)
            ' A Nothing list stays Nothing in the bag, while an empty list becomes an empty list.
            If source.FractionalDistances IsNot Nothing Then
                FractionalDistances = source.FractionalDistances.Select(Function(pf) pf.GetDataSaveObject()).ToList()
            End If
        End Sub

        Public Shared Function LoadToPrimingParametersObject(data As PrimingParameters.DataSaveClass) As PrimingParameters
            Dim result As PrimingParameters

            ' Values go through the public setters, so their rules apply. For example, a NaN
            ' MinimumDistanceToVoid is dropped and the field stays at zero.
            result = New PrimingParameters()

            result.MaxPrimerSpacing = data.MaxPrimerSpacing
            result.NumberOfPrimers = data.NumberOfPrimers
            result.NumberOfDetonators = data.NumberOfDetonators
            result.DistanceToEndOfCharge = data.DistanceToEndOfCharge
            result.MinimumDistanceToVoid = data.MinimumDistanceToVoid

            result.StartPosition = data.StartPosition

            result.Primer = If(data.Primer Is Nothing, Nothing, PrimerDP.LoadFromDataPackage(data.Primer))
            result.Detonator = If(data.Detonator Is Nothing, Nothing, DetonatorDP.LoadFromDataPackage(data.Detonator))
            ' The setter sorts this empty list, and the items are then added through the getter.
            ' They therefore keep the order they have in data, and a Nothing list in data yields
            ' an empty list.
            result.FractionalDistances = New List(Of PrimerFractionalSpacing)
            If data.FractionalDistances IsNot Nothing AndAlso data.FractionalDistances.Count > 0 Then
                For Each pf In data.FractionalDistances
                    result.FractionalDistances.Add(PrimerFractionalSpacing.LoadfromSaveObject(pf))
                Next
            End If

            Return result
        End Function

    End Class

#End Region

End Class
End Namespace
