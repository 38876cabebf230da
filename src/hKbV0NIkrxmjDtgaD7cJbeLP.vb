' Declares a WCF service contract whose single operation takes a byte array and returns a byte
' array.
Imports System.Reflection
Imports System.ServiceModel

<Obfuscation(Exclude:=True, StripAfterObfuscation:=False)>
<ServiceContract>
Public Interface hKbV0NIkrxmjDtgaD7cJbeLP

    <Obfuscation(Exclude:=True, StripAfterObfuscation:=False)>
    <OperationContract>
    Function EIGwTGOrLkVIf0FnPhJw9iR(ByVal d2QSbxaR18gYVFU8I0 As Byte()) As Byte()

End Interface
