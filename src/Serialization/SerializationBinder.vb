' Maps .NET types to and from the assembly/name pairs that Json.NET writes in type metadata, so
' only registered types can be written or read. A constructor fills _type_map, which maps a type
' to a list of accepted specifiers. It is filled either through DefineMappings and AddMappings or
' from a caller's map. DefineMappingsFromMap then turns it into the two lookup tables that
' BindToName and BindToType use. Mappings must be added before DefineMappingsFromMap runs, because
' later AddMappings calls change only _type_map. SerializationSettings wires a fresh binder into
' settings that request object type names.
Imports System.Collections.Generic
Imports ZaltaLor.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Serialization

#Region " KnownTypesBinder class "

    Partial Public Class SerializationBinder
        Implements ISerializationBinder


        ''' <summary>
        ''' Type to the single specifier written on serialization, filled with the last specifier of
        ''' each map entry.
        ''' </summary>
        Private _to_name As New Dictionary(Of Type, TypeSpecifier)
        ''' <summary>
        ''' Specifier to type, used when reading. Every specifier of every map entry is a key here,
        ''' and the comparer makes lookups ignore case in both the assembly and the name.
        ''' </summary>
        Private _to_type As New Dictionary(Of TypeSpecifier, Type)(New TypeSpecifierEqualityComparer)

        ''' <summary>
        ''' Source of both lookup tables. Each type may carry several accepted specifiers, and the
        ''' last one in its list is the one written.
        ''' </summary>
        Private _type_map As Dictionary(Of Type, List(Of TypeSpecifier))


        ''' <summary>
        ''' Binder over the project's own mappings, as SerializationSettings uses it.
        ''' </summary>
        Public Sub New()
            ' Starts an empty map so DefineMappings can fill it before the lookup tables are built
            ' from it.
            _type_map = New Dictionary(Of Type, List(Of TypeSpecifier))
            ' Overridable and called during construction, so an override runs before any derived
            ' constructor body.
            DefineMappings()
            DefineMappingsFromMap()
        End Sub
        ''' <summary>
        ''' Uses the caller's dictionary as the map itself and skips DefineMappings. A Nothing or
        ''' empty map leaves the binder with no mappings, so every bind then throws.
        ''' </summary>
        Public Sub New(type_map As Dictionary(Of Type, List(Of TypeSpecifier)))

            _type_map = type_map
            DefineMappingsFromMap()
        End Sub


        ''' <summary>
        ''' Registers each type the project reads or writes. Where several calls target one type,
        ''' their specifiers are appended and the last one added becomes the written name.
        ''' </summary>
        Protected Overridable Sub DefineMappings()

            ' Geometry
            AddMappings(Of Point3DP)("ZaltaLor", Point3DP.GetAcceptableTypeNames, True)
            AddMappings(Of Plane3DP)("ZaltaLor", Plane3DP.GetAcceptableTypeNames, True)

            ' Math
            AddMappings(Of ZaltaLor.Common.Math.Geometry.Point2.DataSaveClass)(GetPoint2Mappings, True)
            AddMappings(Of ZaltaLor.Common.Math.Geometry.Vector3.DataSaveClass)(GetVector3Mappings, True)
            AddMappings(Of ZaltaLor.Common.Math.Geometry.PiecewiseLinearPath3.DataSaveClass)(GetPiecewiseLinearPath3Mappings, True)
            AddMappings(Of ZaltaLor.Common.Math.Geometry.CoordinatePlane3.DataSaveClass)(GetCoordinatePlane3Mappings, True)

            ' Meshing
            AddMappings(Of TrianglePointIndexSetDP)("ZaltaLor", TrianglePointIndexSetDP.GetAcceptableTypeNames, True)
            AddMappings(Of MeshDP)("ZaltaLor", MeshDP.GetAcceptableTypeNames, True)

            'ZaltaLor.RingGeneration
            AddMappings(Of ZaltaLor.RingGeneration.LoadingParameters.DataSaveClass)(GetLoadingParametersMappings, True)
            AddMappings(Of ZaltaLor.RingGeneration.DrillingParameters.DataSaveClass)(GetDrillingParametersMappings, True)
            AddMappings(Of ZaltaLor.RingGeneration.StopeLayoutParameters.DataSaveClass)(GetStopeLayoutParametersMappings, True)
            AddMappings(Of ZaltaLor.RingGeneration.PrimingParameters.DataSaveClass)(GetPrimingParametersMappings, True)
            AddMappings(Of ZaltaLor.RingGeneration.PrimerFractionalSpacing.DataSaveClass)(GetPrimerFractionalSpacingMappings, True)
            AddMappings(Of ExplosiveDP)("ZaltaLor", ExplosiveDP.GetAcceptableTypeNames, True)
            AddMappings(Of VODParametersDP)("ZaltaLor", VODParametersDP.GetAcceptableTypeNames, True)
            AddMappings(Of ZaltaLor.Common.Core.ExplosiveChargeDiameter.DataSaveClass)(GetExplosiveChargeDiameterMappings, True)
            AddMappings(Of DrillRigDP)("ZaltaLor", DrillRigDP.GetAcceptableTypeNames, True)
            AddMappings(Of DrillRigHoleDiameterDP)("ZaltaLor", DrillRigHoleDiameterDP.GetAcceptableTypeNames, True)

            ' DrillAndBlast
            AddMappings(Of PivotDP)("ZaltaLor", PivotDP.GetAcceptableTypeNames, True)
            AddMappings(Of PrimerDP)("ZaltaLor", PrimerDP.GetAcceptableTypeNames, True)
            AddMappings(Of DetonatorDP)("ZaltaLor", DetonatorDP.GetAcceptableTypeNames, True)
            AddMappings(Of ZaltaLor.Common.Core.DetonatorDelay.DataSaveClass)(GetDetonatorDelayMappings, True)
            AddMappings(Of ZaltaLor.Common.Core.DetonatorLegLength.DataSaveClass)(GetDetonatorLegLengthMappings, True)
            ' ChargeDP, PrimingPointDP and MetaDataDP pass False, so no List(Of T) specifiers are
            ' generated for them and a list of these types has no binding.
            AddMappings(Of ChargeDP)("ZaltaLor", ChargeDP.GetAcceptableTypeNames, False)
            AddMappings(Of PrimingPointDP)("ZaltaLor", PrimingPointDP.GetAcceptableTypeNames, False)
            AddMappings(Of MetaDataDP)("ZaltaLor", MetaDataDP.GetAcceptableTypeNames, False)
            AddMappings(Of RockDP)("ZaltaLor", RockDP.GetAcceptableTypeNames, True)

            ' Style
            AddMappings(Of PolygonStyleDP)("ZaltaLor", PolygonStyleDP.GetAcceptableTypeNames, True)

            ' Drawing Styles
            AddMappings(Of PointStyleDP)("ZaltaLor", PointStyleDP.GetAcceptableTypeNames, True)
            AddMappings(Of TextStyleDP)("ZaltaLor", TextStyleDP.GetAcceptableTypeNames, True)
            AddMappings(Of FillStyleDP)("ZaltaLor", FillStyleDP.GetAcceptableTypeNames, True)
            AddMappings(Of LineStyle2DP)("ZaltaLor", LineStyle2DP.GetAcceptableTypeNames, True)

            ' Drawing Components
            AddMappings(Of AngularConverterDP)("ZaltaLor", AngularConverterDP.GetAcceptableTypeNames, True)

            ' AnnotatedData
            AddMappings(Of ZaltaLor.Common.DataStructures.AnnotatedDataValue.DataSaveClass)(GetAnnotatedDataValueMappings, True)
            AddMappings(Of ZaltaLor.Common.DataStructures.AnnotatedDataSet.DataSaveClass)(GetAnnotatedDatasetMappings, True)

            'Char data
            AddMappings(Of Double)(GetDoubleMappings, True)
            AddMappings(Of Dictionary(Of String, Double))(GetDictionaryMappings, True)
            AddMappings(Of TextLabelDP)("ZaltaLor", TextLabelDP.GetAcceptableTypeNames, True)
            ' Point and PointF each have two specifiers. Both are accepted when reading, but the
            ' second, with "System.Collections", is the one written because it comes last.
            AddMappings(Of System.Drawing.Point)(GetPointMappings, True)
            AddMappings(Of System.Drawing.PointF)(GetPointFMappings, True)

            ' Geodesign
            AddMappings(Of PrimingRuleDP)("ZaltaLor", PrimingRuleDP.GetAcceptableTypeNames, True)
            AddMappings(Of PrimingRuleListDP)("ZaltaLor", PrimingRuleListDP.GetAcceptableTypeNames, True)

            'Misc
            AddMappings(Of SVGStampDP)("ZaltaLor", SVGStampDP.GetAcceptableTypeNames, True)
            AddMappings(Of PointMarkerDP)("ZaltaLor", PointMarkerDP.GetAcceptableTypeNames, True)

        End Sub


        ''' <summary>
        ''' Each call builds a new binder, so the full mapping set is rebuilt every time.
        ''' TypeNameHandling.Objects makes Json.NET ask the binder for type names of objects.
        ''' </summary>
        Public Shared Function SerializationSettings() As JsonSerializerSettings

            ' date formatting and null in collections defaults
            Dim settings = ZaltaLor.Common.Serialization.JSONHelper.DefaultJSONSerializationSettingsDefaultAndNullValues()
            settings.SerializationBinder = New SerializationBinder()
            settings.TypeNameHandling = TypeNameHandling.Objects
            Return settings
        End Function

        ''' <summary>
        ''' Each list must hold at least one specifier, since Last throws on an empty list. A
        ''' specifier shared by two entries makes Dictionary.Add throw, because _to_type keys are
        ''' unique under the case-insensitive comparer.
        ''' </summary>
        Private Sub DefineMappingsFromMap()

            If _type_map Is Nothing OrElse _type_map.Count = 0 Then

                Exit Sub

            End If

            For Each kvp In _type_map

                ' For example, PointF's list ends with ("System.Collections",
                ' "System.Drawing.PointF"), so that pair is what BindToName writes for PointF.
                _to_name.Add(kvp.Key, kvp.Value.Last)

                For Each type_name In kvp.Value
                    _to_type.Add(type_name, kvp.Key)
                Next

            Next

        End Sub

        ''' <summary>
        ''' An unregistered type throws instead of falling back to its assembly-qualified name, so
        ''' every type that reaches the binder must already be in the map.
        ''' </summary>
        Public Sub BindToName(serializedType As Type, ByRef assemblyName As String, ByRef typeName As String) Implements ISerializationBinder.BindToName

            Dim type_spec As TypeSpecifier
            If _to_name.ContainsKey(serializedType) Then
                type_spec = _to_name(serializedType)
                assemblyName = type_spec.Assembly
                typeName = type_spec.Name
            Else
                ' These fill the ByRef parameters only so the message can name the type; the throw
                ' that follows ends the call.
                assemblyName = serializedType.Assembly.FullName
                typeName = serializedType.FullName
                Dim msg As String = $"Need to add '<Assembly Qualified Name>' support for : '{assemblyName} {typeName}'. Use 'AddMapping' to correct issue."
                Throw New Exception(msg)
            End If

        End Sub

        Public Function BindToType(assemblyName As String, typeName As String) As Type Implements ISerializationBinder.BindToType
            ' An empty assembly name skips the lookup and goes straight to the exception.
            If Not String.Equals(assemblyName, String.Empty) Then
                ' reading specified - check against mapping
                Dim to_type As Type = Nothing
                ' Builds a throwaway specifier as the key. The comparer matches keys on content,
                ' so "zaltalor" finds an entry registered as "ZaltaLor".
                _to_type.TryGetValue(New TypeSpecifier(assemblyName, typeName), to_type)
                If to_type IsNot Nothing Then
                    Return to_type
                End If
            End If
            Dim msg As String = $"Need to add '<Assembly Qualified Name>' support for : '{assemblyName} {typeName}'. Use 'AddMapping' to correct issue."
            Throw New Exception(msg)
        End Function

        ''' <summary>
        ''' Pairs one assembly name with each accepted type name. A Nothing map or name array, or an
        ''' empty assembly, adds nothing and raises no error.
        ''' </summary>
        Public Sub AddMappings(Of T)(assembly As String, acceptable_names() As String, Optional generate_list_bindings As Boolean = True)

            If _type_map Is Nothing OrElse
               acceptable_names Is Nothing OrElse
               String.IsNullOrEmpty(assembly) Then Exit Sub
            Dim lst As New List(Of TypeSpecifier)
            For Each name In acceptable_names
                lst.Add(New TypeSpecifier(assembly, name))
            Next
            AddMappings(Of T)(lst, generate_list_bindings)
        End Sub

        ''' <summary>
        ''' When the type is new, the passed list itself is stored rather than copied, so later
        ''' calls for the same type append to that list. With generate_list_bindings, List(Of T)
        ''' gets one list-form specifier for each element of bindings.
        ''' </summary>
        Public Sub AddMappings(Of T)(bindings As List(Of TypeSpecifier), Optional generate_list_bindings As Boolean = True)

            Dim obj_type As Type = GetType(T)

            Dim list_type As Type = GetType(List(Of T))

            If _type_map.ContainsKey(obj_type) Then
                _type_map(obj_type).AddRange(bindings)
            Else
                _type_map.Add(obj_type, bindings)
            End If

            ' time to add the list<T> mapping
            If generate_list_bindings = True Then
                If _type_map.ContainsKey(list_type) Then
                    _type_map(list_type).AddRange(GetListMappings(bindings))
                Else
                    _type_map.Add(list_type, GetListMappings(bindings))

                End If
            End If

        End Sub

        ''' <summary>
        ''' Wraps each element specifier in the generic list form, keeping the element's name and
        ''' assembly inside the brackets and using "System.Collections" as the outer assembly. A
        ''' type with several specifiers therefore gets the same number of list specifiers, and the
        ''' last one is written.
        ''' </summary>
        Public Function GetListMappings(obj_mappings As List(Of TypeSpecifier)) As List(Of TypeSpecifier)

            Dim list_mappings As New List(Of TypeSpecifier)
            For Each obj_mapping In obj_mappings
                ' Example: element ("ZaltaLor",
                ' "ZaltaLor.RingGeneration.LoadingParameters+DataSaveClass") gives
                ' ("System.Collections",
                ' "Generic.List`1[[ZaltaLor.RingGeneration.LoadingParameters+DataSaveClass,
                ' ZaltaLor]]").
                list_mappings.Add(New TypeSpecifier("System.Collections", $"Generic.List`1[[{obj_mapping.Name}, {obj_mapping.Assembly}]]"))
            Next
            Return list_mappings
        End Function

        ''' <summary>
        ''' In these specifiers the assembly part holds the full type name of Plane3DP. Reading
        ''' requires that exact pair, ignoring case only.
        ''' </summary>
        Public Function GetPoint3Mappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                    New TypeSpecifier(GetType(Plane3DP).FullName, "Point3DP")
                }
        End Function

        Public Function GetCoordinatePlane3Mappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                    New TypeSpecifier(GetType(Plane3DP).FullName, "CoordinatePlane3")
                }
        End Function

        Public Function GetVector3Mappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                    New TypeSpecifier(GetType(Plane3DP).FullName, "Vector3")
                }
        End Function

        Public Function GetPoint2Mappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                    New TypeSpecifier(GetType(Plane3DP).FullName, "Point2")
                }
        End Function

        Public Function GetPiecewiseLinearPath3Mappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                    New TypeSpecifier(GetType(Plane3DP).FullName, "PiecewiseLinearPath3")
                }
        End Function

        ''' <summary>
        ''' These pair the "ZaltaLor" assembly with the "Outer+DataSaveClass" form, which .NET uses
        ''' in the names of nested types.
        ''' </summary>
        Public Function GetLoadingParametersMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.RingGeneration.LoadingParameters+DataSaveClass")
            }
        End Function

        Public Function GetDrillingParametersMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.RingGeneration.DrillingParameters+DataSaveClass")
            }
        End Function

        Public Function GetStopeLayoutParametersMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.RingGeneration.StopeLayoutParameters+DataSaveClass")
            }
        End Function

        Public Function GetPrimingParametersMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.RingGeneration.PrimingParameters+DataSaveClass")
            }
        End Function

        Public Function GetPrimerFractionalSpacingMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.RingGeneration.PrimerFractionalSpacing+DataSaveClass")
            }
        End Function

        Public Function GetDoubleMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("System.Collections", "Double")
            }
        End Function

        Public Function GetDictionaryMappings() As List(Of TypeSpecifier)
            ' Only this exact generic spelling is accepted when reading, with mscorlib as the
            ' assembly of both type arguments.
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("System.Collections", "Generic.Dictionary`2[[System.String, mscorlib],[System.Double, mscorlib]]")
            }
        End Function

        Public Function GetPointFMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("System.Drawing", "System.Drawing.PointF"),
                New TypeSpecifier("System.Collections", "System.Drawing.PointF")
            }
        End Function

        Public Function GetPointMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("System.Drawing", "System.Drawing.Point"),
                New TypeSpecifier("System.Collections", "System.Drawing.Point")
            }
        End Function


        Public Function GetExplosiveChargeDiameterMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.Common.Core.ExplosiveChargeDiameter+DataSaveClass")
            }
        End Function

        Public Function GetDetonatorDelayMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.Common.Core.DetonatorDelay+DataSaveClass")
            }
        End Function

        Public Function GetDetonatorLegLengthMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.Common.Core.DetonatorLegLength+DataSaveClass")
            }
        End Function

        Public Function GetAnnotatedDatasetMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.Common.DataStructures.AnnotatedDataSet+DataSaveClass")
            }
        End Function

        Public Function GetAnnotatedDataValueMappings() As List(Of TypeSpecifier)
            Return New List(Of TypeSpecifier) From {
                New TypeSpecifier("ZaltaLor", "ZaltaLor.Common.DataStructures.AnnotatedDataValue+DataSaveClass")
                }
        End Function

    End Class

#End Region

End Namespace
