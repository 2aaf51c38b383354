' Maps Revit structural member kinds to Robot RDim member label names and back, looks up Robot's
' predefined label names, and writes design-code defaults into RDim member parameter objects.
' RM_RDimLabelsGetName builds a label name from the StructuralInstanceUsage. When the usage is not
' recognised it falls back to the StructuralType, and it may append a Lateral suffix.
' RM_RDimLabelsGetRevitTypes reverses that mapping into type, usage and AnalyzeAs, and also
' recognises the concrete default label names. The default-name functions query m_LabServ for
' steel, timber, concrete or best labels; the steel and concrete lookups fall back to scanning the
' available member-type names. RM_RDimLabelsInit must run before the module dictionaries are read,
' and RM_RDimLabelsEnd releases them along with the stored label server. Option Compare Text makes
' string comparisons with = in this module ignore case.
Option Compare Text

Imports SMX.RvtNewAM
Imports RobotOM
Imports Scripting
Imports CompareMethod = Microsoft.VisualBasic.CompareMethod
Imports SMX.RSA.EFRSA
Imports Autodesk.Revit.DB.Structure

''' <summary>
''' Module-level state here is shared by every caller in the program: one pair of label
''' dictionaries, one stored label server and one set of code parameter objects.
''' </summary>
Module RM_RDimLabels
' Strings used as RDim member looks for labels
    Public Const RDIMRevitColHanger = "RevitColHanger"
    Public Const RDIMRevitColGravity = "RevitColGravity"
    Public Const RDIMRevitColLateral = "RevitColLateral"
    ''' <summary>
    ''' RevitColumn is the column label for CentreLine analysis only. Gravity columns, and columns
    ''' with any unlisted AnalyzeAs, get RevitColGravity instead.
    ''' </summary>
    Public Const RDIMRevitColumn = "RevitColumn"
    Public Const RDIMRevitGirder = "RevitGirder"
    Public Const RDIMRevitHBracing = "RevitHBracing"
    Public Const RDIMRevitJoist = "RevitJoist"
    Public Const RDIMRevitPurlin = "RevitPurlin"
    Public Const RDIMRevitBeam = "RevitBeam"
    ''' <summary>
    ''' VBracing and KBracing never receive the Lateral suffix from RM_RDimLabelsGetName, which is
    ''' why RM_RDimLabelsGetRevitTypes matches them exactly rather than by prefix.
    ''' </summary>
    Public Const RDIMRevitVBracing = "RevitVBracing"
    Public Const RDIMRevitKBracing = "RevitKBracing"
    ''' <summary>
    ''' Used when the member's usage is not one of the handled usages but its StructuralType is
    ''' Brace. It is matched exactly when parsing.
    ''' </summary>
    Public Const RDIMRevitBracing = "RevitBracing"
    ''' <summary>
    ''' Appended by LateralStr to beam-family names. When parsing, it is searched for anywhere in a
    ''' beam label, not just at the end.
    ''' </summary>
    Public Const RDIMLateral = "Lateral"
 ''' <summary>
 ''' Late-bound COM dictionaries. They are Nothing until RM_RDimLabelsInit runs and return to
 ''' Nothing after RM_RDimLabelsEnd, so any reader must run between those two calls. A
 ''' Scripting.Dictionary compares keys in binary mode unless its CompareMode is changed, so Option
 ''' Compare Text does not make their keys case-insensitive.
 ''' </summary>
 Public RDimExistingLabels As Scripting.Dictionary
    Public RDimInvalidLabels As Scripting.Dictionary
    'for labels definitions
 Private m_RMLabelServer As RobotLabelServer = Nothing
 Dim MembParams As Object = Nothing
 ''' <summary>
 ''' DefineCodeParams reads these design-code parameter objects. Each block there runs only when its
 ''' object is not Nothing, so only the codes whose objects are set receive defaults.
 ''' </summary>
 Dim paramLRFD As IRDimMembParamsLRFD = Nothing
 Dim paramEC3 As IRDimMembParamsEC3 = Nothing
Dim paramNS34 As IRDimMembParamsNS34 = Nothing
    Dim paramCM66 As IRDimMembParamsCM66 = Nothing
    ''' <summary>
    ''' These two are typed Object rather than as their interfaces. DefineCodeParams4BS converts
    ''' each one to its interface before writing to it, and that conversion throws if the object
    ''' does not implement the interface.
    ''' </summary>
    Dim paramBS59 As Object = Nothing
    Dim paramBS59_2000 As Object = Nothing
    Dim paramCB71 As IRDimMembParamsCB71 = Nothing
    ''' <summary>
    ''' Creates fresh empty dictionaries and replaces any earlier ones, so calling it a second time
    ''' discards whatever was stored before. CreateObject needs the Scripting runtime registered and
    ''' raises an error if the object cannot be created.
    ''' </summary>
    Public Sub RM_RDimLabelsInit()
        RDimExistingLabels = CreateObject("Scripting.Dictionary")
        RDimInvalidLabels = CreateObject("Scripting.Dictionary")
    End Sub
    ''' <summary>
    ''' Only stores the reference; nothing is validated, and passing Nothing simply clears the
    ''' stored server.
    ''' </summary>
    Public Sub RM_RDimSetLabelServer(RMLabelServer As RobotLabelServer)
        m_RMLabelServer = RMLabelServer
    End Sub
    ''' <summary>
    ''' Releases both dictionaries and the stored label server. Afterwards RM_RDimLabelsInit must
    ''' run again before the dictionaries can be used.
    ''' </summary>
    Public Sub RM_RDimLabelsEnd()
        RDimExistingLabels = Nothing
        RDimInvalidLabels = Nothing
        m_RMLabelServer = Nothing
    End Sub
    ''' <summary>
    ''' Returns the concrete default label for the StructuralType only. StructuralUsage and
    ''' AnalyzeAs are accepted but not consulted, so every column gets the same name and every other
    ''' type gets the concrete beam name. The Object result becomes an empty string when neither the
    ''' predefined lookup nor the fallback scan finds a name.
    ''' </summary>
    Public Function RM_RDimConcreteLabelsAdd(StructuralType As StructuralType, StructuralUsage As StructuralInstanceUsage, Optional AnalyzeAs As AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity) As String
        'returns an unique name of this label to be used
        Dim StrProposedDefault As String = RM_RDimConcreteLabelsGetDefaultName(StructuralType)
        ' The Object returned by the lookup is converted to String here under late binding.
        Return StrProposedDefault

    End Function
    ''' <summary>
    ''' Neither this function nor RM_BestLabelsGetDefaultName installs an error handler. A failure
    ''' in the label query therefore reaches the caller as an exception, unlike the steel, timber
    ''' and concrete lookups, which return an empty string instead.
    ''' </summary>
    Public Function RM_BestLabelsAdd() As String
        'returns an unique name of this label to be used
        Dim StrProposedDefault As String = RM_BestLabelsGetDefaultName()
        Return StrProposedDefault

    End Function
    ''' <summary>
    ''' Like the concrete variant, only StructuralType decides the result, and usage and AnalyzeAs
    ''' are ignored. A failed timber lookup yields an empty string because the wood lookup has no
    ''' fallback scan.
    ''' </summary>
    Public Function RM_RDimWoodLabelsAdd(StructuralType As StructuralType, StructuralUsage As StructuralInstanceUsage, Optional AnalyzeAs As AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity) As String
        'returns an unique name of this label to be used
        Dim StrProposedDefault As String = RM_RDimWoodLabelsGetDefaultName(StructuralType)
        Return StrProposedDefault

    End Function
    ''' <summary>
    ''' Returns the steel label name for a column, a beam or, for any other type, a brace. It first
    ''' asks m_LabServ for Robot's predefined steel label. If that gives an empty result, it scans
    ''' the available member-type names for one equal to the preferred name for that kind, and then
    ''' for the preferred simple bar name. It returns an empty string when nothing matches.
    ''' </summary>
    Public Function RM_RDimLabelsGetDefaultName(StructuralType As StructuralType) As Object
        Dim StrName As Object = ""
        ' Resume Next means a failing GetPredefinedName call leaves StrName empty, and that empty
        ' value is what triggers the fallback scan below. Errors inside the scan are also stepped
        ' over rather than raised.
        On Error Resume Next

        ' Anything that is neither Column nor Beam is treated as a brace, including NonStructural
        ' and any other StructuralType value.
        If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_STEEL_COLUMN)
        ElseIf StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_STEEL_BEAM)
        Else 'for braces
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_STEEL_BRACE)
        End If


        ' If an error was produced, use the previous name
        If StrName = "" Then
            ' Walk through the list of available names for members (rdbnocUnitInter2bNoLength) and 
            ' Get existing label name matching our existing names
            Dim RobotNames As RobotOM.RobotNamesArray
            ' Only member-type label names are scanned. If this call fails or returns Nothing, the
            ' scan is skipped and the empty name is returned.
            RobotNames = m_LabServ.GetAvailableNames(IRobotLabelType.I_LT_MEMBER_TYPE)
            If Not RobotNames Is Nothing Then
                Dim i As Integer
                ' Check the next available name
                Dim RobotName As String
                ' Indexes run from 1 to Count, so the names array is read as 1-based. This first
                ' pass returns as soon as a kind-specific match is found, which means the generic
                ' bar pass below runs only when no such match exists.
                For i = 1 To RobotNames.Count
                    RobotName = RobotNames.Get(i)
                    If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                        ' The candidate is trimmed and upper-cased before PREF_NameEqual compares
                        ' it with the preferred column name. The original, untrimmed RobotName is
                        ' what gets returned, so the result matches the spelling Robot holds.
                        If PREF_NameEqual(Trim(UCase(RobotName)), PREF_RDimColumnName()) Then
                            StrName = RobotName
                            Return StrName
                        End If
                    ElseIf StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                        If PREF_NameEqual(Trim(UCase(RobotName)), PREF_RDimBeamName()) Then
                            StrName = RobotName
                            Return StrName
                        End If
                    Else 'for braces
                        If PREF_NameEqual(Trim(UCase(RobotName)), PREF_RDimBraceName()) Then
                            StrName = RobotName
                            Return StrName
                        End If
                    End If
                Next i
                ' Then try general "Bar" name
                For i = 1 To RobotNames.Count
                    ' Second pass over the same names. It looks for the preferred simple bar name
                    ' regardless of member kind, so a column, beam or brace can all end up with
                    ' the same generic name.
                    RobotName = RobotNames.Get(i)
                    If PREF_NameEqual(Trim(UCase(RobotName)), PREF_RDimSimpleBarName()) Then
                        StrName = RobotName
                        ' Stops at the first generic match; with duplicates in the list, the
                        ' earliest index wins.
                        Exit For
                    End If
                Next i
            End If
        End If

        ' Empty when the predefined lookup failed, the name list was unavailable, and no preferred
        ' or generic name matched.
        Return StrName
    End Function
    ''' <summary>
    ''' Timber lookup only, with no scan of available names. Any error leaves StrName empty and that
    ''' empty value is returned.
    ''' </summary>
    Public Function RM_RDimWoodLabelsGetDefaultName(StructuralType As StructuralType) As Object
        On Error Resume Next
        Dim StrName As Object = ""

        ' Column and Beam get their own predefined timber labels; every other type, including
        ' NonStructural, gets the timber brace label.
        If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_TIMBER_COLUMN)
        ElseIf StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_TIMBER_BEAM)
        Else 'for braces
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_TIMBER_BRACE)
        End If

        Return StrName
    End Function
    ''' <summary>
    ''' Returns the concrete label name. Column gets the concrete column label and every other type
    ''' gets the concrete beam label, since there is no brace case. When the predefined lookup is
    ''' empty, it falls back to the first available member-type name matching the preferred concrete
    ''' name, and otherwise returns an empty string.
    ''' </summary>
    Public Function RM_RDimConcreteLabelsGetDefaultName(StructuralType As StructuralType) As Object
        On Error Resume Next
        Dim StrName As Object = ""

        ' Braces and NonStructural members take the beam branch here, so they resolve to the
        ' concrete beam name.
        If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_CONCRETE_COLUMN)
        Else
            StrName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_CONCRETE_BEAM)
        End If
        ' Unlike the steel lookup, this fallback has no second pass for a generic bar name. If no
        ' concrete-specific name matches, the result stays empty.
        If StrName = "" Then
            ' Walk through the list of available names for members (rdbnocUnitInter2bNoLength) and 
            ' Get existing label name matching our existing names
            Dim RobotNames As RobotOM.RobotNamesArray
            RobotNames = m_LabServ.GetAvailableNames(IRobotLabelType.I_LT_MEMBER_TYPE)
            If Not RobotNames Is Nothing Then
                ' Check the next available name
                Dim RobotName As String
                ' The scan keeps the first matching index; Exit For below stops it there.
                For i As Integer = 1 To RobotNames.Count
                    RobotName = RobotNames.Get(i)
                    If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                        If PREF_NameEqual(Trim(UCase(RobotName)), PREF_RDimConcreteColumnName()) Then
                            StrName = RobotName
                            Exit For
                        End If
                    Else
                        If PREF_NameEqual(Trim(UCase(RobotName)), PREF_RDimConcreteBeamName()) Then
                            StrName = RobotName
                            Exit For
                        End If
                    End If
                Next i
            End If
        End If
        ' RM_RDimLabelsGetRevitTypes calls this function twice per parse, so each parse queries
        ' m_LabServ for the concrete names afresh.
        Return StrName
    End Function
    ''' <summary>
    ''' Returns Robot's predefined best label name as Object. Any error from m_LabServ propagates to
    ''' the caller.
    ''' </summary>
    Public Function RM_BestLabelsGetDefaultName() As Object
        Dim StrName As Object = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.I_PL_BESTLABEL)
        Return StrName
    End Function

    ''' <summary>
    ''' Builds the RDim label name for a member. StructuralUsage is tested first. Only when the
    ''' usage is none of Column, Girder, HorizontalBracing, Joist, Purlin, VerticalBracing or
    ''' KBracing does StructuralType decide, and then only Beam and Brace produce a name. Examples:
    ''' Girder usage with Lateral gives RevitGirderLateral; Purlin usage with Gravity gives
    ''' RevitPurlin; Column usage with Hangerstrut gives RevitColHanger.
    ''' </summary>
    Public Function RM_RDimLabelsGetName(StructuralType As StructuralType, StructuralUsage As StructuralInstanceUsage, Optional AnalyzeAs As AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity) As String
        Dim StrName As String = ""
        ' Because usage is checked before type, a member whose type is Beam but whose usage is
        ' Column still gets a column label.
        If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column Then

            ' Column labels encode AnalyzeAs as separate names rather than through LateralStr. A
            ' lateral column is therefore RevitColLateral, not RevitColGravityLateral.
            If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                StrName = RDIMRevitColHanger
            ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                StrName = RDIMRevitColLateral
            ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                StrName = RDIMRevitColumn
            Else
                ' Gravity, which is also the optional parameter's default, and every unlisted
                ' AnalyzeAs value land here.
                StrName = RDIMRevitColGravity
            End If
        ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then

            ' LateralStr adds the Lateral suffix only when AnalyzeAs is Lateral. For example,
            ' Girder with Lateral gives RevitGirderLateral, and Girder with Gravity gives
            ' RevitGirder.
            StrName = RDIMRevitGirder & LateralStr(AnalyzeAs)
        ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then

            StrName = RDIMRevitHBracing & LateralStr(AnalyzeAs)
        ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
            StrName = RDIMRevitJoist & LateralStr(AnalyzeAs)
        ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
            StrName = RDIMRevitPurlin & LateralStr(AnalyzeAs)
        ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then

            ' Vertical and K bracing ignore AnalyzeAs entirely, so a lateral vertical brace is
            ' still RevitVBracing.
            StrName = RDIMRevitVBracing
        ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then

            StrName = RDIMRevitKBracing
        ElseIf StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then

            'if the usage is not defined, we will use it from the StructuralType 
            StrName = RDIMRevitBeam & LateralStr(AnalyzeAs)

        ElseIf StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then

            ' Reached only for Brace type with an unhandled usage, such as Other or Undefined.
            ' AnalyzeAs is not encoded here either.
            StrName = RDIMRevitBracing
        End If
        ' Empty when nothing matched. For example, a Column type with usage Other falls through
        ' every branch, because the type fallback covers only Beam and Brace.
        Return StrName
    End Function
    ''' <summary>
    ''' Reverses RM_RDimLabelsGetName. It outputs StructuralType, StructuralUsage and sometimes
    ''' AnalyzeAs through ByRef parameters. When nothing matches, type stays NonStructural and usage
    ''' stays Undefined. Branch order matters: the concrete defaults are tested first, then exact
    ''' column names, then prefix tests for the suffixable beam kinds, then exact bracing names. A
    ''' final pass marks beams whose label contains Lateral.
    ''' </summary>
    Public Sub RM_RDimLabelsGetRevitTypes(RDimLabelName As String, ByRef StructuralType As StructuralType, _
                        ByRef StructuralUsage As StructuralInstanceUsage, ByRef AnalyzeAs As AnalyzeAs)
        'gets the Revit types for given RDim label name
        'imports from Robot to Revit
        ' returns 0 when no type found

        StructuralType = Autodesk.Revit.DB.Structure.StructuralType.NonStructural
        ' AnalyzeAs is not reset here. It is set only for hanger, lateral, centre-line and gravity columns and
        ' for beams whose name contains Lateral, so for every other label the caller's incoming
        ' value is left unchanged.
        StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Undefined


        ' The concrete default names are fetched from m_LabServ at each call and compared
        ' case-insensitively under Option Compare Text. A label equal to the concrete column name
        ' becomes a Column with Column usage. Both lookups run when the first comparison fails,
        ' even for labels that will match a Revit constant below.
        If RDimLabelName = RM_RDimConcreteLabelsGetDefaultName(Autodesk.Revit.DB.Structure.StructuralType.Column) Then
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column
        ElseIf RDimLabelName = RM_RDimConcreteLabelsGetDefaultName(Autodesk.Revit.DB.Structure.StructuralType.Beam) Then
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Other

        ElseIf RDimLabelName = RDIMRevitColHanger Then

            ' The four column labels are compared exactly, ignoring case, and each one sets
            ' AnalyzeAs. Because the type is Column, the Lateral pass at the end does not touch
            ' these labels.
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column
            AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut
        ElseIf RDimLabelName = RDIMRevitColLateral Then

            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column
            AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral
        ElseIf RDimLabelName = RDIMRevitColumn Then

            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column
            AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine
        ElseIf RDimLabelName = RDIMRevitColGravity Then

            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column
            AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity
        ElseIf InStr(RDimLabelName, RDIMRevitGirder, CompareMethod.Text) = 1 Then

            ' The prefix test (InStr equal to 1) accepts both RevitGirder and RevitGirderLateral,
            ' and ignores case. The suffix is handled afterwards by the Lateral pass, because the
            ' type here is Beam.
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder
        ElseIf InStr(RDimLabelName, RDIMRevitHBracing, CompareMethod.Text) = 1 Then

            ' Horizontal bracing is read back as Brace type. For RevitHBracingLateral, the later
            ' Lateral pass therefore does not apply, and AnalyzeAs keeps whatever value the caller
            ' passed in.
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing
        ElseIf InStr(RDimLabelName, RDIMRevitJoist, CompareMethod.Text) = 1 Then

            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist
        ElseIf InStr(RDimLabelName, RDIMRevitPurlin, CompareMethod.Text) = 1 Then

            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin


        ElseIf RDimLabelName = RDIMRevitKBracing Then

            ' Exact match, because RM_RDimLabelsGetName never adds a suffix to K or vertical
            ' bracing. A name such as RevitKBracingLateral matches nothing and stays
            ' NonStructural.
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing

        ElseIf RDimLabelName = RDIMRevitVBracing Then

            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing
        ElseIf InStr(RDimLabelName, RDIMRevitBeam, CompareMethod.Text) = 1 Then

            ' Tested after Girder, Joist and Purlin, whose prefixes do not start with RevitBeam.
            ' RevitBeamLateral therefore lands here as Beam with Other usage and then becomes
            ' Lateral.
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Other
        ElseIf RDimLabelName = RDIMRevitBracing Then

            ' Exact match only. RevitBracing is not a prefix of RevitHBracing or RevitVBracing, so
            ' those are unaffected by this order.
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace
            StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Other
        End If
        ' Only Beam results are checked. Lateral may appear anywhere in the name, in any case. For
        ' example, RevitJoistLateral ends up as Beam, Joist and Lateral, while the concrete beam
        ' default name is also checked here.
        If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
            If InStr(RDimLabelName, RDIMLateral, CompareMethod.Text) <> 0 Then

                AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral
            End If
        End If
    End Sub
    ''' <summary>
    ''' Produces the Lateral suffix for RM_RDimLabelsGetName. The AnalyzeAs enum is widened to
    ''' Integer on the call and compared back against the enum value.
    ''' </summary>
    Private Function LateralStr(AnalyzeAs As Integer) As String
        Dim StrRes As String = ""

        If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
            StrRes = RDIMLateral
        End If

        Return StrRes
    End Function
    ''' <summary>
    ''' Tells whether LabelData's code parameters implement the BS59 interface. Any runtime error,
    ''' including LabelData being Nothing, jumps to L0 and yields False.
    ''' </summary>
    Private Function IsBS59(LabelData As IRDimMembDefData) As Boolean
        On Error GoTo L0


        Dim Res As Boolean = False
        ' Res is still False here, so a parameter object of another code returns False and a BS59
        ' object falls through to return True.
        If Not (TypeOf (LabelData.CodeParams) Is IRDimMembParamsBS59) Then Return Res
        Return True
        '  There was a user defined error

L0:
        Return False
    End Function
    ''' <summary>
    ''' Same check as IsBS59, against the BS59_2000 interface. A BS59 object gives False here
    ''' because the two interfaces are tested separately.
    ''' </summary>
    Private Function IsBS59_2000(LabelData As IRDimMembDefData) As Boolean
        On Error GoTo L0


        Dim Res As Boolean = False
        If Not (TypeOf (LabelData.CodeParams) Is IRDimMembParamsBS59_2000) Then Return Res
        Return True
        '  There was a user defined error

L0:
        Return False
    End Function
    ''' <summary>
    ''' Writes default buckling, lateral-buckling and load settings into each design-code parameter
    ''' object that is set, chosen by member kind. Across the codes the pattern is the same: purlin,
    ''' girder, joist, other beams and hanger columns get fixed-fixed buckling diagrams.
    ''' Horizontal-bracing beams, braces and lateral, centre-line and gravity columns get free-free
    ''' diagrams. A type other than Beam, Brace or Column receives only the common coefficients each
    ''' block sets first.
    ''' </summary>
    Private Sub DefineCodeParams(StructuralType As StructuralType, StructuralUsage As StructuralInstanceUsage, _
        Optional AnalyzeAs As AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity)
        ' LRFD block. The buckling length coefficients and the net-area factor are set to 1 for
        ' every member kind, before the kind-specific branches.
        If Not paramLRFD Is Nothing Then
            paramLRFD.BuckLenghtCoeffY = 1
            paramLRFD.BuckLenghtCoeffZ = 1
            paramLRFD.FactAnetto = 1
            ' Lateral buckling is switched on only for beams analysed as Lateral. The column
            ' branch below switches it on again for lateral columns, overriding the False set
            ' here.
            If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral And StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                paramLRFD.LatBuck = True
            Else
                paramLRFD.LatBuck = False
            End If
            paramLRFD.LatBuckCbCoeff = 1
            paramLRFD.LatBuckCoef_LowFlan = RobotOM.IRDimLatBuckCoefDiagramLRFD.I_LBCDL_ONE
            paramLRFD.LatBuckCoef_UppFlan = RobotOM.IRDimLatBuckCoefDiagramLRFD.I_LBCDL_ONE
            ' All beam usages set the Cb coefficient diagram to NONE. Only the buckling diagrams
            ' differ: horizontal bracing is free-free and every other beam usage is fixed-fixed.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then
                    ' A Beam-type member with HorizontalBracing usage is treated like a brace,
                    ' which is why it gets free-free diagrams.
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                Else
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                End If
            End If
            ' The three brace branches currently write identical values. A change meant for one
            ' bracing usage must go into its own branch to avoid affecting the others.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                Else 'HorizontalBracing,ERectionBracing
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                End If
            End If
            ' Columns branch on AnalyzeAs rather than usage. Hanger columns are fixed-fixed;
            ' lateral, centre-line and gravity columns, and any other AnalyzeAs value, are
            ' free-free.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FIXED_FIXED
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                    ' Sets LatBuck back to True for lateral columns. It must follow the common
                    ' LatBuck assignment above, which gave False for any non-beam.
                    paramLRFD.LatBuck = True
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                Else ' Gravity
                    paramLRFD.BucklingDiagramY = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.BucklingDiagramZ = RobotOM.IRDimBuckDiagramLRFD.I_BDL_FREE_FREE
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LBCCDL_NONE
                End If
            End If
        End If


        ' EC3 block. The buckling length coefficients and the tension net-to-gross area ratio are
        ' 1 for all member kinds.
        If Not paramEC3 Is Nothing Then
            paramEC3.BuckLengthCoeffY = 1
            paramEC3.BuckLengthCoeffZ = 1
            ' Both material coefficients are set to 1.1 whatever the member kind.
            paramEC3.MaterCoeffGamma0 = 1.1
            paramEC3.MaterCoeffGamma1 = 1.1
            paramEC3.TensAreaNetGros = 1
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    ' For beams, Lateral analysis selects lateral buckling type NONE, and every
                    ' other AnalyzeAs selects the tension-field-action type. The same rule repeats
                    ' in each beam usage branch.
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    Else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    End If
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_SELECTED_MEMBER
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    Else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    End If
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_SELECTED_MEMBER
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    Else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    End If

                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_SELECTED_MEMBER
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    Else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    End If
                    ' Horizontal-bracing beams use the OTHERS load level like braces, while the
                    ' other beam usages use SELECTED_MEMBER. Their loads are still typed as
                    ' constant with moment.
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                Else
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED

                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    Else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    End If
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_SELECTED_MEMBER
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT

                End If
            End If
            ' EC3 braces always use the tension-field-action buckling type and the OTHERS load
            ' level, whatever AnalyzeAs is.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                Else 'HorizontalBracing,ERectionBracing
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITH_MOMENT
                End If
            End If
            ' Columns differ from beams and braces by using constant-without-moment load types.
            ' Lateral and centre-line columns get lateral buckling type NONE, while hanger and
            ' gravity columns get tension-field-action.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FIXED_FIXED
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_NONE
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                Else ' Gravity
                    paramEC3.BucklingDiagramY = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.BucklingDiagramZ = RobotOM.IRDimBuckDiagramEC3.I_BDE_FREE_FREE
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBTE_TENSION_FIELD_ACTION_GIRDERS
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LBCDE_ONE
                    paramEC3.LoadLevel = RobotOM.IRDimLoadLevelEC3.I_LLE_OTHERS
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LTE_CONSTANT_WITHOUT_MOMENT
                End If
            End If
        End If

        ' NS34 block. LatBuck follows the same rule as LRFD: it is True for lateral beams and is
        ' set again below for lateral columns.
        If Not paramNS34 Is Nothing Then
            paramNS34.BuckLenghtCoeffY = 1
            paramNS34.BuckLenghtCoeffZ = 1
            If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral And StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                paramNS34.LatBuck = True
            Else
                paramNS34.LatBuck = False
            End If

            paramNS34.LatBuckCoef_LowFlan = IRDimLatBuckCoefDiagramNS34.I_LBCDN_ONE
            paramNS34.LatBuckCoef_UppFlan = IRDimLatBuckCoefDiagramNS34.I_LBCDN_ONE
            paramNS34.TensAreaNetGros = 1
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
                    ' Purlin, girder, joist and other beams all use the fixed-fixed roof-purlin
                    ' diagram with UNBRACED loads. Only horizontal-bracing beams switch to
                    ' free-free with the OTHERS load level.
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_SELECTED_MEMBER
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_SELECTED_MEMBER
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_SELECTED_MEMBER
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                Else
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_SELECTED_MEMBER
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                End If
            End If
            ' NS34 braces are free-free with the OTHERS load level and UNBRACED loads in all three
            ' branches.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                Else 'HorizontalBracing, ERectionBracing
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_UNBRACED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_UNBRACED
                End If
            End If
            ' All NS34 columns use RESTRAINED load types and the OTHERS load level. Only hanger
            ' columns take the fixed-fixed roof-purlin diagram.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FIXED_FIXED_ROOF_PURLIN
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                    ' Overrides the False set at the top of the block, which applied because a
                    ' column is not a Beam.
                    paramNS34.LatBuck = True
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                Else ' Gravity
                    paramNS34.BucklingDiagramY = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.BucklingDiagramZ = RobotOM.IRDimBuckDiagramNS34.I_BDN_FREE_FREE
                    paramNS34.LoadLevel = RobotOM.IRDimLoadLevelNS34.I_LLN_OTHERS
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LTN_RESTRAINED
                End If
            End If
        End If

        ' CM66 block. The buckling length coefficients, both flange lateral-buckling coefficients
        ' and the net-to-gross area ratio are set for every member kind before the branches.
        If Not paramCM66 Is Nothing Then
            paramCM66.BuckLenghtCoeffY = 1
            paramCM66.BuckLenghtCoeffZ = 1
            paramCM66.LatBuckCoef_LowFlan = RobotOM.IRDimLatBuckCoefDiagramCM66.I_LBCDC_ONE
            paramCM66.LatBuckCoef_UppFlan = RobotOM.IRDimLatBuckCoefDiagramCM66.I_LBCDC_ONE
            paramCM66.TensAreaNetGros = 1
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    ' Lateral beams get lateral buckling type NONE and all other beams get FULL.
                    ' Beams and braces share the
                    ' transversal-plus-centric-compression-without-moment load type.
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramCM66.LatBuckType = RobotOM.IRDimLaterBuckTypeCM66.I_LBTC_NONE
                    Else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    End If
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_SELECTED_MEMBER
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramCM66.LatBuckType = RobotOM.IRDimLaterBuckTypeCM66.I_LBTC_NONE
                    Else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    End If
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_SELECTED_MEMBER
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramCM66.LatBuckType = RobotOM.IRDimLaterBuckTypeCM66.I_LBTC_NONE
                    Else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    End If
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_SELECTED_MEMBER
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramCM66.LatBuckType = RobotOM.IRDimLaterBuckTypeCM66.I_LBTC_NONE
                    Else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    End If
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                Else
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                        paramCM66.LatBuckType = RobotOM.IRDimLaterBuckTypeCM66.I_LBTC_NONE
                    Else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    End If
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_SELECTED_MEMBER
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                End If
            End If
            ' CM66 braces always get FULL lateral buckling and the OTHERS load level.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                Else 'HorizontalBracing,ERectionBracing
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT
                End If
            End If
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                ' Columns use only-centric-compression load types. Hanger columns are FULL and
                ' lateral columns are NONE.
                If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FIXED_FIXED
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBTC_FULL
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.LatBuckType = RobotOM.IRDimLaterBuckTypeCM66.I_LBTC_NONE
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                    ' The centre-line and gravity branches do not assign LatBuckType, so the
                    ' parameter object keeps whatever value it already held for that property.
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                Else ' Gravity
                    paramCM66.BucklingDiagramY = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.BucklingDiagramZ = RobotOM.IRDimBuckDiagramCM66.I_BDC_FREE_FREE
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LLC_OTHERS
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LTC_ONLY_CENTRIC_COMPRESSION
                End If
            End If
        End If


        ' Each call fills whichever BS objects are set. When both are set, DefineCodeParams4BS
        ' runs twice and the second run writes the same values again.
        If Not paramBS59 Is Nothing Then
            DefineCodeParams4BS(StructuralType, StructuralUsage, AnalyzeAs)
        End If
        If Not paramBS59_2000 Is Nothing Then
            DefineCodeParams4BS(StructuralType, StructuralUsage, AnalyzeAs)
        End If
    End Sub
    ''' <summary>
    ''' Writes BS59 and BS59_2000 defaults, using the same fixed or free diagram pattern as the
    ''' other codes. Unlike EC3 and CM66, beam lateral buckling here depends on usage, not
    ''' AnalyzeAs: purlin, girder and joist get NONE, while horizontal bracing and other beams get
    ''' FULL.
    ''' </summary>
    Private Sub DefineCodeParams4BS(StructuralType As StructuralType, StructuralUsage As StructuralInstanceUsage _
                                    , Optional AnalyzeAs As AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity)
        If Not paramBS59 Is Nothing Then
            ' Converting the Object field to the interface raises an error when the stored object
            ' does not implement IRDimMembParamsBS59.
            Dim ParamsBS59 As IRDimMembParamsBS59 = paramBS59
            ParamsBS59.BuckLengthCoeffY = 1
            ParamsBS59.BuckLengthCoeffZ = 1
            ParamsBS59.LatBuckLengthCoef_LowFlan = RobotOM.IRDimLatBuckLengthCoefDiagramBS59.I_LBLCD59_ONE
            ParamsBS59.LatBuckLengthCoef_UppFlan = RobotOM.IRDimLatBuckLengthCoefDiagramBS59.I_LBLCD59_ONE
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                ' AnalyzeAs is not consulted for BS59 beams, so a lateral purlin and a gravity
                ' purlin receive identical settings.
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                Else
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                End If
            End If
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                Else 'HorizontalBracing,ERectionBracing
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                End If
            End If
            ' Column settings depend on AnalyzeAs. Hanger columns are fixed-fixed with FULL,
            ' lateral columns are free-free with NONE, and centre-line and gravity columns are
            ' free-free with FULL.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FIXED_FIXED
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_NONE
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                Else ' Gravity
                    ParamsBS59.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59.I_BDB_FREE_FREE
                    ParamsBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBTB_FULL
                End If
            End If
        End If

        ' The BS59_2000 settings mirror BS59 branch for branch, using that code's own
        ' enumerations. A change to one block usually needs the same change in the other.
        If Not paramBS59_2000 Is Nothing Then
            Dim ParamsBS59_2000 As RobotOM.IRDimMembParamsBS59_2000 = paramBS59_2000
            ParamsBS59_2000.BuckLengthCoeffY = 1
            ParamsBS59_2000.BuckLengthCoeffZ = 1
            ParamsBS59_2000.LatBuckLengthCoef_LowFlan = RobotOM.IRDimLatBuckLengthCoefDiagramBS59_2000.I_LBLCD59_2000_ONE
            ParamsBS59_2000.LatBuckLengthCoef_UppFlan = RobotOM.IRDimLatBuckLengthCoefDiagramBS59_2000.I_LBLCD59_2000_ONE
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_NONE
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                Else
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                End If
            End If
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
                If StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.VerticalBracing Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                ElseIf StructuralUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KBracing Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                Else 'HorizontalBracing,ERectionBracing
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                End If
            End If
            ' Same column rules as BS59. Only the lateral column turns lateral buckling off.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Hangerstrut Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FIXED_FIXED
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_NONE
                ElseIf AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs.CentreLine Then
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                Else ' Gravity
                    ParamsBS59_2000.BucklingDiagramY = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.BucklingDiagramZ = RobotOM.IRDimBuckDiagramBS59_2000.I_BDB59_2000_FREE_FREE
                    ParamsBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBTB59_2000_FULL
                End If
            End If
        End If

    End Sub
End Module
