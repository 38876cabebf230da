Imports System.Runtime.Serialization
Imports System.Reflection

Namespace Common.Clone
''' <summary>
''' 实体序列化相关的代理类，使实体中的成员包含了其它的类实体都可被克隆
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class SerialzationSurrogate
    Implements System.Runtime.Serialization.ISurrogateSelector
    Implements ISerializationSurrogate

    ''' <summary>
    ''' Set by ChainSelector and only returned by GetNextSelector.
    ''' </summary>
    Private nextSelector As ISurrogateSelector

    ''' <summary>
    ''' Writes each collected field under the key from FieldKey; SetObjectData reads them back with
    ''' the same keys, so both must walk the same GetAllFields list with the same tests.
    ''' </summary>
    Sub GetObjectData(ByVal obj As Object, ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializationSurrogate.GetObjectData
        ' Private fields declared on base classes are collected as well, so those are also
        ' copied.
        Dim fields As List(Of FieldInfo) = Me.GetAllFields(obj.GetType())
        For Each FieldInfo As FieldInfo In fields
            ' Strings, primitives, serializable types, other classes, interface-typed fields
            ' and structs are written.
            If Me.ValidType(FieldInfo.FieldType) Then
                info.AddValue(Me.FieldKey(obj.GetType(), FieldInfo), FieldInfo.GetValue(obj))
            ElseIf FieldInfo.FieldType.IsClass OrElse FieldInfo.FieldType.IsInterface OrElse FieldInfo.FieldType.IsValueType Then
                ' Values in this branch cannot serialize themselves, so the formatter asks the
                ' selector again for their runtime type. GetSurrogate then returns this instance,
                ' so nested objects are copied field by field too.
                info.AddValue(Me.FieldKey(obj.GetType(), FieldInfo), FieldInfo.GetValue(obj))
            End If
        Next
    End Sub

    Function SetObjectData(ByVal obj As Object, ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext, ByVal selector As System.Runtime.Serialization.ISurrogateSelector) As Object Implements System.Runtime.Serialization.ISerializationSurrogate.SetObjectData
        ' obj is the instance the formatter created for the target type, so obj.GetType() yields
        ' the same field list and keys that GetObjectData wrote.
        Dim fields As List(Of FieldInfo) = Me.GetAllFields(obj.GetType())
        For Each FieldInfo As FieldInfo In fields
            ' Must test fields exactly as GetObjectData does, or GetValue fails for a name that
            ' was never written.
            If Me.ValidType(FieldInfo.FieldType) Then
                ' GetValue converts the stored value to the field's declared type before it is
                ' assigned.
                FieldInfo.SetValue(obj, info.GetValue(Me.FieldKey(obj.GetType(), FieldInfo), FieldInfo.FieldType))
            ElseIf FieldInfo.FieldType.IsClass OrElse FieldInfo.FieldType.IsInterface OrElse FieldInfo.FieldType.IsValueType Then
                FieldInfo.SetValue(obj, info.GetValue(Me.FieldKey(obj.GetType(), FieldInfo), FieldInfo.FieldType))
            End If
        Next
        ' The passed-in instance is filled in place and returned.
        Return obj
    End Function
    ''' <summary>
    ''' 是否可克隆的类型
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidType(ByVal type As Type) As Boolean
        ' A type counts here when it can serialize itself; GetSurrogate then declines it and the
        ' formatter handles it the usual way.
        Return type.Equals(Type.GetType("System.String")) OrElse type.IsPrimitive OrElse type.IsSerializable
    End Function
    Private Function GetAllFields(ByVal type As Type) As List(Of FieldInfo)
        ' For the type itself, GetFields returns its own fields of every access level plus
        ' inherited non-private ones. Private fields of base classes are not included, so the loop
        ' below adds them.
        Dim result As New List(Of FieldInfo)(type.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public))
        Dim baseType As Type = type.BaseType
        While baseType IsNot Nothing
            ' Only private fields are kept because protected and friend ones are already in the
            ' list. Adding them again would write the same key twice, which
            ' SerializationInfo.AddValue rejects.
            For Each f As FieldInfo In baseType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If f.IsPrivate Then result.Add(f)
            Next
            baseType = baseType.BaseType
        End While
        Return result
    End Function

    Private Function FieldKey(ByVal type As Type, ByVal field As FieldInfo) As String
        ' Example: Derived inherits Base, which has private field _id. For a Derived object the
        ' key is Base's FullName followed by "+_id", so it cannot clash with an _id field declared
        ' on Derived.
        If field.IsPrivate AndAlso field.DeclaringType IsNot type Then
            Return field.DeclaringType.FullName & "+" & field.Name
        End If
        ' Fields declared on the runtime type, and inherited non-private ones, keep their bare
        ' name.
        Return field.Name
    End Function

    Sub ChainSelector(ByVal selector As System.Runtime.Serialization.ISurrogateSelector) Implements System.Runtime.Serialization.ISurrogateSelector.ChainSelector
        Me.nextSelector = selector
    End Sub

    Function GetNextSelector() As System.Runtime.Serialization.ISurrogateSelector Implements System.Runtime.Serialization.ISurrogateSelector.GetNextSelector
        Return Me.nextSelector
    End Function

    ''' <summary>
    ''' Returning Me, with selector also set to Me, makes this object the surrogate for each
    ''' non-serializable class or struct the formatter meets.
    ''' </summary>
    Function GetSurrogate(ByVal type As System.Type, ByVal context As System.Runtime.Serialization.StreamingContext, ByRef selector As System.Runtime.Serialization.ISurrogateSelector) As System.Runtime.Serialization.ISerializationSurrogate Implements System.Runtime.Serialization.ISurrogateSelector.GetSurrogate
        ' Serializable types get no surrogate, so the formatter falls back to their own
        ' serialization.
        Dim canDo As Boolean = Me.ValidType(type)
        If canDo Then
            selector = Nothing
            Return Nothing
        ElseIf type.IsClass OrElse type.IsValueType Then
            selector = Me

            Return Me
        Else
            selector = Nothing
            Return Nothing
        End If
    End Function


End Class
End Namespace
