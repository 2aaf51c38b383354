''' <summary>
''' Classifies a Revit framing element as a beam or column and records its cross-section shape and
''' main dimensions, using the REX element analysis for concrete, steel or wood. Each Analyze method
''' fetches the REX element through SafeGetElemConcrete, SafeGetElemSteel or SafeGetElemWood and
''' sets the beam or column flag. It then maps the section type to one shape flag and fills b, h, bf
''' and hf, which the read-only properties expose. A section type without its own case but with a
''' positive width becomes a rectangle marked as substitute. Nothing resets the flags or dimensions,
''' and a False result can still leave the beam or column flag set.
''' </summary>
Public Class clSectionProfileAnalyzer
  ''' <summary>
  ''' A single Analyze call sets at most one shape flag, but repeated calls on the same instance
  ''' accumulate flags.
  ''' </summary>
  Private mIsBeam As Boolean = False
  Private mIsColumn As Boolean = False
  Private mIsShapeRect As Boolean = False
  Private mIsShapeDRect As Boolean = False
  Private mIsShapeRound As Boolean = False
  Private mIsShapeL As Boolean = False
  Private mIsShapeI As Boolean = False
  Private mIsShapeT As Boolean = False
  Private mIsShapeC As Boolean = False
  Private mIsInvertedT As Boolean = False
  ''' <summary>
  ''' The dimensions are copied straight from the REX section, in its units. Their meaning depends
  ''' on the shape chosen in the Analyze cases, and any the case does not set stay 0.
  ''' </summary>
  Private h As Double = 0.0#
  Private b As Double = 0.0#
  Private bf As Double = 0.0#
  Private hf As Double = 0.0#
  ''' <summary>
  ''' Set when a Case Else branch approximated the section as a rectangle. It is exposed as
  ''' isSubstitute.
  ''' </summary>
  Private mIsMapped As Boolean = False

  ''' <summary>
  ''' On Error Resume Next turns any failure in creating the analyser or reading the element into a
  ''' Nothing result. The Analyze methods treat that result as not recognized.
  ''' </summary>
  Private Function SafeGetElemConcrete(ByVal element As Autodesk.Revit.DB.Element) As Common.Revit.Geometry.REXElement
    SafeGetElemConcrete = Nothing
    On Error Resume Next
    Dim analyze As New Common.Revit.Geometry.REXAnalyseElement(TheRevitCommandData)
    SafeGetElemConcrete = analyze.GetElemConcrete(element)
  End Function

  Private Function SafeGetElemSteel(ByVal element As Autodesk.Revit.DB.Element) As Common.Revit.Geometry.REXElement
    SafeGetElemSteel = Nothing
    On Error Resume Next
    Dim analyze As New Common.Revit.Geometry.REXAnalyseElement(TheRevitCommandData)
    SafeGetElemSteel = analyze.GetElemSteel(element)
  End Function

  Private Function SafeGetElemWood(ByVal element As Autodesk.Revit.DB.Element) As Common.Revit.Geometry.REXElement
    SafeGetElemWood = Nothing
    On Error Resume Next
    Dim analyze As New Common.Revit.Geometry.REXAnalyseElement(TheRevitCommandData)
    SafeGetElemWood = analyze.GetElemWood(element)
  End Function

  ''' <summary>
  ''' Returns True only when the concrete element is a beam or column and its section maps to a
  ''' known shape or has a positive width. sectionBase must be a REXSectionParams for the casts
  ''' below, which lie outside the error trap.
  ''' </summary>
  Public Function AnalyzeConcrete(ByVal element As Autodesk.Revit.DB.Element) As Boolean
    AnalyzeConcrete = True
    Dim elemREX As Common.Revit.Geometry.REXElement = SafeGetElemConcrete(element)
    If elemREX IsNot Nothing Then
      ' Beam and column are the only element types accepted. Any other type returns False before
      ' the section is read.
      Select Case elemREX.typeElement
        Case Common.Revit.Geometry.REXElementType.eBeam
          mIsBeam = True
        Case Common.Revit.Geometry.REXElementType.eColumn
          mIsColumn = True
        Case Else
          AnalyzeConcrete = False
      End Select
    Else
      AnalyzeConcrete = False
    End If
    ' The shape step runs only after an element was recognized, so elemREX is not Nothing here.
    If AnalyzeConcrete Then
      Select Case CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).type
        Case Common.Geometry.REXSectionType.eRectangle
          mIsShapeRect = True
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
        Case Common.Geometry.REXSectionType.eRound
          mIsShapeRound = True
          ' Round sections store the diameter in b and leave h at 0.
          b = 2.0# * CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.rad
        Case Common.Geometry.REXSectionType.eAngleL
          mIsShapeL = True
          ' For L shapes, b takes tw, while bf and hf take the larger value of each flange pair.
          ' For example, bf 0.1 and bf2 0.15 give bf 0.15.
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tw
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
          bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf
          If bf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2 Then
            bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2
          End If
          hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf
          If hf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2 Then
            hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2
          End If
        Case Common.Geometry.REXSectionType.eDoubleT
          mIsShapeI = True
          bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tw
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf
          If b < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2 Then
            b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2
          End If
          hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf
          If hf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2 Then
            hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2
          End If
        Case Common.Geometry.REXSectionType.eTee, Common.Geometry.REXSectionType.eTap
          ' A turned section sets isShapeT; any other sets isInvertedT.
          If CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).turned Then
            mIsShapeT = True
          Else
            mIsInvertedT = True
          End If
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tw
          ' eTap counts tw twice, so tw 0.1 gives b 0.2, while eTee keeps b equal to tw.
          If CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).type = Common.Geometry.REXSectionType.eTap Then b += CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tw
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
          bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf
          If bf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2 Then
            bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2
          End If
          hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf
          If hf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2 Then
            hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2
          End If
        Case Else
          ' Any other section type is kept only if it has a positive b, and it becomes a
          ' substitute rectangle. A zero h falls back to b, so b 0.3 with h 0 gives a 0.3 by 0.3
          ' square.
          If CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b > 0.0# Then
            mIsShapeRect = True
            mIsMapped = True
            b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b
            h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
            If h = 0.0# Then h = b
          Else
            AnalyzeConcrete = False
          End If
      End Select
    End If
  End Function

  ''' <summary>
  ''' Follows the same flow as AnalyzeConcrete, but for steel, with an eDoubleC case in place of the
  ''' L and T cases.
  ''' </summary>
  Public Function AnalyzeSteel(ByVal element As Autodesk.Revit.DB.Element) As Boolean
    AnalyzeSteel = True
    Dim elemREX As Common.Revit.Geometry.REXElement = SafeGetElemSteel(element)
    If elemREX IsNot Nothing Then
      Select Case elemREX.typeElement
        Case Common.Revit.Geometry.REXElementType.eBeam
          mIsBeam = True
        Case Common.Revit.Geometry.REXElementType.eColumn
          mIsColumn = True
        Case Else
          AnalyzeSteel = False
      End Select
    Else
      AnalyzeSteel = False
    End If
    If AnalyzeSteel Then
      Select Case CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).type
        Case Common.Geometry.REXSectionType.eRectangle
          mIsShapeRect = True
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
        Case Common.Geometry.REXSectionType.eRound
          mIsShapeRound = True
          b = 2.0# * CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.rad
        Case Common.Geometry.REXSectionType.eDoubleT
          mIsShapeI = True
          bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tw
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf
          If b < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2 Then
            b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2
          End If
          hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf
          If hf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2 Then
            hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2
          End If
        ' C shapes use the I-shape mapping: bf takes tw, b takes the wider flange and hf takes the
        ' thicker flange.
        Case Common.Geometry.REXSectionType.eDoubleC
          mIsShapeC = True
          bf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tw
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf
          If b < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2 Then
            b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.bf2
          End If
          hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf
          If hf < CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2 Then
            hf = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.tf2
          End If
        Case Else
          If CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b > 0.0# Then
            mIsShapeRect = True
            mIsMapped = True
            b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b
            h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
            If h = 0.0# Then h = b
          Else
            AnalyzeSteel = False
          End If
      End Select
    End If
  End Function

  ''' <summary>
  ''' Wood distinguishes only rectangle and round sections. Any other section needs a positive b to
  ''' pass as a substitute rectangle.
  ''' </summary>
  Public Function AnalyzeWood(ByVal element As Autodesk.Revit.DB.Element) As Boolean
    AnalyzeWood = True
    Dim elemREX As Common.Revit.Geometry.REXElement = SafeGetElemWood(element)
    If elemREX IsNot Nothing Then
      Select Case elemREX.typeElement
        Case Common.Revit.Geometry.REXElementType.eBeam
          mIsBeam = True
        Case Common.Revit.Geometry.REXElementType.eColumn
          mIsColumn = True
        Case Else
          AnalyzeWood = False
      End Select
    Else
      AnalyzeWood = False
    End If
    If AnalyzeWood Then
      Select Case CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).type
        Case Common.Geometry.REXSectionType.eRectangle
          mIsShapeRect = True
          b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b
          h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
        Case Common.Geometry.REXSectionType.eRound
          mIsShapeRound = True
          b = 2.0# * CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.rad
        Case Else
          If CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b > 0.0# Then
            mIsShapeRect = True
            mIsMapped = True
            b = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.b
            h = CType(elemREX.sectionBase, Common.Geometry.REXSectionParams).Dimens.h
            If h = 0.0# Then h = b
          Else
            AnalyzeWood = False
          End If
      End Select
    End If
  End Function

  Public ReadOnly Property isBeam() As Boolean
    Get
      isBeam = mIsBeam
    End Get
  End Property

  Public ReadOnly Property isColumn() As Boolean
    Get
      isColumn = mIsColumn
    End Get
  End Property

  Public ReadOnly Property isShapeRect() As Boolean
    Get
      isShapeRect = mIsShapeRect
    End Get
  End Property

  Public ReadOnly Property isShapeDRect() As Boolean
    Get
      isShapeDRect = mIsShapeDRect
    End Get
  End Property

  Public ReadOnly Property isShapeRound() As Boolean
    Get
      isShapeRound = mIsShapeRound
    End Get
  End Property

  Public ReadOnly Property isShapeL() As Boolean
    Get
      isShapeL = mIsShapeL
    End Get
  End Property

  Public ReadOnly Property isShapeI() As Boolean
    Get
      isShapeI = mIsShapeI
    End Get
  End Property

  Public ReadOnly Property isShapeC() As Boolean
    Get
      isShapeC = mIsShapeC
    End Get
  End Property

  Public ReadOnly Property isShapeT() As Boolean
    Get
      isShapeT = mIsShapeT
    End Get
  End Property

  Public ReadOnly Property isInvertedT() As Boolean
    Get
      isInvertedT = mIsInvertedT
    End Get
  End Property

  ''' <summary>
  ''' True when the dimensions come from the Case Else approximation rather than from a recognized
  ''' shape.
  ''' </summary>
  Public ReadOnly Property isSubstitute() As Boolean
    Get
      isSubstitute = mIsMapped
    End Get
  End Property

  Public ReadOnly Property DimB() As Double
    Get
      DimB = b
    End Get
  End Property

  ''' <summary>
  ''' Section height, which stays 0 for round sections.
  ''' </summary>
  Public ReadOnly Property DimH() As Double
    Get
      DimH = h
    End Get
  End Property

  Public ReadOnly Property DimBf() As Double
    Get
      DimBf = bf
    End Get
  End Property

  ''' <summary>
  ''' The thicker of tf and tf2 for L, I, C and T shapes.
  ''' </summary>
  Public ReadOnly Property DimHf() As Double
    Get
      DimHf = hf
    End Get
  End Property

  Private Function RecognizeShape(ByVal curves As Autodesk.Revit.DB.CurveArray)
    RecognizeShape = False

  End Function

End Class
