' Enumerations for table sorting and display choices; the ones shown to users carry localizable
' description keys. HoleSortOrderOptions selects the key HoleNameNaturalSortComparer uses: Hole
' sorts by Id, Length by length and Diameter by radius.
Namespace Common.Sorting

    Public Module TableSortOptions

        Public Enum ColumnSortOrderOptions
            <LocalizableDescription("str_Blast_Sequence")>
            BlastSequence
            <LocalizableDescription("str_Hole")>
            Hole
        End Enum

        Public Enum SortByOptions
            <LocalizableDescription("str_Ascending")>
            Ascending
            <LocalizableDescription("str_Descending")>
            Descending
        End Enum

        ''' <summary>
        ''' Consumed by HoleNameNaturalSortComparer. Any value added here falls into its last
        ''' branch, where all holes compare as equal.
        ''' </summary>
        Public Enum HoleSortOrderOptions
            Hole
            Length
            Diameter
        End Enum

        Public Enum RingSortOrderOptions
            Ring
            ''' <summary>
            ''' The explicit value makes HoleCount equal 2 and leaves 1 unassigned, so stored or
            ''' cast numbers must match this value.
            ''' </summary>
            HoleCount = 2
        End Enum

        Public Enum RingNamePositionFilter
            NotDisplayed
            LeftSide
            RightSide
            Center
            Alternating
        End Enum

        Public Enum AngleFilter
            <LocalizableDescription("str_All_Holes")>
            AllHoles
            <LocalizableDescription("str_Vertical_Down_Holes")>
            DownHoles
            <LocalizableDescription("str_Vertical_Up_Holes")>
            UpHoles
            <LocalizableDescription("str_Vertical_Up_And_Down_Holes")>
            UpAndDownHoles
        End Enum

        Public Enum RingDelayTypeFilter
            <LocalizableDescription("str_Not_Displayed")>
            NotDisplayed
            <LocalizableDescription("str_Timing")>
            Timing
            <LocalizableDescription("str_Delay_Number")>
            DelayNumber
            <LocalizableDescription("str_Delay_Number_and_Timing")>
            DelayNumberAndTiming
        End Enum

    End Module

End Namespace
