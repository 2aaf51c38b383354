Option Compare Text

Imports Autodesk.Revit.DB
Imports RobotOM

''' <summary>
''' Sections of framing sent to analysis bars: SectionsAdd records each bar with the family
''' type it comes from, and SectionsDefine gives every recorded section an analysis label and the
''' bars that label. Both work on the SectionsCommon catalogue, so SectionsInit runs first.
''' </summary>
Module Sections

    ''' <summary>
    ''' Analysis section (label name, label type, category) to the family type chosen for it in
    ''' this update.
    ''' </summary>
    Public mSecRM2RS As New Dictionary(Of SecRMFullDesc, SecRSFullDesc)

    ''' <summary>
    ''' The family type chosen for each analysis section, found in the project or loaded for it.
    ''' </summary>
    Public mFamilySymbol2Representant As New Dictionary(Of SecRSFullDesc, ElementId)

    ''' <summary>
    ''' Records bar Number of element ElemId with the section of SecDesc. MaterName, when
    ''' MaterNameOK, is the analysis material the bar gets.
    ''' </summary>
    Public Sub SectionsAdd(ByVal Number As Integer, ByVal ElemId As ElementId, ByVal SecDesc As SecRSFullDesc,
                           ByVal MaterType As Integer, ByVal MaterName As String, ByVal MaterNameOK As Boolean)
        Dim Name As Object = Nothing, Dims As Object = Nothing, SDims As Object = Nothing
        Dim Dim1 As Object = 0, Dim2 As Object = 0, Dim3 As Object = 0
        ParseSectionName(SecDesc.FamilySymbolName, Name, Dims, SDims, Dim1, Dim2, Dim3)
        m_MaterType = MaterType
        m_MaterName = MaterName
        m_IsMaterSet = CType(MaterNameOK, String)
        Dim Index As Integer = FindSection(SecDesc, SecDesc.FamilySymbolName, Dim1, Dim2, Dim3)
        AddElem(Number, ElemId, Index)
    End Sub

    ''' <summary>
    ''' Creates a section label for every recorded section that has none yet, named after the family
    ''' type with a space before its first digit ("HEA200" gives "HEA 200") and filled from the
    ''' section databases when they know the name. Each recorded bar then gets its section label
    ''' and, when set, its material. A section whose label cannot be made is listed once in
    ''' vSecNotCreated with the first element using it.
    ''' </summary>
    Public Sub SectionsDefine(ByVal BarServ As RobotBarServer, ByVal LabServ As RobotLabelServer)
        For i As Integer = 0 To nSec - 1
            Dim LabelName As String = SectionLabelName(vSecName(i))
            If Not LabServ.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, LabelName) Then
                Try
                    Dim Label As RobotLabel = LabServ.Create(IRobotLabelType.I_LT_BAR_SECTION, LabelName)
                    Dim Data As RobotBarSectionData = Label.Data
                    Data.LoadFromDBase(LabelName)
                    If Trim(vSecMaterName(i)) <> "" Then Data.MaterialName = vSecMaterName(i)
                    LabServ.Store(Label)
                Catch ex As Exception
                End Try
            End If
            vSecCreated(i) = LabServ.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, LabelName)
        Next
        Dim Reported As New HashSet(Of Integer)
        For j As Integer = 0 To nSecElem - 1
            Dim iSec As Integer = vElemSec(j)
            If iSec < 0 Or iSec >= nSec OrElse BarServ.Exist(vElemNum(j)) = 0 Then Continue For
            Dim Bar As RobotBar = BarServ.Get(vElemNum(j))
            If vSecCreated(iSec) Then
                Bar.SetLabel(IRobotLabelType.I_LT_BAR_SECTION, SectionLabelName(vSecName(iSec)))
            ElseIf Reported.Add(iSec) Then
                nSecNotCreated += 1
                ReDim Preserve vSecNotCreated(nSecNotCreated - 1)
                ReDim Preserve vSecNotCreatedId(nSecNotCreated - 1)
                vSecNotCreated(nSecNotCreated - 1) = vSecName(iSec)
                vSecNotCreatedId(nSecNotCreated - 1) = vSecElemId(j)
            End If
            If vElemIsMatSet(j) AndAlso Trim(vElemMat(j)) <> "" Then Bar.SetLabel(IRobotLabelType.I_LT_MATERIAL, vElemMat(j))
        Next
    End Sub

    Private Function SectionLabelName(ByVal SecName As String) As String
        If InStr(SecName, " ") > 0 Then Return SecName
        Return InsertSpaceBeforeFirstDigit(SecName)
    End Function

    ''' <summary>
    ''' The section name without what the analysis adds to a label: a leading "[UNKNOWN] " and any
    ''' bracketed part with the rest after it, e.g. "HEA 200 [Rectangle1]" gives "HEA 200".
    ''' </summary>
    Public Function StripRMSectionLabelGeom(ByVal LabelName As String) As String
        Const UNKNOWN_PREFIX As String = "[UNKNOWN] "
        Dim Name As String = LabelName & ""
        If Name.StartsWith(UNKNOWN_PREFIX, StringComparison.Ordinal) Then Name = Name.Substring(UNKNOWN_PREFIX.Length)
        Return Trim(System.Text.RegularExpressions.Regex.Replace(Name, "(\[.*?\].*)", ""))
    End Function

    ''' <summary>
    ''' A concrete T section turned by about 180 degrees, whose flange is then at the bottom.
    ''' </summary>
    Public Function IsRMSectionInvertedT(ByVal LabelData As RobotBarSectionData) As Boolean
        If LabelData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T AndAlso LabelData.IsConcrete Then
            Dim Angle As Double = LabelData.GetValue(IRobotBarSectionDataValue.I_BSDV_GAMMA)
            Return Math.Abs(Angle - 180) < 10 OrElse Math.Abs(Angle + 180) < 10
        End If
        Return False
    End Function

    ''' <summary>
    ''' A steel user rectangle with no wall thickness, that is a solid one rather than one made of
    ''' plates.
    ''' </summary>
    Public Function IsRMSectionFilledRect(ByVal LabelData As RobotBarSectionData) As Boolean
        If LabelData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_RECT AndAlso Not LabelData.IsConcrete Then
            Dim NonStd As RobotBarSectionNonstdData = LabelData.GetNonstd(1)
            Return NonStd IsNot Nothing AndAlso NonStd.GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T) = 0
        End If
        Return False
    End Function

End Module
