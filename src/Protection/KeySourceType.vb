' Identifies where a key comes from: inbuilt, an external assembly, or the hard disk; explicit
' values 0, 1 and 2 fix each member's integer.
Imports ZaltaLor
Imports System.Reflection

Namespace Global.Protection

    Friend Enum KeySourceType As Integer
        <Obfuscation(Exclude:=True, StripAfterObfuscation:=False)> Inbuilt = 0
        <Obfuscation(Exclude:=True, StripAfterObfuscation:=False)> ExternalAssembly = 1
        <Obfuscation(Exclude:=True, StripAfterObfuscation:=False)> HDD = 2
    End Enum

End Namespace
