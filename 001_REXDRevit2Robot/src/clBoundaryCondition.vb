' Holds one structural boundary condition read from a Revit BoundaryConditions element, together
' with its Robot user number and unique id, and turns it into a Robot label name. Init reads
' several things from the element's built-in parameters: the kind (point, curve or surface), the
' preset, six fix/free direction states and the spring values. It also converts the position
' through clTransform. GetLabelName builds its label from those fields through the Is* tests and
' the name helpers, so Init or the element constructor must run first. SameAs compares two
' instances field by field, and the SetStateParameter and synchronization methods write integer
' states back to the element found through RevitElemId.
Option Compare Text

Imports DRevit
Imports DRevit.RME
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Public Class clBoundaryCondition
#Region "Class Members Definitions"
	''' <summary>
	''' Id of the source element; SetStateParameter finds the element again through it, and Clear
	''' resets it to an id of 0.
	''' </summary>
	Public RevitElemId As ElementId
	Public RobotUserNumber As Long
	Public RobotUniqueId As Long

	''' <summary>
	''' Text of the RMNode_Labels parameter; Clear does not reset it, so it keeps its previous value
	''' unless Init finds that parameter.
	''' </summary>
	Public Name As String

	''' <summary>
	''' Position after conversion by clTransform; it is filled only for elements without curve loops
	''' and otherwise stays at 0.
	''' </summary>
	Public X As Double
	Public Y As Double
	Public Z As Double

	''' <summary>
	''' Values for Type as read from BOUNDARY_CONDITIONS_TYPE; GetLabelName branches on them, and
	''' Init forces the rotations free for BCSurface.
	''' </summary>
	Public Const BCPoint As Integer = 0
	Public Const BCCurve As Integer = 1
	Public Const BCSurface As Integer = 2

	Public Type As Integer

	' 0 = Fixed
	' 1 = Pinned
	' 2 = Roller
	' 3 = UserDefined
	Public State As Integer
	' 0 = fix
	' 1 = free
	Public UXState As Integer
	Public UYState As Integer
	Public UZState As Integer
	Public RXState As Integer
	Public RYState As Integer
	Public RZState As Integer

	''' <summary>
	''' Spring values for the three translations and three rotations; Init fills them in area,
	''' linear, then point order, so the last parameter found wins.
	''' </summary>
	Public UX As Double
	Public UY As Double
	Public UZ As Double
	Public RX As Double
	Public RY As Double
	Public RZ As Double
#End Region '#Region "Class Members Definitions"

#Region "Constructor/Init/Clear Definitions"
	Public Sub New()
		Me.Clear()
	End Sub

	''' <summary>
	''' Only a BoundaryConditions element is read; any other element leaves the instance cleared,
	''' with zero ids.
	''' </summary>
	Public Sub New(ByVal Elem As Element, ByVal RM_UserNumber As Long, ByVal RM_UniqueId As Long)
		Me.Clear()
		If (TypeOf Elem Is Autodesk.Revit.DB.Structure.BoundaryConditions) Then
			Me.Init(CType(Elem, Autodesk.Revit.DB.Structure.BoundaryConditions), RM_UserNumber, RM_UniqueId)
		End If
	End Sub

	''' <summary>
	''' Resets the ids and every numeric field to zero; both constructors call it before anything
	''' else.
	''' </summary>
	Public Sub Clear()
		RevitElemId = New ElementId(0)
		RobotUserNumber = 0
		RobotUniqueId = 0

		X = 0
		Y = 0
		Z = 0

		Type = 0

		State = 0
		UXState = 0
		UYState = 0
		UZState = 0
		RXState = 0
		RYState = 0
		RZState = 0

		UX = 0
		UY = 0
		UZ = 0
		RX = 0
		RY = 0
		RZ = 0
	End Sub

	''' <summary>
	''' Fills the fields from the element; the Robot ids are stored and also decide when the
	''' position is read.
	''' </summary>
	Public Sub Init(ByVal Elem As Autodesk.Revit.DB.Structure.BoundaryConditions, ByVal RM_UserNumber As Long, ByVal RM_UniqueId As Long)
		RevitElemId = New ElementId((CType(Elem, Element).Id.Value))
		RobotUserNumber = RM_UserNumber
		RobotUniqueId = RM_UniqueId

		Dim par As Parameter = TheRevitParameters.GetParameterByDefinitionName(Elem, "RMNode_Labels")
		If Not (par Is Nothing) Then
			Name = par.AsString
		End If

		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_CONDITIONS_TYPE)
		If Not (par Is Nothing) Then
			Type = par.AsInteger
		End If

		Dim loops As List(Of CurveLoop) = Nothing
		Call RevitUtlCommon.SafeGetLoops4BoundaryCondition(Elem, loops)


		' With both Robot ids zero, the position is read only for point conditions (Type 0); with
		' any non-zero id it is read for every type. In both cases it is read only when the
		' element has no curve loops.
		If ((RM_UserNumber = 0) And (RM_UniqueId = 0)) Then
			If Type = 0 Then
				If (loops.Count = 0) Then
					Try
						' Any exception from reading Elem.Point or from the transform is ignored,
						' and Init carries on.
						DRevit2Robot.clTransform.Instance.PointRST2RSA(Elem.Point.X, Elem.Point.Y, Elem.Point.Z, X, Y, Z)
					Catch f As Exception
					End Try
				End If
			End If
		Else
			If (loops.Count = 0) Then
				Try
					DRevit2Robot.clTransform.Instance.PointRST2RSA(Elem.Point.X, Elem.Point.Y, Elem.Point.Z, X, Y, Z)
				Catch f As Exception

				End Try
			End If
		End If

		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_PARAM_PRESET)
		If Not (par Is Nothing) Then
			State = par.AsInteger
		End If

		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_DIRECTION_X)
		If Not (par Is Nothing) Then
			UXState = par.AsInteger
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_DIRECTION_Y)
		If Not (par Is Nothing) Then
			UYState = par.AsInteger
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_DIRECTION_Z)
		If Not (par Is Nothing) Then
			UZState = par.AsInteger
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_DIRECTION_ROT_X)
		If Not (par Is Nothing) Then
			RXState = par.AsInteger
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Y)
		If Not (par Is Nothing) Then
			RYState = par.AsInteger
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Z)
		If Not (par Is Nothing) Then
			RZState = par.AsInteger
		End If

		' Reset before the springs are read, so a missing parameter leaves 0 rather than an
		' earlier value.
		UX = 0.0
		UY = 0.0
		UZ = 0.0
		RX = 0.0
		RY = 0.0
		RZ = 0.0

		' area springs
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_X)
		If Not (par Is Nothing) Then
			' 0.09290304 equals 0.3048 squared; a stored value of 1.0 becomes UX ≈ 10.764.
			UX = par.AsDouble / 0.09290304
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Y)
		If Not (par Is Nothing) Then
			UY = par.AsDouble / 0.09290304
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Z)
		If Not (par Is Nothing) Then
			UZ = par.AsDouble / 0.09290304
		End If

		' linear springs
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_X)
		If Not (par Is Nothing) Then
			' Linear springs overwrite the area values read above; a stored 1.0 becomes UX ≈
			' 3.281.
			UX = par.AsDouble / 0.3048
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Y)
		If Not (par Is Nothing) Then
			UY = par.AsDouble / 0.3048
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Z)
		If Not (par Is Nothing) Then
			UZ = par.AsDouble / 0.3048
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_ROT_X)
		If Not (par Is Nothing) Then
			' Multiplies by 0.3048 and by 180/π, the radian-to-degree factor, so 1.0 becomes RX ≈
			' 17.464; only the X rotation has a linear spring here.
			RX = par.AsDouble * 0.3048 * 180 / 3.141592653589793
		End If

		' point springs
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_RESTRAINT_X)
		If Not (par Is Nothing) Then
			' Point springs are read last, so they win over the area and linear values, and they
			' are taken unscaled.
			UX = par.AsDouble
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_RESTRAINT_Y)
		If Not (par Is Nothing) Then
			UY = par.AsDouble
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_RESTRAINT_Z)
		If Not (par Is Nothing) Then
			UZ = par.AsDouble
		End If

		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_X)
		If Not (par Is Nothing) Then
			' Multiplies by 0.3048 twice and then by 180/π, so a stored 1.0 becomes RX ≈ 5.323.
			RX = par.AsDouble * 0.3048 * 0.3048 * 180 / 3.141592653589793
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Y)
		If Not (par Is Nothing) Then
			RY = par.AsDouble * 0.3048 * 0.3048 * 180 / 3.141592653589793
		End If
		par = TheRevitParameters.GetParameterByEnum(Elem, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Z)
		If Not (par Is Nothing) Then
			RZ = par.AsDouble * 0.3048 * 0.3048 * 180 / 3.141592653589793
		End If

		' For surface conditions the rotational states become 1 (free) whatever the parameters
		' held; the surface tests and the surface label look only at the translations.
		If (Type = 2) Then
			RXState = 1
			RYState = 1
			RZState = 1
		End If

	End Sub
#End Region '#Region "Constructor/Init/Clear Definitions"

#Region "Public Tests"
	''' <summary>
	''' True when the kind, the preset, all six states and all six spring values match; ids, Name
	''' and X, Y, Z are not compared. Doubles are compared with =, so values that differ only by
	''' rounding count as different.
	''' </summary>
	Function SameAs(ByVal other As clBoundaryCondition) As Boolean
		SameAs = False

		If (Type = other.Type And _
				State = other.State And _
				UXState = other.UXState And _
				UYState = other.UYState And _
				UZState = other.UZState And _
				RXState = other.RXState And _
				RYState = other.RYState And _
				RZState = other.RZState And _
				UX = other.UX And _
				UY = other.UY And _
				UZ = other.UZ And _
				RX = other.RX And _
				RY = other.RY And _
				RZ = other.RZ) Then
			SameAs = True
		End If
	End Function
#End Region '#Region "Public Tests"

#Region "Private Functions"
	''' <summary>
	''' Writes the integer into the parameter when one was found; a Nothing parameter is skipped.
	''' </summary>
	Private Sub SetStateParameter(ByVal par As Parameter, ByVal RMPar As Integer)
		If Not (par Is Nothing) Then
			Dim value As Integer = RMPar
			par.Set(value)
		End If
	End Sub

	''' <summary>
	''' Fetches the element again by RevitElemId and writes RMPar into its built-in parameter; On
	''' Error Resume Next lets any failure pass without notice.
	''' </summary>
	Public Sub SetStateParameter(ByVal parEnum As BuiltInParameter, ByVal RMPar As Integer)
		On Error Resume Next
		Dim elem As Element = RevitUtl.SafeGetElementById(RevitElemId)
		If Not (elem Is Nothing) Then
			Dim par As Parameter = TheRevitParameters.GetParameterByEnum(elem, parEnum)
			SetStateParameter(par, RMPar)
		End If
	End Sub

	''' <summary>
	''' True when exactly one of the two values is zero, because And binds tighter than Or. For
	''' example, RMpar 0 and MyPar 1 give True, while 2 and 1 give False because both are non-zero.
	''' </summary>
	Function Need2SynchronizeOneParameter(ByVal RMpar As Integer, ByVal MyPar As Integer, ByVal parEnum As BuiltInParameter) As Boolean
		Need2SynchronizeOneParameter = False
		If ((RMpar = 0) And (MyPar <> 0) Or (RMpar <> 0) And (MyPar = 0)) Then
			Need2SynchronizeOneParameter = True
		End If
	End Function

	''' <summary>
	''' Uses the same test as Need2SynchronizeOneParameter; when it holds, RMpar is written to the
	''' element's parameter.
	''' </summary>
	Sub SynchronizeOneParameter(ByVal RMpar As Integer, ByVal MyPar As Integer, ByVal parEnum As BuiltInParameter)
		If ((RMpar = 0) And (MyPar <> 0) Or (RMpar <> 0) And (MyPar = 0)) Then
			SetStateParameter(parEnum, RMpar)
		End If
	End Sub
#End Region '#Region "Private Functions"

#Region "Public Functions"

#Region "Name Functions"
	''' <summary>
	''' Maps State 0, 1 and 2 to a preset word; any other state gives an empty string.
	''' </summary>
	Private Function GetBoundaryConditionNameFromType() As String
		GetBoundaryConditionNameFromType = ""

		If (State = 0) Then
			GetBoundaryConditionNameFromType = "Fixed"
		ElseIf (State = 1) Then
			GetBoundaryConditionNameFromType = "Pinned"
		ElseIf (State = 2) Then
			GetBoundaryConditionNameFromType = "Roller"
		End If
	End Function

	''' <summary>
	''' Curve conditions have no Roller word, so State 2 gives an empty string.
	''' </summary>
	Private Function GetLinBoundaryConditionNameFromType() As String
		GetLinBoundaryConditionNameFromType = ""

		If (State = 0) Then
			GetLinBoundaryConditionNameFromType = "Fixed"
		ElseIf (State = 1) Then
			GetLinBoundaryConditionNameFromType = "Pinned"
		End If
	End Function

	''' <summary>
	''' Only Pinned has a surface word; every other state gives an empty string.
	''' </summary>
	Private Function GetSurBoundaryConditionNameFromType() As String
		GetSurBoundaryConditionNameFromType = ""

		If (State = 1) Then
			GetSurBoundaryConditionNameFromType = "Pinned"
		End If
	End Function
#End Region '#Region "Name Functions"

#Region "Bool Functions"
	''' <summary>
	''' Free means every checked direction state is 1; the point test checks all six directions, the
	''' Lin test four and the Sur test three.
	''' </summary>
	Public Function IsFreeBoundaryCondition() As Boolean
		IsFreeBoundaryCondition = False

		If (UXState = 1 And _
				UYState = 1 And _
				UZState = 1 And _
				RXState = 1 And _
				RYState = 1 And _
				RZState = 1) Then
			IsFreeBoundaryCondition = True
		End If
	End Function
	Public Function IsFreeLinBoundaryCondition() As Boolean
		IsFreeLinBoundaryCondition = False


		If (UXState = 1 And _
				UYState = 1 And _
				UZState = 1 And _
				RXState = 1) Then
			IsFreeLinBoundaryCondition = True
		End If
	End Function
	Public Function IsFreeSurBoundaryCondition() As Boolean
		IsFreeSurBoundaryCondition = False


		If (UXState = 1 And _
				UYState = 1 And _
				UZState = 1) Then
			IsFreeSurBoundaryCondition = True
		End If
	End Function

	''' <summary>
	''' Roller means UZ is fixed and the other five directions are free.
	''' </summary>
	Public Function IsRollerBoundaryCondition() As Boolean
		IsRollerBoundaryCondition = False

		If (UXState = 1 And _
				UYState = 1 And _
				UZState = 0 And _
				RXState = 1 And _
				RYState = 1 And _
				RZState = 1) Then
			IsRollerBoundaryCondition = True
		End If
	End Function
	''' <summary>
	''' Pinned means the translations are fixed and the rotations free; the Lin variant checks only
	''' RX among the rotations, and the Sur variant checks none.
	''' </summary>
	Public Function IsPinnedBoundaryCondition() As Boolean
		IsPinnedBoundaryCondition = False

		If (UXState = 0 And _
				UYState = 0 And _
				UZState = 0 And _
				RXState = 1 And _
				RYState = 1 And _
				RZState = 1) Then
			IsPinnedBoundaryCondition = True
		End If
	End Function
	Public Function IsPinnedLinBoundaryCondition() As Boolean
		IsPinnedLinBoundaryCondition = False

		If (UXState = 0 And _
				UYState = 0 And _
				UZState = 0 And _
				RXState = 1) Then
			IsPinnedLinBoundaryCondition = True
		End If
	End Function
	Public Function IsPinnedSurBoundaryCondition() As Boolean
		IsPinnedSurBoundaryCondition = False

		If (UXState = 0 And _
				UYState = 0 And _
				UZState = 0) Then
			IsPinnedSurBoundaryCondition = True
		End If
	End Function

	''' <summary>
	''' Fixed means all six direction states are 0.
	''' </summary>
	Public Function IsFixedBoundaryCondition() As Boolean
		IsFixedBoundaryCondition = False

		If (UXState = 0 And _
				UYState = 0 And _
				UZState = 0 And _
				RXState = 0 And _
				RYState = 0 And _
				RZState = 0) Then
			IsFixedBoundaryCondition = True
		End If
	End Function
	Public Function IsFixedLinBoundaryCondition() As Boolean
		IsFixedLinBoundaryCondition = False

		If (UXState = 0 And _
				UYState = 0 And _
				UZState = 0 And _
				RXState = 0) Then
			IsFixedLinBoundaryCondition = True
		End If
	End Function
	Public Function IsFixedSurBoundaryCondition() As Boolean
		IsFixedSurBoundaryCondition = False
	End Function

	''' <summary>
	''' User defined is read from State 3 for all three kinds.
	''' </summary>
	Public Function IsUserDefinedBoundaryCondition() As Boolean
		IsUserDefinedBoundaryCondition = False

		If (State = 3) Then
			IsUserDefinedBoundaryCondition = True
		End If
	End Function
	Public Function IsUserDefinedLinBoundaryCondition() As Boolean
		IsUserDefinedLinBoundaryCondition = IsUserDefinedBoundaryCondition()
	End Function
	Public Function IsUserDefinedSurBoundaryCondition() As Boolean
		IsUserDefinedSurBoundaryCondition = IsUserDefinedBoundaryCondition()
	End Function
#End Region '#Region "Bool Functions"

	''' <summary>
	''' Appends one letter per direction: x when the state is 0 (fixed), f when it is free with a
	''' zero spring value, and e when it is free with a non-zero spring value.
	''' </summary>
	Private Sub AddBoundaryConditionToName(ByRef LabelName As String, ByVal state As Integer, ByVal val As Double)
		On Error Resume Next

		If (state <> 0) Then
			If (val <> 0.0) Then
				LabelName += "e"
			Else
				LabelName += "f"
			End If
		Else
			LabelName += "x"
		End If
	End Sub

	''' <summary>
	''' Returns an empty string for a free condition and for a Type other than 0, 1 or 2.
	''' </summary>
	Public Function GetLabelName() As String
		On Error Resume Next

		GetLabelName = ""

		If (Type = BCSurface) Then
			If (Not (IsFreeSurBoundaryCondition())) Then
				If (GetLabelName = "") Then
					GetLabelName = "Revit BCSur "

					If (IsUserDefinedSurBoundaryCondition()) Then
						'In case the type of the boundary condition is modified
					End If

					' A preset with no surface word still yields the bare prefix; for example,
					' State 0 gives "Revit BCSur ".
					If (Not (IsUserDefinedSurBoundaryCondition())) Then
						GetLabelName += GetSurBoundaryConditionNameFromType()

					Else
						If (IsPinnedSurBoundaryCondition()) Then
							GetLabelName += "Pinned"
						Else
							AddBoundaryConditionToName(GetLabelName, UXState, UX)
							AddBoundaryConditionToName(GetLabelName, UYState, UY)
							AddBoundaryConditionToName(GetLabelName, UZState, UZ)
						End If
					End If
				End If
			End If
		ElseIf (Type = BCCurve) Then
			If (Not (IsFreeLinBoundaryCondition())) Then
				If (GetLabelName = "") Then
					GetLabelName = "Revit BCLin "

					If (IsUserDefinedLinBoundaryCondition()) Then
						'In case the type of the boundary condition is modified
					End If

					' Curve labels test Pinned before Fixed and otherwise code four directions,
					' ending with RX.
					If (Not (IsUserDefinedLinBoundaryCondition())) Then
						GetLabelName += GetLinBoundaryConditionNameFromType()
					Else
						If (IsPinnedLinBoundaryCondition()) Then
							GetLabelName += "Pinned"
						Else
							If (IsFixedLinBoundaryCondition()) Then
								GetLabelName += "Fixed"
							Else
								AddBoundaryConditionToName(GetLabelName, UXState, UX)
								AddBoundaryConditionToName(GetLabelName, UYState, UY)
								AddBoundaryConditionToName(GetLabelName, UZState, UZ)
								AddBoundaryConditionToName(GetLabelName, RXState, RX)
							End If
						End If
					End If
				End If
			End If
		ElseIf (Type = BCPoint) Then
			If (Not (IsFreeBoundaryCondition())) Then
				If (GetLabelName = "") Then
					GetLabelName = "Revit BC "

					If (IsUserDefinedBoundaryCondition()) Then
						'In case the type of the boundary condition is modified
					End If

					' User-defined point conditions are first matched against the Pinned, Fixed
					' and Roller patterns, so equal settings share a preset name.
					If (Not (IsUserDefinedBoundaryCondition())) Then
						GetLabelName += GetBoundaryConditionNameFromType()
					Else
						If (IsPinnedBoundaryCondition()) Then
							GetLabelName += "Pinned"
						ElseIf (IsFixedBoundaryCondition()) Then
							GetLabelName += "Fixed"
						ElseIf (IsRollerBoundaryCondition()) Then
							GetLabelName += "Roller"
						Else
							' Example: UX free with a 0 spring, UY fixed, UZ free with a spring of
							' 500 and all rotations fixed gives "Revit BC fxexxx".
							AddBoundaryConditionToName(GetLabelName, UXState, UX)
							AddBoundaryConditionToName(GetLabelName, UYState, UY)
							AddBoundaryConditionToName(GetLabelName, UZState, UZ)
							AddBoundaryConditionToName(GetLabelName, RXState, RX)
							AddBoundaryConditionToName(GetLabelName, RYState, RY)
							AddBoundaryConditionToName(GetLabelName, RZState, RZ)
						End If
					End If
				End If
			End If
		End If
	End Function
#End Region '#Region "Public Functions"

End Class
