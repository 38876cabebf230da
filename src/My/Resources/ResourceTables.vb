Option Strict On
Option Explicit On

' The smaller string tables the files read by name. Their strings are in Resources.resx
' (ZaltaLor.Resources). My.Resources.Strings, DefaultLocalization and the My.Resources names below
' are the aa.Strings table.

Namespace My.Resources

    Partial Friend Module Resources
        ''' <summary>
        ''' Each property in this module reads the shared member of aa.Strings that has the same
        ''' name, every time it is read. Nothing is cached here, so each read gets whatever
        ''' aa.Strings gives at that moment.
        ''' </summary>
        Friend ReadOnly Property str_Attempting_to_copy_to_failed() As String
            Get
                ' A member that aa.Strings lacks fails at compile time. The GetString lookups
                ' further down are different: a wrong key there only shows up at run time, as
                ' Nothing.
                Return Global.aa.Strings.str_Attempting_to_copy_to_failed
            End Get
        End Property

        ''' <summary>
        ''' The property name and the member it reads are the same identifier throughout this
        ''' module. Renaming an entry means changing both together, and also every caller that uses
        ''' this name.
        ''' </summary>
        Friend ReadOnly Property str_Auto_Generated_Ring_Spacing() As String
            Get
                Return Global.aa.Strings.str_Auto_Generated_Ring_Spacing
            End Get
        End Property

        ''' <summary>
        ''' Short names like this one are kept exactly as aa.Strings spells them, with case and
        ''' underscores unchanged. The forwarding only works if both sides match character for
        ''' character.
        ''' </summary>
        Friend ReadOnly Property str_cal() As String
            Get
                Return Global.aa.Strings.str_cal
            End Get
        End Property

        Friend ReadOnly Property str_cc() As String
            Get
                Return Global.aa.Strings.str_cc
            End Get
        End Property

        Friend ReadOnly Property str_ft_kcal() As String
            Get
                Return Global.aa.Strings.str_ft_kcal
            End Get
        End Property

        Friend ReadOnly Property str_GN() As String
            Get
                Return Global.aa.Strings.str_GN
            End Get
        End Property

        Friend ReadOnly Property str_Group() As String
            Get
                Return Global.aa.Strings.str_Group
            End Get
        End Property

        Friend ReadOnly Property str_Holes_in_the_slot_may_be_missing() As String
            Get
                Return Global.aa.Strings.str_Holes_in_the_slot_may_be_missing
            End Get
        End Property

        Friend ReadOnly Property str_kcal_lb() As String
            Get
                Return Global.aa.Strings.str_kcal_lb
            End Get
        End Property

        Friend ReadOnly Property str_kcal_ton() As String
            Get
                Return Global.aa.Strings.str_kcal_ton
            End Get
        End Property

        ''' <summary>
        ''' The trailing digit is part of the member name in aa.Strings, as in str_kg2 and str_MJ2
        ''' below. It has to be copied as it stands when an entry is added next to it.
        ''' </summary>
        Friend ReadOnly Property str_Keep_change1() As String
            Get
                Return Global.aa.Strings.str_Keep_change1
            End Get
        End Property

        Friend ReadOnly Property str_kg() As String
            Get
                Return Global.aa.Strings.str_kg
            End Get
        End Property

        Friend ReadOnly Property str_kg2() As String
            Get
                Return Global.aa.Strings.str_kg2
            End Get
        End Property

        Friend ReadOnly Property str_kN() As String
            Get
                Return Global.aa.Strings.str_kN
            End Get
        End Property

        Friend ReadOnly Property str_lbf() As String
            Get
                Return Global.aa.Strings.str_lbf
            End Get
        End Property

        Friend ReadOnly Property str_lbs_ft() As String
            Get
                Return Global.aa.Strings.str_lbs_ft
            End Get
        End Property

        Friend ReadOnly Property str_Mean() As String
            Get
                Return Global.aa.Strings.str_Mean
            End Get
        End Property

        Friend ReadOnly Property str_MJ2() As String
            Get
                Return Global.aa.Strings.str_MJ2
            End Get
        End Property

        Friend ReadOnly Property str_MJ_kg() As String
            Get
                Return Global.aa.Strings.str_MJ_kg
            End Get
        End Property

        Friend ReadOnly Property str_MJ_tonne() As String
            Get
                Return Global.aa.Strings.str_MJ_tonne
            End Get
        End Property

        Friend ReadOnly Property str_MN() As String
            Get
                Return Global.aa.Strings.str_MN
            End Get
        End Property

        ''' <summary>
        ''' No check is made on the returned text, so whatever aa.Strings returns reaches the caller
        ''' unchanged.
        ''' </summary>
        Friend ReadOnly Property str_No_Ore() As String
            Get
                Return Global.aa.Strings.str_No_Ore
            End Get
        End Property

        Friend ReadOnly Property str_pdl() As String
            Get
                Return Global.aa.Strings.str_pdl
            End Get
        End Property

        Friend ReadOnly Property str_rad() As String
            Get
                Return Global.aa.Strings.str_rad
            End Get
        End Property

        Friend ReadOnly Property str_SG() As String
            Get
                Return Global.aa.Strings.str_SG
            End Get
        End Property

        Friend ReadOnly Property str_Slot_Pattern_Too_Wide() As String
            Get
                Return Global.aa.Strings.str_Slot_Pattern_Too_Wide
            End Get
        End Property

        Friend ReadOnly Property str_Some_line_segments_too_close() As String
            Get
                Return Global.aa.Strings.str_Some_line_segments_too_close
            End Get
        End Property

        Friend ReadOnly Property str_Some_of_the_slot_holes_cannot_be() As String
            Get
                Return Global.aa.Strings.str_Some_of_the_slot_holes_cannot_be
            End Get
        End Property

        Friend ReadOnly Property str_tons_ft() As String
            Get
                Return Global.aa.Strings.str_tons_ft
            End Get
        End Property

        ''' <summary>
        ''' Numbered names like String38 are forwarded in the same way as the str_ names. Nothing
        ''' here ties the number to any particular text.
        ''' </summary>
        Friend ReadOnly Property String38() As String
            Get
                Return Global.aa.Strings.String38
            End Get
        End Property

        Friend ReadOnly Property String43() As String
            Get
                Return Global.aa.Strings.String43
            End Get
        End Property

        Friend ReadOnly Property String93() As String
            Get
                Return Global.aa.Strings.String93
            End Get
        End Property
    End Module

    ''' <summary>
    ''' Deriving from aa.Strings without adding members lets code write My.Resources.Strings.Name
    ''' and reach aa.Strings' shared members under this name. Being Friend, this alias is visible
    ''' only inside the assembly.
    ''' </summary>
    Friend Class Strings
        Inherits Global.aa.Strings
    End Class

    ''' <summary>
    ''' From here on, the modules no longer forward to aa.Strings. Instead, each entry is looked up
    ''' by its string key at run time.
    ''' </summary>
    Friend Module Columns
        Friend ReadOnly Property GetSortingAngleFailed() As String
            Get
                ' GetString returns Nothing when no entry has this key. When Culture is Nothing,
                ' the resource manager uses the current UI culture.
                Return ResourceManager.GetString("GetSortingAngleFailed", Culture)
            End Get
        End Property
    End Module

    Friend Module Languages
        Friend ReadOnly Property PropertyNotFoundIn2() As String
            Get
                ' The key must match the resource entry name exactly, because the lookup is
                ' case-sensitive by default. The property name only mirrors the key and is not
                ' used in the lookup.
                Return ResourceManager.GetString("PropertyNotFoundIn2", Culture)
            End Get
        End Property
    End Module
End Namespace

Namespace My
    ''' <summary>
    ''' This module sits in My rather than My.Resources, so it names Resources.ResourceManager and
    ''' Resources.Culture explicitly to reach the same manager and culture as the modules above.
    ''' </summary>
    Friend Module InternalStrings
        Friend ReadOnly Property str_Internal_exc() As String
            Get
                Return Resources.ResourceManager.GetString("str_Internal_exc", Resources.Culture)
            End Get
        End Property
    End Module
End Namespace

Namespace localizations.controls.menus
    ''' <summary>
    ''' This is another empty subclass of aa.Strings. It makes DefaultLocalization.Name in this
    ''' namespace give the same shared strings as My.Resources.Strings.Name.
    ''' </summary>
    Friend Class DefaultLocalization
        Inherits Global.aa.Strings
    End Class
End Namespace

Namespace GR.Message
    ''' <summary>
    ''' Each lookup in this module is qualified from Global.ZaltaLor. That way it reaches the
    ''' project's My.Resources whatever names are in scope inside GR.Message.
    ''' </summary>
    Friend Module Output
        Friend ReadOnly Property Density_invalid_input() As String
            Get
                ' Every read does a fresh lookup with the current value of Culture, so a culture
                ' change takes effect on the next read. A missing key gives Nothing rather than an
                ' exception.
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Density_invalid_input", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property Density_invalid_input_has_to_be_greater_and_or_equal_to_zero() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Density_invalid_input_has_to_be_greater_and_or_equal_to_zero", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property JRC_invalid_input() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("JRC_invalid_input", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        ''' <summary>
        ''' The key is the full long name, including its trailing underscore. Dropping or adding a
        ''' single underscore makes this property return Nothing.
        ''' </summary>
        Friend ReadOnly Property JRC_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_twenty_() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("JRC_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_twenty_", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property JRC_invalid_input_has_to_be_less_or_equal_to_twenty() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("JRC_invalid_input_has_to_be_less_or_equal_to_twenty", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property Pwave_invalid_input() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Pwave_invalid_input", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property Pwave_invalid_input_has_to_be_greater_and_or_equal_to_zero() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Pwave_invalid_input_has_to_be_greater_and_or_equal_to_zero", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RMR_invalid_input() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RMR_invalid_input", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RMR_invalid_input_has_to_be_greater_and_or_equal_to_zero() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RMR_invalid_input_has_to_be_greater_and_or_equal_to_zero", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        ''' <summary>
        ''' This key and its neighbours differ only in their endings, so a copy-paste slip between
        ''' them would silently return the wrong entry's text rather than fail.
        ''' </summary>
        Friend ReadOnly Property RMR_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_one_hundred_() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RMR_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_one_hundred_", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RMR_invalid_input_has_to_be_less_or_equal_to_one_hundred() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RMR_invalid_input_has_to_be_less_or_equal_to_one_hundred", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RQD_invalid_input() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RQD_invalid_input", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RQD_invalid_input_has_to_be_greater_and_or_equal_to_zero() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RQD_invalid_input_has_to_be_greater_and_or_equal_to_zero", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RQD_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_one_hundred_() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RQD_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_one_hundred_", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property RQD_invalid_input_has_to_be_less_or_equal_to_one_hundred() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("RQD_invalid_input_has_to_be_less_or_equal_to_one_hundred", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        ''' <summary>
        ''' This key says equal_or_larger_than_zero, where its neighbours say
        ''' greater_and_or_equal_to_zero. The keys are copied from the resources as they stand and
        ''' do not follow one pattern, so none can be built from another.
        ''' </summary>
        Friend ReadOnly Property STS_invalid_input_has_to_be_equal_or_larger_than_zero() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("STS_invalid_input_has_to_be_equal_or_larger_than_zero", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property Swave_invalid_input() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Swave_invalid_input", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property Swave_invalid_input_has_to_be_greater_and_or_equal_to_zero() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Swave_invalid_input_has_to_be_greater_and_or_equal_to_zero", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property
    End Module
End Namespace

Namespace Localizer
    ''' <summary>
    ''' This module performs the same run-time lookup for a single entry kept in its own namespace.
    ''' </summary>
    Friend Module LocalText
        Friend ReadOnly Property Supplier2() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Supplier2", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property
    End Module
End Namespace

Namespace Global.aa
    ''' <summary>
    ''' This module is declared in the root namespace aa, outside the project namespace, next to
    ''' aa.Strings. It therefore reaches the manager through the full Global.ZaltaLor path.
    ''' </summary>
    Friend Module Messages
        Friend ReadOnly Property ExplosiveName() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("ExplosiveName", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        Friend ReadOnly Property Invalid_Range() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Invalid_Range", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property

        ''' <summary>
        ''' As with every GetString lookup in this file, a missing key gives Nothing here, so
        ''' callers that format or concatenate the result see an empty or failing value rather than
        ''' a compile error.
        ''' </summary>
        Friend ReadOnly Property Invalid_RelativeValue() As String
            Get
                Return Global.ZaltaLor.My.Resources.ResourceManager.GetString("Invalid_RelativeValue", Global.ZaltaLor.My.Resources.Culture)
            End Get
        End Property
    End Module
End Namespace
