' Compares, copies and snapshots objects through their public properties, found by reflection at
' run time, without knowing their concrete types. Each public method first deals with Nothing
' arguments, then most of them require both objects to have exactly the same runtime type, then
' walk type.GetProperties and read each readable property with GetValue. The private Is_Primitives
' check decides which values count as simple: primitives, String, DateTime and Decimal. The
' comparison, copy and dictionary methods use that check to skip other values or treat them
' differently. Nothing is cached, so reflection runs on every call.
Namespace Common
Public NotInheritable Class Reflection

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Compares every readable property with Object.Equals. A reference-type property value counts
    ''' as equal only when its own Equals says so.
    ''' </summary>
    Public Shared Function ReflectiveEquals(ByVal left As Object, ByVal right As Object) As Boolean


        ' Covers the same instance and also both arguments being Nothing.
        If left Is right Then
            Return True
        End If

        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Dim type = left.GetType

        ' The types must match exactly, so an instance of a derived type never equals a base
        ' instance, even when their property values are equal.
        If right.GetType IsNot type Then
            Return False
        End If

        Dim propertyInfos() = type.GetProperties

        For index = 0 To propertyInfos.Length - 1
            Dim info = propertyInfos(index)
            If info.CanRead Then
                Dim leftValue = info.GetValue(left, Nothing)
                Dim rightValue = info.GetValue(right, Nothing)
                ' Object.Equals accepts Nothing on either side, and boxed values compare by value,
                ' so boxed 5 equals boxed 5.
                If Not Object.Equals(leftValue, rightValue) Then
                    Return False
                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Works like ReflectiveEquals but ignores properties whose left value is not simple. For
    ''' example, two objects whose collection properties differ still return True.
    ''' </summary>
    Public Shared Function ReflectiveEqualsPrimitives(ByVal left As Object, ByVal right As Object) As Boolean

        If left Is right Then
            Return True
        End If

        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Dim type = left.GetType

        If right.GetType IsNot type Then
            Return False
        End If

        Dim propertyInfos() = type.GetProperties

        For index = 0 To propertyInfos.Length - 1
            Dim info = propertyInfos(index)
            If info.CanRead Then
                Dim leftValue = info.GetValue(left, Nothing)
                Dim rightValue = info.GetValue(right, Nothing)

                ' Only the left value is tested, so a property that is Nothing on the left is
                ' skipped even when the right side holds a value.
                If Is_Primitives(leftValue) Then
                    If Not Object.Equals(leftValue, rightValue) Then
                        Return False
                    End If
                End If
            End If
        Next

        Return True

    End Function

    Private Shared Function Is_Primitives(ByVal obj As Object) As Boolean
        Dim bReturn As Boolean = False
        If obj Is Nothing Then
            bReturn = False
        Else
            Dim type As Type = obj.GetType()
            ' Enum values fail IsPrimitive, so they count as not simple, and Nothing already
            ' returned False above.
            If type.IsPrimitive OrElse TypeOf obj Is String OrElse TypeOf obj Is DateTime OrElse TypeOf obj Is Decimal Then
                bReturn = True
            Else
                bReturn = False
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns silently, without telling the caller, when either object is Nothing or when the two
    ''' runtime types differ.
    ''' </summary>
    Public Shared Sub CopyProperties(ByVal source As Object, ByVal destination As Object)

        If source Is Nothing AndAlso destination Is Nothing Then
            Return
        End If

        If source Is Nothing OrElse destination Is Nothing Then
            Return
        End If

        Dim type = source.GetType

        If destination.GetType IsNot type Then
            Return
        End If

        Dim propertyInfos() = type.GetProperties

        For index = 0 To propertyInfos.Length - 1
            Dim info = propertyInfos(index)
            If info.CanRead Then
                Dim value = info.GetValue(source, Nothing)
                If Is_Primitives(value) Then
                    If info.CanWrite Then
                        info.SetValue(destination, value, Nothing)
                    End If
                Else
                    If info.CanWrite Then
                        ' Values that are not simple, including Nothing, are passed through
                        ' Clone.DeepClone.Clone instead of being assigned directly.
                        info.SetValue(destination, Clone.DeepClone.Clone(Of Object)(value), Nothing)
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing source. Properties that hold Nothing or a value that is not
    ''' simple are left out of the map.
    ''' </summary>
    Public Shared Function PropertyValues(ByVal source As Object) As Dictionary(Of String, Object)

        If source Is Nothing Then
            Return Nothing
        End If

        Dim type = source.GetType

        Dim dict = New Dictionary(Of String, Object)


        Dim propertyInfos() = type.GetProperties

        For index = 0 To propertyInfos.Length - 1
            Dim info = propertyInfos(index)
            If info.CanRead Then
                Dim value = info.GetValue(source, Nothing)

                If Is_Primitives(value) Then
                    dict.Add(info.Name, value)
                End If
            End If
        Next

        Return dict

    End Function

    ''' <summary>
    ''' Maps each simple property whose value differs to the source's value. For example, source Age
    ''' 30 against destination Age 25 gives {"Age": 30}. The result is Nothing for Nothing or
    ''' mismatched arguments, and empty when nothing differs.
    ''' </summary>
    Public Shared Function ChangedPropertyValues(ByVal source As Object, ByVal Destination As Object) As Dictionary(Of String, Object)

        If source Is Nothing AndAlso Destination Is Nothing Then
            Return Nothing
        End If

        If source Is Nothing OrElse Destination Is Nothing Then
            Return Nothing
        End If

        Dim type = source.GetType

        If Destination.GetType IsNot type Then
            Return Nothing
        End If

        Dim dict = New Dictionary(Of String, Object)

        Dim propertyInfos() = type.GetProperties

        For index = 0 To propertyInfos.Length - 1
            Dim info = propertyInfos(index)
            If info.CanRead Then
                Dim value = info.GetValue(source, Nothing)
                Dim dValue = info.GetValue(Destination, Nothing)

                ' Only the source value is tested, so a property that is Nothing in the source but
                ' set in the destination is not reported.
                If Is_Primitives(value) Then
                    If Not Object.Equals(value, dValue) Then
                        dict.Add(info.Name, value)
                    End If
                End If
            End If
        Next

        Return dict

    End Function

End Class
End Namespace
