Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  用於查詢當地語系化字串等的強型別資源類別
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  傳回這個類別使用的快取的 ResourceManager 執行個體。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ZaltaLor.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  覆寫目前執行緒的 CurrentUICulture 屬性，對象是所有
        '''  使用這個強型別資源類別的資源查閱。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  查詢類似 Expiry date: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_ExpiryFormat() As String
            Get
                Return ResourceManager.GetString("Aegis_ExpiryFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Serial number: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_SerialNumberFormat() As String
            Get
                Return ResourceManager.GetString("Aegis_SerialNumberFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 License type: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Advanced costing: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_AdvancedCosting() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_AdvancedCosting", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Advanced isosurface: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_AdvancedIsosurface() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_AdvancedIsosurface", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Basic designer: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_BasicDesigner() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_BasicDesigner", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Block model evaluation: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_BlockModelEvaluation() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_BlockModelEvaluation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Block model viewing: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_BlockModelViewing() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_BlockModelViewing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Break: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_Break() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_Break", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Comparisons: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_Comparisons() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_Comparisons", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Field fit: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_Has_FieldFit() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_Has_FieldFit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Trial days left: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResult_TrialDaysLeft() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResult_TrialDaysLeft", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Aegis version: {0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Aegis_StringResultElsewhere() As String
            Get
                Return ResourceManager.GetString("Aegis_StringResultElsewhere", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢 System.Byte[] 類型的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property circle() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("circle", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 {0}{1}{2}{3}{4} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Common_Core_Calculations_AttenuationCalculations_BuildOutputLine_1() As String
            Get
                Return ResourceManager.GetString("Common_Core_Calculations_AttenuationCalculations_BuildOutputLine_1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The coordinate plane of the pivot region is empty. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property CoordinatePlaneOfPivotRegionIsEmpty() As String
            Get
                Return ResourceManager.GetString("CoordinatePlaneOfPivotRegionIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Daily usage 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Daily() As String
            Get
                Return ResourceManager.GetString("Daily", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 {0},{1} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property dmmc_to_string() As String
            Get
                Return ResourceManager.GetString("dmmc_to_string", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The parameter is empty. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property EXCEPTION_EMPTY_PARAMETER() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_EMPTY_PARAMETER", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The parameter is not valid. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property EXCEPTION_INVALID_PARAMETER() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_INVALID_PARAMETER", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The parameter is incomplete. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property EXCEPTION_PARAMETER_INCOMPLETE() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_PARAMETER_INCOMPLETE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The range of the parameter is negative. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property EXCEPTION_RANGE_OF_PARAMETER_IS_NEGATIVE() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_RANGE_OF_PARAMETER_IS_NEGATIVE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The value is negative. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property EXCEPTION_VALUE_NEGATIVE() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_VALUE_NEGATIVE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 yyyy-MM-dd 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property ExpiryDateFormat() As String
            Get
                Return ResourceManager.GetString("ExpiryDateFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Full license 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property FullLicensed() As String
            Get
                Return ResourceManager.GetString("FullLicensed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Full trial 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property FullTrial() As String
            Get
                Return ResourceManager.GetString("FullTrial", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 EndColor 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property GradientPanelEndColor() As String
            Get
                Return ResourceManager.GetString("GradientPanelEndColor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 GradientAngle 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property GradientPanelGradientAngle() As String
            Get
                Return ResourceManager.GetString("GradientPanelGradientAngle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 StartColor 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property GradientPanelStartColor() As String
            Get
                Return ResourceManager.GetString("GradientPanelStartColor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 ^{0} 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_Exponentx() As String
            Get
                Return ResourceManager.GetString("Key_Exponentx", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 ft 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_FootUnit() As String
            Get
                Return ResourceManager.GetString("Key_FootUnit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 ({0}) 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_Gross() As String
            Get
                Return ResourceManager.GetString("Key_Gross", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 in 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_InchUnit() As String
            Get
                Return ResourceManager.GetString("Key_InchUnit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 m 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_MeterUnit() As String
            Get
                Return ResourceManager.GetString("Key_MeterUnit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 mi 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_MileUnit() As String
            Get
                Return ResourceManager.GetString("Key_MileUnit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The unit is not defined. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_UndefinedUnit() As String
            Get
                Return ResourceManager.GetString("Key_UndefinedUnit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 yd 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Key_YardUnit() As String
            Get
                Return ResourceManager.GetString("Key_YardUnit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The maximum must be greater than the minimum. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property maximum_must_be_greater() As String
            Get
                Return ResourceManager.GetString("maximum_must_be_greater", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The minimum is not a number. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property min_not_double() As String
            Get
                Return ResourceManager.GetString("min_not_double", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 The minimum must be lower than the maximum. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property minimum_must_be_lower() As String
            Get
                Return ResourceManager.GetString("minimum_must_be_lower", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Cannot write an empty ring to a stream. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property MsgCannotCreateStreamEmptyRing() As String
            Get
                Return ResourceManager.GetString("MsgCannotCreateStreamEmptyRing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Ring 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property MsgInvalidRingStreamVersion() As String
            Get
                Return ResourceManager.GetString("MsgInvalidRingStreamVersion", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 {0} ({1}) 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property PRIMER_FORMAT() As String
            Get
                Return ResourceManager.GetString("PRIMER_FORMAT", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢 System.Byte[] 類型的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property question_circle() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("question_circle", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Hole 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property SerializationHole() As String
            Get
                Return ResourceManager.GetString("SerializationHole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 ° 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property str_degree() As String
            Get
                Return ResourceManager.GetString("str_degree", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 gon 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property str_grade() As String
            Get
                Return ResourceManager.GetString("str_grade", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 change 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property str_Keep_change0() As String
            Get
                Return ResourceManager.GetString("str_Keep_change0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 ABCDEFGHIJKLMNOPQRSTUVWXYZ234567 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property STR_RFC4648_Base32Map() As String
            Get
                Return ResourceManager.GetString("STR_RFC4648_Base32Map", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似   的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property String_Regex__Replace_NonUnicodeLetters() As String
            Get
                Return ResourceManager.GetString("String_Regex__Replace_NonUnicodeLetters", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 ([0-9]+) 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property String_Regex_NumberPattern() As String
            Get
                Return ResourceManager.GetString("String_Regex_NumberPattern", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 Subscription 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property Subscription() As String
            Get
                Return ResourceManager.GetString("Subscription", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢 System.Byte[] 類型的當地語系化資源。
        '''</summary>
        Friend ReadOnly Property SVGIcons() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SVGIcons", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 No unit converter is available. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property warn_no_available_unit_converter() As String
            Get
                Return ResourceManager.GetString("warn_no_available_unit_converter", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 You did not provide two values. 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property you_did_not_provide_two_values() As String
            Get
                Return ResourceManager.GetString("you_did_not_provide_two_values", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  查詢類似 [-+]?[0-9]*[.,]?[0-9]+ 的當地語系化字串。
        '''</summary>
        Friend ReadOnly Property ZaltaLor_CostUnitValue__RX_VALUE() As String
            Get
                Return ResourceManager.GetString("ZaltaLor_CostUnitValue__RX_VALUE", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
