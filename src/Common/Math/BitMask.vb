' Static helpers that test, set and clear bits of a mask within Byte and Integer flag values,
' returning the new value rather than changing the argument. ContainsBitMask is the shared test:
' TurnBitMaskOn and TurnBitMaskOff consult it, or a nonzero check, before changing anything.
' ToggleBitMaskState only picks one of those two by a Boolean. Overloads taking Byte flags with an
' Integer mask narrow the mask through Convert.ToByte first. Every public method requests
' aggressive inlining.
Imports System.Runtime.CompilerServices

Namespace Common.Math
  ''' <summary>
  ''' Basic bit mask operations.
  ''' </summary>
  Public NotInheritable Class BitMask
    ''' <summary>
    ''' The private constructor keeps the class to shared members only, so it cannot be
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FlipBitMask(flags As Byte, mask As Byte) As Byte
      ' Xor inverts every mask bit. Some On and Off overloads call it only after checking the mask's
      ' current state.
      Return flags Xor mask
    End Function


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FlipBitMask(flags As Integer, mask As Integer) As Integer
      Return flags Xor mask
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ContainsBitMask(flags As Byte, mask As Byte) As Boolean
      ' True only when every mask bit is set in flags, and a zero mask always yields True.
      ' Example: flags 5 and mask 6 give 5 And 6 = 4, which is not 6, so the result is False.
      Return (flags And mask) = mask
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ContainsBitMask(flags As Byte, mask As Integer) As Boolean
      ' Convert.ToByte throws OverflowException for a mask outside 0 to 255, so high bits raise an
      ' error instead of being silently dropped.
      Dim byte_mask = Convert.ToByte(mask)
      Return (flags And byte_mask) = byte_mask
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ContainsBitMask(flags As Integer, mask As Integer) As Boolean
      Return (flags And mask) = mask
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TurnBitMaskOn(flags As Byte, mask As Byte) As Byte
      ' Sets every mask bit when the mask is not fully set. When all its bits are already on, flags come
      ' back unchanged.
      If Not ContainsBitMask(flags, mask) Then
        ' Example: flags 5 and mask 6 give 5 Or 6 = 7.
        Return flags Or mask
      End If
      Return flags
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TurnBitMaskOn(flags As Byte, mask As Integer) As Byte
      ' The mask is narrowed first, so the Or stays a Byte operation, and an out-of-range mask
      ' throws here.
      Dim byte_mask = Convert.ToByte(mask)
      If Not ContainsBitMask(flags, byte_mask) Then
        Return flags Or byte_mask
      End If
      Return flags
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TurnBitMaskOn(flags As Integer, mask As Integer) As Integer
      If Not ContainsBitMask(flags, mask) Then
        Return FlipBitMask(flags, mask)
      End If
      Return flags
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TurnBitMaskOff(flags As Byte, mask As Byte) As Byte
      ' Clears every mask bit when any of them is on. Otherwise flags
      ' come back unchanged.
      If (flags And mask) <> 0 Then
        ' Example: flags 5 and mask 6 give 5 And 6 = 4, which is nonzero, so the result is 5 And
        ' Not 6 = 1.
        Return flags And Not mask
      End If
      Return flags
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TurnBitMaskOff(flags As Byte, mask As Integer) As Byte
      Dim byte_mask = Convert.ToByte(mask)
      If (flags And byte_mask) <> 0 Then
        Return flags And Not byte_mask
      End If
      Return flags
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TurnBitMaskOff(flags As Integer, mask As Integer) As Integer
      ' Xor clears the mask only when all its bits are set, so a partly set mask returns flags
      ' unchanged.
      If ContainsBitMask(flags, mask) Then
        Return FlipBitMask(flags, mask)
      End If
      Return flags
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ToggleBitMaskState(flags As Byte, mask As Byte, state As Boolean) As Byte
      ' The state selects set or clear, and the chosen overload decides whether anything actually
      ' changes.
      If state Then
        Return TurnBitMaskOn(flags, mask)
      Else
        Return TurnBitMaskOff(flags, mask)
      End If
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ToggleBitMaskState(flags As Byte, mask As Integer, state As Boolean) As Byte
      ' The Integer mask is passed on to overloads that narrow it to a Byte, so it may throw
      ' there.
      If state Then
        Return TurnBitMaskOn(flags, mask)
      Else
        Return TurnBitMaskOff(flags, mask)
      End If
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ToggleBitMaskState(flags As Integer, mask As Integer, state As Boolean) As Integer
      If state Then
        Return TurnBitMaskOn(flags, mask)
      Else
        Return TurnBitMaskOff(flags, mask)
      End If
    End Function
  End Class
End Namespace
