''' <summary>
''' Declares the enumerations for bolt shapes, projections, cage layouts, welds, tie bars, lower
''' plates and fixtures; being a public module, its enums need no module qualifier.
''' </summary>
Public Module Enums

    ''' <summary>
    ''' Values start at 100, so an unset variable, which holds 0, matches no member.
    ''' </summary>
    Public Enum eHDBolt
        Bolt_U = 100
        Bolt_J = 101
        Bolt_I = 102
        Bolt_JHook = 103
        Bolt_JFlat = 104

    End Enum

    ''' <summary>
    ''' Proj_USBP, listed fourth, holds 0 and is therefore the default, while Proj_FO_Welded stands
    ''' apart at 110.
    ''' </summary>
    Public Enum eHDProjectionType
        Proj_FO_Welded = 110
        Proj_TOC = 1
        Proj_USBP = 0
        Proj_TOBP = 2
        Proj_TON = 3
        ''' <summary>
        ''' Bars stop at the base plate underside and are welded to it.
        ''' </summary>
        eNoBasePlateLowerNutFixing = 4

    End Enum
    Public Enum eHDCreateType
        U_Type = 0
        I_Type = 1
        J_Type = 2
        J_FlatType = 3
        J_RoundType = 4
        XU_Type = 5
        XI_Type = 6
        XJ_Type = 7

    End Enum
    Public Enum eCageShape
        CageRectangular = 0
        CageCircular = 1
        CageTriangular = 2
    End Enum
    Public Enum eCageDirection
        CageDirection_X = 0
        CageDirection_Y = 1
    End Enum
    ''' <summary>
    ''' None is -1 so that an unset variable reads as Left (0), not None; 8 and 9 are skipped before
    ''' Corners.
    ''' </summary>
    Public Enum eCageBoltArranger
        None = -1

        Left = 0
        Right = 1

        Out_Horizontal = 2
        Out_Vertical = 3

        Out_Horizontal_Opp = 4
        Out_Vertical_Opp = 5

        Outwards_Top = 6
        Outwards_Side = 7

        Corners = 10

    End Enum
    Public Enum eWeldType
        weldTypeFilletBevel = 9
        weldTypeSlotSquare = 22
    End Enum
    Public Enum TieBarStyle
        NoTieBar = 0
        OuterStraight = 1
        FullGrid = 2
        NoTieBar_Single = 3
        ''' <summary>
        ''' Circular cages only: one ring through the bolts.
        ''' </summary>
        StraightRod = 4
    End Enum
    ''' <summary>
    ''' LowerPlateNone (-1) and NoPlate (3) are distinct values, and an unset variable is
    ''' SingleRect.
    ''' </summary>
    Public Enum LowPlateType
        LowerPlateNone = -1
        SingleRect = 0
        SplitByConst = 1
        SingleRectForEach = 2
        NoPlate = 3
    End Enum
    ''' <summary>
    ''' The side of a plate that fixtures are stacked on.
    ''' </summary>
    Public Enum eHDCageSide
        Above = 0
        Below = 1
    End Enum
    ''' <summary>
    ''' This and the next three enums name only 0, an unset variable's default.
    ''' </summary>
    Public Enum eBarCasings
        BarCasingNone = 0
    End Enum
    Public Enum eWasherPlates
        WasherPlateNone = 0
    End Enum
    Public Enum eIgnoreInner
        eIgnoreInnerNONE = 0
    End Enum
    Public Enum eNutFixtureType
        FixtureNone = 0
    End Enum

End Module
