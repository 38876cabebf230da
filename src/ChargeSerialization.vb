Imports Newtonsoft.Json
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Serialization
Imports ZaltaLor.Serialization

Public Module ChargeSerialization

    ''' <summary>
    ''' Serializes a charge object
    ''' </summary>
    ''' <param name="c">The charge object</param>
    ''' <returns>JSON-serialized string</returns>
    ''' <remarks>
    ''' ATTENTION: If Charge is entirely serialized, any object related to PCCSession will be serialized as well. 
    ''' And vice versa, if PCCSession serialized, all charges will be serialized resp.
    ''' For this reason, two different types of 
    ''' </remarks>
    <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function Serialize(c As Charge) As String
        Dim _settings As JsonSerializerSettings = Nothing
            _settings = SerializationBinder.SerializationSettings()
        ' The data package is written instead of the charge itself, which keeps out the PCCSession
        ' graph described in the remarks above.
        Dim _result As String = JSONHelper.Serialize(ChargeDP.GetDataPackage(c), _settings)
        Return _result
    End Function

    ''' <summary>
    ''' Deserializes a charge object
    ''' </summary>
    ''' <returns>charge object</returns>
    <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function Deserialize(serialized As String) As Charge
        Dim _settings As JsonSerializerSettings = Nothing
        _settings = SerializationBinder.SerializationSettings()
        ' Uses the same binder settings as Serialize, so a string written there is read back with
        ' matching rules.
        Dim _dp As ZaltaLor.Serialization.ChargeDP = JSONHelper.Deserialize(Of ZaltaLor.Serialization.ChargeDP)(serialized, SerializationBinder.SerializationSettings())
        ' If the JSON gives no package, the factory's null check returns Nothing.
        Return ZaltaLor.ChargeFactory.LoadFromDataPackage(_dp)
    End Function

End Module
