Imports ZaltaLor.Common.Core

Public Module ChargeFactory

    ''' <summary>
    ''' Loads a charge from the provided data package
    ''' </summary>
    ''' <param name="dataPackage">The serialized storage-object</param>
    ''' <returns>charge</returns>
    <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function LoadFromDataPackage(dataPackage As ZaltaLor.Serialization.ChargeDP) As Charge
        ' A missing package returns Nothing instead of being passed on to ChargeDP.
        If dataPackage Is Nothing Then Return Nothing
        Return ZaltaLor.Serialization.ChargeDP.LoadFromDataPackage(dataPackage)
    End Function

    ''' <summary>
    ''' safely creates a json-clone of a charge
    ''' </summary>
    ''' <param name="c">charge</param>
    ''' <returns>charge cloned</returns>
    <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function JSONClone(c As Charge) As Charge
        If c Is Nothing Then Return Nothing
        Dim _dataPackage As ZaltaLor.Serialization.ChargeDP = Nothing
        ' The copy is rebuilt from the charge's data package, so it carries only what that package
        ' holds.
        _dataPackage = c.GetDataPackage
        Return ZaltaLor.ChargeFactory.LoadFromDataPackage(_dataPackage)
    End Function

End Module
