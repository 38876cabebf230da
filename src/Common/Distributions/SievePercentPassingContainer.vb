' Stores one sieve size together with the percentage of material passing it, and round-trips that
' pair through a versioned binary layout: a version integer followed by the two doubles. Read and
' Write mirror each other. Clone depends on that mirroring: it writes into a memory stream,
' rewinds it and builds a new container from it. Equality and hashing both use the two values.
Imports iRing.Utilities.Serialization.Binary

Namespace Common.Distributions
    ''' <summary>
    ''' This simple container stores sievesizes and their amount passing per sieve size, stored in per cent.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SievePercentPassingContainer
        Implements IEquatable(Of SievePercentPassingContainer), ZaltaLor.Common.Core.Interfaces.IStreamable, ICloneable

        Private m_sieveDiameter As Double
        Public ReadOnly Property SieveDiameter() As Double
            Get
                Return m_sieveDiameter
            End Get
        End Property
        Private m_percentPassing As Double
        Public ReadOnly Property PercentPassing() As Double
            Get
                Return m_percentPassing
            End Get
        End Property

        ''' <summary>
        ''' Passed to VersionHelpers.CheckVersion together with the version read from the stream.
        ''' </summary>
        Private Const VersionLegacy As Integer = 1

        Public Sub New(sieveDiameter As Double, percentPassing As Double)
            m_sieveDiameter = sieveDiameter
            m_percentPassing = percentPassing
        End Sub

        ''' <summary>
        ''' Only Read sets the fields here, so the stream must be positioned at the version integer
        ''' that Write produced.
        ''' </summary>
        Public Sub New(inputStream As System.IO.Stream)
            Read(inputStream)
        End Sub

        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As SievePercentPassingContainer
            Dim result As SievePercentPassingContainer
            Dim memoryStream As System.IO.MemoryStream
            memoryStream = New System.IO.MemoryStream()
            ' Write does not consult the version argument and always tags its output as version 1.
            Me.Write(memoryStream, CType(1000, iRing.Aegis.Base.Version))
            ' Rewind so the constructor starts at the version integer; otherwise reading begins at
            ' the end of the stream and ReadInt32 fails.
            memoryStream.Seek(0, System.IO.SeekOrigin.Begin)

            result = New SievePercentPassingContainer(memoryStream)
            Return result
        End Function

        Public Overloads Function Equals(other As SievePercentPassingContainer) As Boolean Implements IEquatable(Of SievePercentPassingContainer).Equals
            If other Is Nothing Then
                Return False
            End If

            If Me Is other Then
                Return True
            End If

            ' Values are compared exactly, so values that differ only by rounding are unequal, and
            ' a NaN field makes an instance equal only to itself.
            Return Me.SieveDiameter = other.SieveDiameter AndAlso Me.PercentPassing = other.PercentPassing
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If (TypeOf obj Is SievePercentPassingContainer) = False Then
                Return False
            End If

            ' Delegates to the typed overload after the type check, so both null and other types
            ' give False.
            Return Equals(DirectCast(obj, SievePercentPassingContainer))
        End Function
        Public Overrides Function GetHashCode() As Integer
            Dim hash As Integer
            ' XOR of the two hashes keeps equal containers hashing alike; swapping the diameter
            ' and percentage gives the same hash.
            hash = Me.SieveDiameter.GetHashCode Xor Me.PercentPassing.GetHashCode
            Return hash
        End Function

        Public Sub Read(ByVal inputStream As System.IO.Stream) Implements ZaltaLor.Common.Core.Interfaces.IStreamable.Read
            Dim bR As System.IO.BinaryReader
            Dim versionNewer As Integer
            bR = New System.IO.BinaryReader(inputStream)
            versionNewer = bR.ReadInt32
            VersionHelpers.CheckVersion(VersionLegacy, versionNewer, Me.GetType.Name)
            With bR
                ' Version 1 and later carry the diameter, then the percentage; a lower value
                ' leaves both fields as they were.
                If versionNewer >= 1 Then
                    Me.m_sieveDiameter = .ReadDouble
                    Me.m_percentPassing = .ReadDouble
                End If
            End With
        End Sub

        Public Sub Write(outputStream As System.IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements ZaltaLor.Common.Core.Interfaces.IStreamable.Write
            Dim bW As System.IO.BinaryWriter
            bW = New System.IO.BinaryWriter(outputStream)
            ' The literal 1 is written as an Int32, matching ReadInt32 in Read; the two doubles
            ' that follow must stay in the order Read expects.
            bW.Write(1)
            With bW
                .Write(Me.m_sieveDiameter)
                .Write(Me.m_percentPassing)
            End With
        End Sub

    End Class
End Namespace
