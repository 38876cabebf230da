' Base for converters that map a value between a base unit and a target unit, each identified by
' an integer index that the subclass interprets. WriteToStream writes a version, the converter's
' position in a fixed type table, and then the base and target indices.
' ReadUnitConverterFromStream reads that layout back and rebuilds the converter through its
' two-integer constructor. Clone chains the two through a memory stream.
Namespace Common.Math.Units

Public MustInherit Class UnitConverter
    Private Const supportedVersion As Integer = 1

    ''' <summary>
    ''' Positions in this array are what get stored, so adding types at the end keeps old records
    ''' readable. Inserting or reordering changes which converter an existing record rebuilds; for
    ''' example, index 11 currently means TimeConverter.
    ''' </summary>
    Private Shared ReadOnly unitConverterTypes() As Type = {
        GetType(LengthConverter),
        GetType(LengthGradiantConverter),
        GetType(AngleConverter),
        GetType(StiffnessConverter),
        GetType(PressureConverter),
        GetType(ForceConverter),
        GetType(ForcePerMeterConverter),
        GetType(WeightConverter),
        GetType(WeightLineDensityConverter),
        GetType(WeightPerVolumeConverter),
        GetType(TemperatureConverter),
        GetType(TimeConverter),
        GetType(VelocityConverter),
        GetType(VolumeConverter),
        GetType(FrequencyConverter),
        GetType(AngularVelocityConverter),
        GetType(AccelerationConverter),
        GetType(PowerConverter),
        GetType(EnergyConverter),
        GetType(AreaConverter),
        GetType(ViscosityConverter),
        GetType(VolumeFlowConverter),
        GetType(AmountConverter),
        GetType(AmountGradiantConverter)}

    Public MustOverride ReadOnly Property BaseIndex() As Integer

    Public ReadOnly Property BaseUnit() As String
        Get
            Return getName(BaseIndex)
        End Get
    End Property

    Public MustOverride Property TargetIndex() As Integer

    Public ReadOnly Property TargetUnit() As String
        Get
            Return getName(TargetIndex)
        End Get
    End Property

    Public MustOverride Function getName(ByVal unitIndex As Integer) As String


    Public MustOverride Function ConvertFromBase(ByVal value As Double) As Double
    Public MustOverride Function ConvertToBase(ByVal value As Double) As Double

    Public Overridable Function GetUnitType() As Type
        Return Nothing
    End Function

    ''' <summary>
    ''' A converter whose exact type is not in the table is written as index -1, so it clones to
    ''' Nothing.
    ''' </summary>
    Public Function Clone() As UnitConverter
        Dim ms As New System.IO.MemoryStream()
        WriteToStream(ms, 1000)
        ms.Seek(0, System.IO.SeekOrigin.Begin)
        Return ReadUnitConverterFromStream(ms)
    End Function
    Public Shared Function ReadUnitConverterFromStream(ByVal inputstream As System.IO.Stream) As UnitConverter
        Dim br As New System.IO.BinaryReader(inputstream)
        Dim version As Integer = br.ReadInt32()
        Dim unitConverterIndex = br.ReadInt32()

        If unitConverterIndex = -1 Then
            Return Nothing
        End If
        Dim unitConverterType As Type = unitConverterTypes(unitConverterIndex)
        ' VB evaluates arguments left to right, so the first integer read becomes the base and the
        ' second becomes the target, matching the write order. Every listed type needs a public
        ' (Integer, Integer) constructor.
        Dim ucInst = CType(Activator.CreateInstance(unitConverterType, br.ReadInt32(), br.ReadInt32()), UnitConverter)
        Return ucInst
    End Function

    Public Sub WriteToStream(ByVal outputstream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
        Dim bw As New System.IO.BinaryWriter(outputstream)
        bw.Write(1)

        ' Array.IndexOf matches the exact runtime type, so a subclass of a listed converter gets
        ' -1. For example, a TimeConverter is written as four Int32 values: 1, 11, base, target.
        Dim unitConverterIndex As Integer = Array.IndexOf(unitConverterTypes, Me.GetType())

        bw.Write(unitConverterIndex)

        ' For an unlisted type, the record ends after the -1, which the reader turns into Nothing.
        If unitConverterIndex < 0 Then
            Return
        End If

        bw.Write(BaseIndex)
        bw.Write(TargetIndex)
    End Sub

    Public Shared Function GetUnitConverterIndex(ByVal unitType As Type) As Integer
        If unitType Is Nothing Then
            Return -1
        End If
        Return Array.IndexOf(unitConverterTypes, unitType)
    End Function

    Public Shared Function GetUnitConverterFromIndex(ByVal index As Integer) As Type
        If index = -1 Then
            Return Nothing
        End If
        Return unitConverterTypes(index)
    End Function
End Class

End Namespace
