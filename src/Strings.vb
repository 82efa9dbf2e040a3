' Turns user-entered text into numbers: profile diameter formulas, where the %D token is replaced
' by the profile's DSTV H1 value and the result is evaluated by DataTable.Compute, and
' comma-separated spacing lists. GetSpacings splits the list on commas and runs
' FilterSpacingsByMask once for each multiplier character (@, x, X, *). For each matching entry,
' FilterSpacingsByMask calls MultiplySpaces, which expands an entry such as "2@50" into repeated
' distances converted through the current document's distance unit. The default-spacing functions
' build starting strings in that same multiplier syntax, formatted in the current units.
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.DocumentManagement

Module Strings
    'Function to evaluate the token passed in as a calculation formula.
    Public Function GetDiameterFromFormula(ByVal Formula As String, ByVal TheProfileName As String) As Double
        'get the type object
        Dim TheProfileType As ProfileType = ProfilesManager.GetProfileType(New ProfileName(TheProfileName))
        ' Invariant culture keeps the decimal point as ".", which Compute expects; for example
        ' "%D+2" with H1 of 20 becomes "20+2" and evaluates to 22.
        Formula = Formula.Replace("%D", TheProfileType.GetDSTVValues.H1.ToString(Globalization.CultureInfo.InvariantCulture))
        'use a datatable to evaluate, contains parentheses for math evaluation and other math functions.
        Dim TempDatatable As New DataTable
        ' Compute returns an Object, which is converted implicitly to Double on return; the empty
        ' filter argument applies no row filter.
        Return TempDatatable.Compute(Formula, "")
    End Function
    Public Function EvaluateTokenValues(ByVal TokenisedString As String, TheProfileName As String) As Double
        Dim ReturnDouble As Double = 0
        ' Text that parses as a number in the current culture is returned directly, so "12.5"
        ' gives 12.5, while "%D/2" falls through to formula evaluation.
        If Double.TryParse(TokenisedString, ReturnDouble) = False Then
            ReturnDouble = GetDiameterFromFormula(TokenisedString, TheProfileName)
        End If
        Return ReturnDouble
    End Function
    'Returns the tokenised diameter string replacing the %D token.
    Public Function GetDiameterFromToken(ByVal TokenisedString As String, ByVal TheProfileName As String) As String
        ' Unlike GetDiameterFromFormula, this returns the substituted text without evaluating it.
        Dim TheProfileType As ProfileType = ProfilesManager.GetProfileType(New ProfileName(TheProfileName))
        'in the case %D appears multiple times.
        Return TokenisedString.Replace("%D", TheProfileType.GetDSTVValues.H1.ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Returns an empty list and prints a message when the input is Nothing.
    ''' </summary>
    Public Function GetSpacings(ByVal SpacingsAsString As String) As List(Of Double)
        Dim Spacings As New List(Of Double)
        If IsNothing(SpacingsAsString) = False Then
            Dim ParsedValue As Double
            Dim ListString As List(Of String) = SpacingsAsString.Split(","c).ToList()
            FilterSpacingsByMask(ListString, "@")
            FilterSpacingsByMask(ListString, "x")
            FilterSpacingsByMask(ListString, "X")
            FilterSpacingsByMask(ListString, "*")
            'redo the string
            Dim tempStringList As List(Of String) = String.Join(",", ListString.ToArray()).Split(","c).ToList
            'remove all entries of 0 that exist
            tempStringList.RemoveAll(Function(zerostr) zerostr = "0")
            ' Literal "0" strings were already removed without a message, so only entries that
            ' fail to parse, or other zero forms, reduce the count and trigger the warning; for
            ' example "1,abc,0" becomes ["1","abc"], then [1,0], then [1], and because 2 > 1 the
            ' message is printed.
            Dim ListDouble As List(Of Double) = tempStringList.ConvertAll(Function(strvalue) If(Double.TryParse(strvalue, ParsedValue), ParsedValue, 0)).ToList()
            Dim LenStart As Integer = ListDouble.Count
            'remove all entries of 0 that exist
            ListDouble.RemoveAll(Function(zerostr) zerostr = 0)
            Dim LenEnd As Integer = ListDouble.Count

            If LenStart > LenEnd Then
                AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190062), True)
            End If
            Spacings = ListDouble
        Else
            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190063), True)
        End If

        Return Spacings
    End Function
    ''' <summary>
    ''' On success the entry is replaced and the scan resumes after it; on failure the entry is
    ''' removed and the index is kept, so the element that shifts into that slot is checked next.
    ''' The loop ends when FindIndex returns -1 or the index reaches the list's end.
    ''' </summary>
    Sub FilterSpacingsByMask(ByRef ListStr As List(Of String), ByVal SearchChar As Char)
        Dim MaskIndex As Integer = 0
        Do
            MaskIndex = ListStr.FindIndex(MaskIndex, Function(s As String) s.Contains(SearchChar))
            If MaskIndex <> -1 Then
                Dim ReturnstringValue As String = ""
                If MultiplySpaces(ListStr(MaskIndex).ToString, SearchChar, ReturnstringValue) = True Then
                    ListStr(MaskIndex) = ReturnstringValue
                    MaskIndex += 1
                Else
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190065) & ListStr(MaskIndex) & AstCrtlDb.Instance.readGUI_PRP(190066), True)
                    ListStr.RemoveAt(MaskIndex)
                End If

            End If
        Loop While MaskIndex < ListStr.Count AndAlso MaskIndex > -1
    End Sub
    'SpacingText is assumed to be of format "2@50"  which runs in 2 sets of spacing 50.
    Public Function MultiplySpaces(ByVal SpacingText As String, ByVal Delimter As Char, ByRef InsertStringValue As String) As Boolean
        ' Stays False unless the text splits into exactly two parts with a valid distance, so
        ' "2@50@3" is rejected and removed by the caller.
        MultiplySpaces = False
        Dim ListSpacing As List(Of String) = SpacingText.Split(Delimter).ToList()
        If ListSpacing.Count = 2 Then
            'First element is the multiplier and should be an integer, second is the linear spacing
            Dim UnitsAS As UnitsSet
            Using acadDB = DocumentManager.GetCurrentDocument().CurrentDatabase
                UnitsAS = acadDB.Units
                Dim ReturnListString As New List(Of String)
                Dim Multiplier As Integer = 0
                For i = 0 To ListSpacing.Count - 1
                    Dim CurrentString As String = ListSpacing(i)
                    Select Case i
                        Case 0
                            ' If the multiplier does not parse, it stays 0, so the entry
                            ' expands to an empty string, as a negative multiplier does.
                            Integer.TryParse(CurrentString, Multiplier)
                            Continue For
                        Case 1
                            ' The distance is validated and converted with the document's distance
                            ' unit; if "50" converts to 50, then "2@50" yields "50,50".
                            If UnitsAS.GetUnit(Unit.eUnitType.kDistance).IsValid(CurrentString) = True Then
                                Dim ReturnValue As String = UnitsAS.GetUnit(Unit.eUnitType.kDistance).GetDoubleValue(CurrentString).ToString()
                                ' A negative multiplier is clamped to zero, and repeating zero
                                ' times produces an empty string.
                                InsertStringValue = String.Join(",", Enumerable.Repeat(ReturnValue, Math.Max(Multiplier, 0)).ToArray())
                                MultiplySpaces = True
                                Multiplier = 0
                            Else
                                ' Returns False; the caller discards this "0" and removes the
                                ' entry.
                                InsertStringValue = "0"
                                AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190064), True)
                            End If
                    End Select
                Next
            End Using
        End If
    End Function
    Public Function LoadSpacingDefaultsTBBasedOnUnits() As String
        LoadSpacingDefaultsTBBasedOnUnits = ""
        Dim UnitsAs As UnitsSet
        Using acadDB = DocumentManager.GetCurrentDocument().CurrentDatabase
            UnitsAs = acadDB.Units
            ' Builds "1X" and "2*" entries with values formatted in the current distance unit, and
            ' GetSpacings accepts both forms.
            LoadSpacingDefaultsTBBasedOnUnits += "1X" & UnitsAs.GetUnit(Unit.eUnitType.kDistance).GetDisplayString("100", False, False, False)
            LoadSpacingDefaultsTBBasedOnUnits += ","
            LoadSpacingDefaultsTBBasedOnUnits += "2*" & UnitsAs.GetUnit(Unit.eUnitType.kDistance).GetDisplayString("50", False, False, False)
        End Using
        Return LoadSpacingDefaultsTBBasedOnUnits
    End Function
    Public Function LoadSpacingDefaultsWBasedOnUnits() As String
        LoadSpacingDefaultsWBasedOnUnits = ""
        Dim UnitsAs As UnitsSet
        Using acadDB = DocumentManager.GetCurrentDocument().CurrentDatabase
            UnitsAs = acadDB.Units
            ' A single default entry of one 250 spacing, formatted in the current distance unit.
            LoadSpacingDefaultsWBasedOnUnits += "1*" & UnitsAs.GetUnit(Unit.eUnitType.kDistance).GetDisplayString("250", False, False, False)
        End Using
        Return LoadSpacingDefaultsWBasedOnUnits
    End Function

End Module
