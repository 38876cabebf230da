Option Strict On
Option Explicit On

Imports ZaltaLor
Imports System
Imports System.ComponentModel
Imports System.Resources
Imports System.Globalization


Namespace Global.aa
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
    Global.System.ComponentModel.LicenseProviderAttribute(GetType(j.gg))>  _
    Friend Class Strings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        Shared Sub New()
            Global.System.ComponentModel.LicenseManager.Validate(GetType(Strings))
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("calmeZo.Aegis.Language.Strings", GetType(Strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to (Collection Editor).
        '''</summary>
        Friend Shared ReadOnly Property str_0CollectionEditor() As String
            Get
                Return ResourceManager.GetString("0CollectionEditor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Absolute.
        '''</summary>
        Friend Shared ReadOnly Property str_Absolute() As String
            Get
                Return ResourceManager.GetString("Absolute", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt; &amp;Add &gt;.
        '''</summary>
        Friend Shared ReadOnly Property str_Add() As String
            Get
                Return ResourceManager.GetString("Add", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Aegis Client Server.
        '''</summary>
        Friend Shared ReadOnly Property str_AegisClientServer() As String
            Get
                Return ResourceManager.GetString("AegisClientServer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Alphabetical.
        '''</summary>
        Friend Shared ReadOnly Property str_Alphabetical() As String
            Get
                Return ResourceManager.GetString("Alphabetical", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ANFO High Density Prills.
        '''</summary>
        Friend Shared ReadOnly Property str_ANFO_High_Density_Prills() As String
            Get
                Return ResourceManager.GetString("ANFO_High_Density_Prills", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ANFO Low Density.
        '''</summary>
        Friend Shared ReadOnly Property str_ANFO_Low_Density() As String
            Get
                Return ResourceManager.GetString("ANFO_Low_Density", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ANFO Pneumatic Loaded.
        '''</summary>
        Friend Shared ReadOnly Property str_ANFO_Pneumatic_Loaded() As String
            Get
                Return ResourceManager.GetString("ANFO_Pneumatic_Loaded", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ANFO Porous Prills.
        '''</summary>
        Friend Shared ReadOnly Property str_ANFO_Porous_Prills() As String
            Get
                Return ResourceManager.GetString("ANFO_Porous_Prills", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Apply &amp;Drilling, Loading and Priming Parameters.
        '''</summary>
        Friend Shared ReadOnly Property str_Apply_Drilling_Loading_And_Priming_Parameters() As String
            Get
                Return ResourceManager.GetString("Apply_Drilling_Loading_And_Priming_Parameters", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The type is not an enumeration..
        '''</summary>
        Friend Shared ReadOnly Property ArgumentExceptionTypeIsNotEnum() As String
            Get
                Return ResourceManager.GetString("ArgumentExceptionTypeIsNotEnum", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to atm.
        '''</summary>
        Friend Shared ReadOnly Property str_atm() As String
            Get
                Return ResourceManager.GetString("atm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Attempting to copy to &quot;{0}&quot; failed; however, we can load from it..
        '''</summary>
        Friend Shared ReadOnly Property str_Attempting_to_copy_to_failed() As String
            Get
                Return ResourceManager.GetString("Attempting_to_copy_to_failed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Auto Generated Ring Spacing.
        '''</summary>
        Friend Shared ReadOnly Property str_Auto_Generated_Ring_Spacing() As String
            Get
                Return ResourceManager.GetString("Auto_Generated_Ring_Spacing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Automatic.
        '''</summary>
        Friend Shared ReadOnly Property str_Automatic() As String
            Get
                Return ResourceManager.GetString("Automatic", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to bar.
        '''</summary>
        Friend Shared ReadOnly Property str_bar() As String
            Get
                Return ResourceManager.GetString("bar", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &quot;Bulk strength&quot; must be greater than zero..
        '''</summary>
        Friend Shared ReadOnly Property str_Bulk_strength_must() As String
            Get
                Return ResourceManager.GetString("Bulk_strength_must", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The &quot;Bulk strength&quot; value ({0}) specified in your InSitu file ({1}) was below the value of 1 and was clipped to the minimum..
        '''</summary>
        Friend Shared ReadOnly Property str_Bulk_strength_value() As String
            Get
                Return ResourceManager.GetString("Bulk_strength_value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to cal.
        '''</summary>
        Friend Shared ReadOnly Property str_cal() As String
            Get
                Return ResourceManager.GetString("cal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cancel.
        '''</summary>
        Friend Shared ReadOnly Property str_Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cannot place slot as some holes cannot be placed..
        '''</summary>
        Friend Shared ReadOnly Property str_Cannot_place_slot_as_some_holes_cannot() As String
            Get
                Return ResourceManager.GetString("Cannot_place_slot_as_some_holes_cannot", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cannot be determined.
        '''</summary>
        Friend Shared ReadOnly Property str_CannotBeDetermined() As String
            Get
                Return ResourceManager.GetString("CannotBeDetermined", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Categorized.
        '''</summary>
        Friend Shared ReadOnly Property str_Categorized() As String
            Get
                Return ResourceManager.GetString("Categorized", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to cc.
        '''</summary>
        Friend Shared ReadOnly Property str_cc() As String
            Get
                Return ResourceManager.GetString("cc", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to cc1.
        '''</summary>
        Friend Shared ReadOnly Property str_cc1() As String
            Get
                Return ResourceManager.GetString("cc1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to cc2.
        '''</summary>
        Friend Shared ReadOnly Property str_cc2() As String
            Get
                Return ResourceManager.GetString("cc2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Center.
        '''</summary>
        Friend Shared ReadOnly Property str_Center() As String
            Get
                Return ResourceManager.GetString("Center", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Charge.
        '''</summary>
        Friend Shared ReadOnly Property str_Charge() As String
            Get
                Return ResourceManager.GetString("Charge", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Charge Collar.
        '''</summary>
        Friend Shared ReadOnly Property str_Charge_Collar() As String
            Get
                Return ResourceManager.GetString("Charge_Collar", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Charge Toe.
        '''</summary>
        Friend Shared ReadOnly Property str_Charge_Toe() As String
            Get
                Return ResourceManager.GetString("Charge_Toe", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Collection Editor.
        '''</summary>
        Friend Shared ReadOnly Property str_Collection_Editor_Title() As String
            Get
                Return ResourceManager.GetString("Collection_Editor_Title", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &amp;Members:.
        '''</summary>
        Friend Shared ReadOnly Property collectionItemTypeLabelText() As String
            Get
                Return ResourceManager.GetString("collectionItemTypeLabelText", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Consider it a Hole for Delay Ordering and more.
        '''</summary>
        Friend Shared ReadOnly Property str_Consider_it_a_Hole() As String
            Get
                Return ResourceManager.GetString("Consider_it_a_Hole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Could not find drift floor..
        '''</summary>
        Friend Shared ReadOnly Property str_Could_not_find_drift_floor() As String
            Get
                Return ResourceManager.GetString("Could_not_find_drift_floor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Could not find left wall above drift..
        '''</summary>
        Friend Shared ReadOnly Property str_Could_not_find_left_wall_above_drift() As String
            Get
                Return ResourceManager.GetString("Could_not_find_left_wall_above_drift", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Could not find right wall above drift..
        '''</summary>
        Friend Shared ReadOnly Property str_Could_not_find_right_wall_above_drift() As String
            Get
                Return ResourceManager.GetString("Could_not_find_right_wall_above_drift", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to current.
        '''</summary>
        Friend Shared ReadOnly Property str_current() As String
            Get
                Return ResourceManager.GetString("current", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to {0} ({1}).
        '''</summary>
        Friend Shared ReadOnly Property DNTFormat() As String
            Get
                Return ResourceManager.GetString("DNTFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The hole is empty..
        '''</summary>
        Friend Shared ReadOnly Property HoleIsEmpty() As String
            Get
                Return ResourceManager.GetString("HoleIsEmpty", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Synelin.
        '''</summary>
        Friend Shared ReadOnly Property str_Synelin() As String
            Get
                Return ResourceManager.GetString("Synelin", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Developer.
        '''</summary>
        Friend Shared ReadOnly Property str_Developer() As String
            Get
                Return ResourceManager.GetString("Developer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Dongle.
        '''</summary>
        Friend Shared ReadOnly Property str_Dongle() As String
            Get
                Return ResourceManager.GetString("Dongle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Drift floor not wide enough for drill.
        '''</summary>
        Friend Shared ReadOnly Property str_Drift_not_wide_enough_for_drill() As String
            Get
                Return ResourceManager.GetString("Drift_not_wide_enough_for_drill", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Emulsion Blend.
        '''</summary>
        Friend Shared ReadOnly Property str_Emulsion_Blend() As String
            Get
                Return ResourceManager.GetString("Emulsion_Blend", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Emulsion Bulk.
        '''</summary>
        Friend Shared ReadOnly Property str_Emulsion_Bulk() As String
            Get
                Return ResourceManager.GetString("Emulsion_Bulk", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Emulsion Packaged.
        '''</summary>
        Friend Shared ReadOnly Property str_Emulsion_Packaged() As String
            Get
                Return ResourceManager.GetString("Emulsion_Packaged", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Emulsion Small Diameter.
        '''</summary>
        Friend Shared ReadOnly Property str_Emulsion_Small_Diameter() As String
            Get
                Return ResourceManager.GetString("Emulsion_Small_Diameter", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error.
        '''</summary>
        Friend Shared ReadOnly Property str_Error() As String
            Get
                Return ResourceManager.GetString("Error", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Feet.
        '''</summary>
        Friend Shared ReadOnly Property str_Feet() As String
            Get
                Return ResourceManager.GetString("Feet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Fill Style.
        '''</summary>
        Friend Shared ReadOnly Property str_Fill_Style() As String
            Get
                Return ResourceManager.GetString("Fill_Style", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Fractional.
        '''</summary>
        Friend Shared ReadOnly Property str_Fractional() As String
            Get
                Return ResourceManager.GetString("Fractional", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft.
        '''</summary>
        Friend Shared ReadOnly Property str_ft() As String
            Get
                Return ResourceManager.GetString("ft", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft kcal.
        '''</summary>
        Friend Shared ReadOnly Property str_ft_kcal() As String
            Get
                Return ResourceManager.GetString("ft_kcal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft kcal1.
        '''</summary>
        Friend Shared ReadOnly Property str_ft_kcal1() As String
            Get
                Return ResourceManager.GetString("ft_kcal1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft lb.
        '''</summary>
        Friend Shared ReadOnly Property str_ft_lb() As String
            Get
                Return ResourceManager.GetString("ft_lb", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft lb1.
        '''</summary>
        Friend Shared ReadOnly Property str_ft_lb1() As String
            Get
                Return ResourceManager.GetString("ft_lb1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft lb2.
        '''</summary>
        Friend Shared ReadOnly Property str_ft_lb2() As String
            Get
                Return ResourceManager.GetString("ft_lb2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft ton.
        '''</summary>
        Friend Shared ReadOnly Property str_ft_ton() As String
            Get
                Return ResourceManager.GetString("ft_ton", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft1.
        '''</summary>
        Friend Shared ReadOnly Property str_ft1() As String
            Get
                Return ResourceManager.GetString("ft1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft2.
        '''</summary>
        Friend Shared ReadOnly Property str_ft2() As String
            Get
                Return ResourceManager.GetString("ft2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ft3.
        '''</summary>
        Friend Shared ReadOnly Property str_ft3() As String
            Get
                Return ResourceManager.GetString("ft3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Generated by Aegis UTC&apos;s Automatic Ring Generator component. License: {0}.
        '''</summary>
        Friend Shared ReadOnly Property str_Generated_by_Aegis_UTC() As String
            Get
                Return ResourceManager.GetString("Generated_by_Aegis_UTC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to GN.
        '''</summary>
        Friend Shared ReadOnly Property str_GN() As String
            Get
                Return ResourceManager.GetString("GN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to GPa.
        '''</summary>
        Friend Shared ReadOnly Property str_GPa() As String
            Get
                Return ResourceManager.GetString("GPa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to gr.
        '''</summary>
        Friend Shared ReadOnly Property str_gr() As String
            Get
                Return ResourceManager.GetString("gr", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to gr/ft.
        '''</summary>
        Friend Shared ReadOnly Property str_gr_ft() As String
            Get
                Return ResourceManager.GetString("gr_ft", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to gr1.
        '''</summary>
        Friend Shared ReadOnly Property str_gr1() As String
            Get
                Return ResourceManager.GetString("gr1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Group.
        '''</summary>
        Friend Shared ReadOnly Property str_Group() As String
            Get
                Return ResourceManager.GetString("Group", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hole.
        '''</summary>
        Friend Shared ReadOnly Property str_hole() As String
            Get
                Return ResourceManager.GetString("hole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hole Collar.
        '''</summary>
        Friend Shared ReadOnly Property str_Hole_Collar() As String
            Get
                Return ResourceManager.GetString("Hole_Collar", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hole Toe.
        '''</summary>
        Friend Shared ReadOnly Property str_Hole_Toe() As String
            Get
                Return ResourceManager.GetString("Hole_Toe", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hole.
        '''</summary>
        Friend Shared ReadOnly Property str_Hole1() As String
            Get
                Return ResourceManager.GetString("Hole1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Holes in the slot may be missing, as one hole in the center of the slot has been designated as non-drillable..
        '''</summary>
        Friend Shared ReadOnly Property str_Holes_in_the_slot_may_be_missing() As String
            Get
                Return ResourceManager.GetString("Holes_in_the_slot_may_be_missing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Imperial.
        '''</summary>
        Friend Shared ReadOnly Property str_Imperial() As String
            Get
                Return ResourceManager.GetString("Imperial", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to in.
        '''</summary>
        Friend Shared ReadOnly Property str_in() As String
            Get
                Return ResourceManager.GetString("in", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to in1.
        '''</summary>
        Friend Shared ReadOnly Property str_in1() As String
            Get
                Return ResourceManager.GetString("in1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Inches.
        '''</summary>
        Friend Shared ReadOnly Property str_Inches() As String
            Get
                Return ResourceManager.GetString("Inches", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kBar.
        '''</summary>
        Friend Shared ReadOnly Property str_kBar() As String
            Get
                Return ResourceManager.GetString("kBar", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kcal.
        '''</summary>
        Friend Shared ReadOnly Property str_kcal() As String
            Get
                Return ResourceManager.GetString("kcal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kcal/ft.
        '''</summary>
        Friend Shared ReadOnly Property str_kcal_ft() As String
            Get
                Return ResourceManager.GetString("kcal_ft", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kcal/lb.
        '''</summary>
        Friend Shared ReadOnly Property str_kcal_lb() As String
            Get
                Return ResourceManager.GetString("kcal_lb", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kcal/ton.
        '''</summary>
        Friend Shared ReadOnly Property str_kcal_ton() As String
            Get
                Return ResourceManager.GetString("kcal_ton", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Keep changes.
        '''</summary>
        Friend Shared ReadOnly Property str_Keep_change1() As String
            Get
                Return ResourceManager.GetString("Keep_change1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &amp;Keep holes and charge the same but re-apply priming rules for this face.
        '''</summary>
        Friend Shared ReadOnly Property str_Keep_holes_and_charge_the_same_but_re_apply_priming_rules() As String
            Get
                Return ResourceManager.GetString("Keep_holes_and_charge_the_same_but_re_apply_priming_rules", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Keep Holes the Same.
        '''</summary>
        Friend Shared ReadOnly Property str_Keep_Holes_The_Same() As String
            Get
                Return ResourceManager.GetString("Keep_Holes_The_Same", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Keep &amp;holes the same but &amp;apply loading and priming parameters.
        '''</summary>
        Friend Shared ReadOnly Property str_Keep_holes_the_same_but_apply_loading_and_priming_rules() As String
            Get
                Return ResourceManager.GetString("Keep_holes_the_same_but_apply_loading_and_priming_rules", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg.
        '''</summary>
        Friend Shared ReadOnly Property str_kg() As String
            Get
                Return ResourceManager.GetString("kg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg/tonne.
        '''</summary>
        Friend Shared ReadOnly Property str_Kg_tonne() As String
            Get
                Return ResourceManager.GetString("Kg_tonne", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg1.
        '''</summary>
        Friend Shared ReadOnly Property str_kg1() As String
            Get
                Return ResourceManager.GetString("kg1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg2.
        '''</summary>
        Friend Shared ReadOnly Property str_kg2() As String
            Get
                Return ResourceManager.GetString("kg2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg3.
        '''</summary>
        Friend Shared ReadOnly Property str_kg3() As String
            Get
                Return ResourceManager.GetString("kg3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg4.
        '''</summary>
        Friend Shared ReadOnly Property str_kg4() As String
            Get
                Return ResourceManager.GetString("kg4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg5.
        '''</summary>
        Friend Shared ReadOnly Property str_kg5() As String
            Get
                Return ResourceManager.GetString("kg5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg6.
        '''</summary>
        Friend Shared ReadOnly Property str_kg6() As String
            Get
                Return ResourceManager.GetString("kg6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kg7.
        '''</summary>
        Friend Shared ReadOnly Property str_kg7() As String
            Get
                Return ResourceManager.GetString("kg7", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kN.
        '''</summary>
        Friend Shared ReadOnly Property str_kN() As String
            Get
                Return ResourceManager.GetString("kN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to kPa.
        '''</summary>
        Friend Shared ReadOnly Property str_kPa() As String
            Get
                Return ResourceManager.GetString("kPa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to lb.
        '''</summary>
        Friend Shared ReadOnly Property str_lb() As String
            Get
                Return ResourceManager.GetString("lb", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to lbf.
        '''</summary>
        Friend Shared ReadOnly Property str_lbf() As String
            Get
                Return ResourceManager.GetString("lbf", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to lbs.
        '''</summary>
        Friend Shared ReadOnly Property str_lbs() As String
            Get
                Return ResourceManager.GetString("lbs", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to lbs/ft.
        '''</summary>
        Friend Shared ReadOnly Property str_lbs_ft() As String
            Get
                Return ResourceManager.GetString("lbs_ft", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to lbs/ton.
        '''</summary>
        Friend Shared ReadOnly Property str_lbs_ton() As String
            Get
                Return ResourceManager.GetString("lbs_ton", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Line Style.
        '''</summary>
        Friend Shared ReadOnly Property str_Line_Style() As String
            Get
                Return ResourceManager.GetString("Line_Style", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &quot;Loaded density&quot; must be greater than zero..
        '''</summary>
        Friend Shared ReadOnly Property str_Loaded_density_must() As String
            Get
                Return ResourceManager.GetString("Loaded_density_must", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The &quot;Loaded density&quot; value ({0}) specified in your InSitu file ({1}) was below the value of 1.0 kg/m? and was clipped to the minimum..
        '''</summary>
        Friend Shared ReadOnly Property str_Loaded_density_value() As String
            Get
                Return ResourceManager.GetString("Loaded_density_value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Longest Breakthrough Hole.
        '''</summary>
        Friend Shared ReadOnly Property str_Longest_Breakthrough_Hole() As String
            Get
                Return ResourceManager.GetString("Longest_Breakthrough_Hole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Longest Hole.
        '''</summary>
        Friend Shared ReadOnly Property str_Longest_Hole() As String
            Get
                Return ResourceManager.GetString("Longest_Hole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Maptek.
        '''</summary>
        Friend Shared ReadOnly Property str_Maptek() As String
            Get
                Return ResourceManager.GetString("Maptek", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Mean.
        '''</summary>
        Friend Shared ReadOnly Property str_Mean() As String
            Get
                Return ResourceManager.GetString("Mean", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Meters.
        '''</summary>
        Friend Shared ReadOnly Property str_Meters() As String
            Get
                Return ResourceManager.GetString("Meters", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Metric.
        '''</summary>
        Friend Shared ReadOnly Property str_Metric() As String
            Get
                Return ResourceManager.GetString("Metric", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Middle Hole.
        '''</summary>
        Friend Shared ReadOnly Property str_Middle_Hole() As String
            Get
                Return ResourceManager.GetString("Middle_Hole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Millimeters.
        '''</summary>
        Friend Shared ReadOnly Property str_Millimeters() As String
            Get
                Return ResourceManager.GetString("Millimeters", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MineRP.
        '''</summary>
        Friend Shared ReadOnly Property str_MineRP() As String
            Get
                Return ResourceManager.GetString("MineRP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MJ.
        '''</summary>
        Friend Shared ReadOnly Property str_MJ() As String
            Get
                Return ResourceManager.GetString("MJ", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MJ/kg.
        '''</summary>
        Friend Shared ReadOnly Property str_MJ_kg() As String
            Get
                Return ResourceManager.GetString("MJ_kg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MJ/tonne.
        '''</summary>
        Friend Shared ReadOnly Property str_MJ_tonne() As String
            Get
                Return ResourceManager.GetString("MJ_tonne", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MJ1.
        '''</summary>
        Friend Shared ReadOnly Property str_MJ1() As String
            Get
                Return ResourceManager.GetString("MJ1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MJ2.
        '''</summary>
        Friend Shared ReadOnly Property str_MJ2() As String
            Get
                Return ResourceManager.GetString("MJ2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MJ3.
        '''</summary>
        Friend Shared ReadOnly Property str_MJ3() As String
            Get
                Return ResourceManager.GetString("MJ3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to mm.
        '''</summary>
        Friend Shared ReadOnly Property str_mm() As String
            Get
                Return ResourceManager.GetString("mm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to mm1.
        '''</summary>
        Friend Shared ReadOnly Property str_mm1() As String
            Get
                Return ResourceManager.GetString("mm1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MN.
        '''</summary>
        Friend Shared ReadOnly Property str_MN() As String
            Get
                Return ResourceManager.GetString("MN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MPa.
        '''</summary>
        Friend Shared ReadOnly Property str_MPa() As String
            Get
                Return ResourceManager.GetString("MPa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ms.
        '''</summary>
        Friend Shared ReadOnly Property str_ms() As String
            Get
                Return ResourceManager.GetString("ms", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Nearest Angle.
        '''</summary>
        Friend Shared ReadOnly Property str_Nearest_Angle() As String
            Get
                Return ResourceManager.GetString("Nearest_Angle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to No Ore.
        '''</summary>
        Friend Shared ReadOnly Property str_No_Ore() As String
            Get
                Return ResourceManager.GetString("No_Ore", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to (none).
        '''</summary>
        Friend Shared ReadOnly Property str_None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Numerically Indexed Center.
        '''</summary>
        Friend Shared ReadOnly Property str_Numerically_Indexed_Center() As String
            Get
                Return ResourceManager.GetString("Numerically_Indexed_Center", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Offsets do not allow for any pivots.
        '''</summary>
        Friend Shared ReadOnly Property str_Offsets_do_not_allow_for_any_pivots() As String
            Get
                Return ResourceManager.GetString("Offsets_do_not_allow_for_any_pivots", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to OK.
        '''</summary>
        Friend Shared ReadOnly Property str_OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Pa.
        '''</summary>
        Friend Shared ReadOnly Property str_Pa() As String
            Get
                Return ResourceManager.GetString("Pa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to pdl.
        '''</summary>
        Friend Shared ReadOnly Property str_pdl() As String
            Get
                Return ResourceManager.GetString("pdl", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Plane does not intersect reference.
        '''</summary>
        Friend Shared ReadOnly Property str_Plane_does_not_intersect_reference() As String
            Get
                Return ResourceManager.GetString("Plane_does_not_intersect_reference", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Priming Point.
        '''</summary>
        Friend Shared ReadOnly Property str_Priming_Point() As String
            Get
                Return ResourceManager.GetString("Priming_Point", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Project.
        '''</summary>
        Friend Shared ReadOnly Property str_Project() As String
            Get
                Return ResourceManager.GetString("Project", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Property Pages Placeholder.
        '''</summary>
        Friend Shared ReadOnly Property str_Property_Pages() As String
            Get
                Return ResourceManager.GetString("Property_Pages", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to psi.
        '''</summary>
        Friend Shared ReadOnly Property str_psi() As String
            Get
                Return ResourceManager.GetString("psi", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to rad.
        '''</summary>
        Friend Shared ReadOnly Property str_rad() As String
            Get
                Return ResourceManager.GetString("rad", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt; &amp;Remove &gt;.
        '''</summary>
        Friend Shared ReadOnly Property str_Remove() As String
            Get
                Return ResourceManager.GetString("Remove", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ring.
        '''</summary>
        Friend Shared ReadOnly Property str_ring() As String
            Get
                Return ResourceManager.GetString("ring", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ringset.
        '''</summary>
        Friend Shared ReadOnly Property str_ringset() As String
            Get
                Return ResourceManager.GetString("ringset", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SG.
        '''</summary>
        Friend Shared ReadOnly Property str_SG() As String
            Get
                Return ResourceManager.GetString("SG", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Slot Pattern Too Wide.
        '''</summary>
        Friend Shared ReadOnly Property str_Slot_Pattern_Too_Wide() As String
            Get
                Return ResourceManager.GetString("Slot_Pattern_Too_Wide", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Some line segments too close to reference point. Skipping creating {0}.
        '''</summary>
        Friend Shared ReadOnly Property str_Some_line_segments_too_close() As String
            Get
                Return ResourceManager.GetString("Some_line_segments_too_close", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Some of the slot holes cannot be placed..
        '''</summary>
        Friend Shared ReadOnly Property str_Some_of_the_slot_holes_cannot_be() As String
            Get
                Return ResourceManager.GetString("Some_of_the_slot_holes_cannot_be", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SPECIAL.
        '''</summary>
        Friend Shared ReadOnly Property str_SPECIAL() As String
            Get
                Return ResourceManager.GetString("SPECIAL", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Start From Slot.
        '''</summary>
        Friend Shared ReadOnly Property str_Start_From_Slot() As String
            Get
                Return ResourceManager.GetString("Start_From_Slot", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Starting Point (if Available).
        '''</summary>
        Friend Shared ReadOnly Property str_Starting_Point_if_Available() As String
            Get
                Return ResourceManager.GetString("Starting_Point_if_Available", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SV.
        '''</summary>
        Friend Shared ReadOnly Property str_SV() As String
            Get
                Return ResourceManager.GetString("SV", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The drift is not tall enough for the drill..
        '''</summary>
        Friend Shared ReadOnly Property str_The_drift_is_not_tall_enough_for_the() As String
            Get
                Return ResourceManager.GetString("The_drift_is_not_tall_enough_for_the", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &quot;Thermochemical energy&quot; must be greater than zero..
        '''</summary>
        Friend Shared ReadOnly Property str_Thermochemical_energy_must() As String
            Get
                Return ResourceManager.GetString("Thermochemical_energy_must", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The &quot;Thermochemical energy&quot; value ({0}) specified in your InSitu file ({1}) was below the value of 1.0 J/kg? and was clipped to the minimum..
        '''</summary>
        Friend Shared ReadOnly Property str_Thermochemical_energy_value() As String
            Get
                Return ResourceManager.GetString("Thermochemical_energy_value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ton.
        '''</summary>
        Friend Shared ReadOnly Property str_ton() As String
            Get
                Return ResourceManager.GetString("ton", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ton1.
        '''</summary>
        Friend Shared ReadOnly Property str_ton1() As String
            Get
                Return ResourceManager.GetString("ton1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to tons/ft.
        '''</summary>
        Friend Shared ReadOnly Property str_tons_ft() As String
            Get
                Return ResourceManager.GetString("tons_ft", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &amp;Treat Normally.
        '''</summary>
        Friend Shared ReadOnly Property str_Treat_Normally() As String
            Get
                Return ResourceManager.GetString("Treat_Normally", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to find drill setup location..
        '''</summary>
        Friend Shared ReadOnly Property str_Unable_to_find_drill_setup_location() As String
            Get
                Return ResourceManager.GetString("Unable_to_find_drill_setup_location", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to unit.
        '''</summary>
        Friend Shared ReadOnly Property str_unit() As String
            Get
                Return ResourceManager.GetString("unit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unnamed Hole.
        '''</summary>
        Friend Shared ReadOnly Property str_unnamed_hole() As String
            Get
                Return ResourceManager.GetString("unnamed_hole", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Vector (custom angle).
        '''</summary>
        Friend Shared ReadOnly Property str_vector_custom_angle() As String
            Get
                Return ResourceManager.GetString("vector_custom_angle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Direction Vector (Down).
        '''</summary>
        Friend Shared ReadOnly Property str_VECTOR_DOWN() As String
            Get
                Return ResourceManager.GetString("VECTOR_DOWN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Direction Vector (East).
        '''</summary>
        Friend Shared ReadOnly Property str_VECTOR_EAST() As String
            Get
                Return ResourceManager.GetString("VECTOR_EAST", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Direction Vector (North).
        '''</summary>
        Friend Shared ReadOnly Property str_VECTOR_NORTH() As String
            Get
                Return ResourceManager.GetString("VECTOR_NORTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Direction Vector (South).
        '''</summary>
        Friend Shared ReadOnly Property str_VECTOR_SOUTH() As String
            Get
                Return ResourceManager.GetString("VECTOR_SOUTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Direction Vector (Up).
        '''</summary>
        Friend Shared ReadOnly Property str_VECTOR_UP() As String
            Get
                Return ResourceManager.GetString("VECTOR_UP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Direction Vector (West).
        '''</summary>
        Friend Shared ReadOnly Property str_VECTOR_WEST() As String
            Get
                Return ResourceManager.GetString("VECTOR_WEST", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Watergel Blend.
        '''</summary>
        Friend Shared ReadOnly Property str_Watergel_Blend() As String
            Get
                Return ResourceManager.GetString("Watergel_Blend", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Watergel Bulk.
        '''</summary>
        Friend Shared ReadOnly Property str_Watergel_Bulk() As String
            Get
                Return ResourceManager.GetString("Watergel_Bulk", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Watergel Packaged.
        '''</summary>
        Friend Shared ReadOnly Property str_Watergel_Packaged() As String
            Get
                Return ResourceManager.GetString("Watergel_Packaged", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Watergel Small Diameter.
        '''</summary>
        Friend Shared ReadOnly Property str_Watergel_Small_Diameter() As String
            Get
                Return ResourceManager.GetString("Watergel_Small_Diameter", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &quot;Weight strength&quot; must be greater than zero..
        '''</summary>
        Friend Shared ReadOnly Property str_Weight_strength_must() As String
            Get
                Return ResourceManager.GetString("Weight_strength_must", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The &quot;Weight strength&quot; value ({0}) specified in your InSitu file ({1}) was below the value of 1 and was clipped to the minimum..
        '''</summary>
        Friend Shared ReadOnly Property str_Weight_strength_value() As String
            Get
                Return ResourceManager.GetString("Weight_strength_value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Modified angle is the same as reference angle..
        '''</summary>
        Friend Shared ReadOnly Property String105() As String
            Get
                Return ResourceManager.GetString("String105", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hole was not found in list: {0}.
        '''</summary>
        Friend Shared ReadOnly Property String108() As String
            Get
                Return ResourceManager.GetString("String108", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid ELIST.
        '''</summary>
        Friend Shared ReadOnly Property String33() As String
            Get
                Return ResourceManager.GetString("String33", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to m.
        '''</summary>
        Friend Shared ReadOnly Property String38() As String
            Get
                Return ResourceManager.GetString("String38", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to t/m³.
        '''</summary>
        Friend Shared ReadOnly Property String43() As String
            Get
                Return ResourceManager.GetString("String43", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to parse value strings from MineRP Drill Pattern: {0}.
        '''</summary>
        Friend Shared ReadOnly Property String47() As String
            Get
                Return ResourceManager.GetString("String47", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to File &quot;{0}&quot; cannot be parsed. It seems it may be some other file type..
        '''</summary>
        Friend Shared ReadOnly Property String66() As String
            Get
                Return ResourceManager.GetString("String66", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to °C.
        '''</summary>
        Friend Shared ReadOnly Property String68() As String
            Get
                Return ResourceManager.GetString("String68", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to °F.
        '''</summary>
        Friend Shared ReadOnly Property String69() As String
            Get
                Return ResourceManager.GetString("String69", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to m/s.
        '''</summary>
        Friend Shared ReadOnly Property String71() As String
            Get
                Return ResourceManager.GetString("String71", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to m³.
        '''</summary>
        Friend Shared ReadOnly Property String75() As String
            Get
                Return ResourceManager.GetString("String75", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to g.
        '''</summary>
        Friend Shared ReadOnly Property String78() As String
            Get
                Return ResourceManager.GetString("String78", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to t.
        '''</summary>
        Friend Shared ReadOnly Property String81() As String
            Get
                Return ResourceManager.GetString("String81", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to s.
        '''</summary>
        Friend Shared ReadOnly Property String85() As String
            Get
                Return ResourceManager.GetString("String85", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to N·s.
        '''</summary>
        Friend Shared ReadOnly Property String93() As String
            Get
                Return ResourceManager.GetString("String93", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
