Option Compare Text
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

''' <summary>
''' Session state (command data, application, document, owner window) and the helpers the
''' transfer uses to query, store and delete model elements. SetRevitDocument fills the session
''' state before anything else here is called.
''' </summary>
Module RevitUtl

    Public TheRevitCommandData As Autodesk.Revit.UI.ExternalCommandData
    Public TheRevitApplication As Autodesk.Revit.ApplicationServices.Application
    Public TheRevitDocument As Autodesk.Revit.DB.Document
    Private m_RevitI32Window As RevitI32Window
    ''' <summary>
    ''' The host window that owns the dialogs; Nothing while it has no window handle, so that
    ''' message boxes are then shown without an owner.
    ''' </summary>
    Public Property TheRevitI32Window As RevitI32Window
        Get
            If m_RevitI32Window IsNot Nothing AndAlso m_RevitI32Window.Handle = IntPtr.Zero Then Return Nothing
            Return m_RevitI32Window
        End Get
        Set(value As RevitI32Window)
            m_RevitI32Window = value
        End Set
    End Property
    Public TheRevitProjectInfoElement As Autodesk.Revit.DB.Element

    ''' <summary>
    ''' Built by the first FindLibraryPath call and dropped by SetRevitDocument.
    ''' </summary>
    Public TheLibraryFileNamesCache As clFileNamesCache
    Public TheLibraryTxtFileNamesCache As clFileNamesCache

    ''' <summary>
    ''' Metres per foot; model lengths are in feet. For example, 10 ft * 0.3048 = 3.048 m.
    ''' </summary>
    Public Const meters_per_feet As Double = 0.3048

    ''' <summary>
    ''' Keys "structural type NAME" of sections the catalogue search did not find in this session.
    ''' </summary>
    Private NotFoundSections As New HashSet(Of String)

    ''' <summary>
    ''' Resets the section searches remembered from an earlier run.
    ''' </summary>
    Public Sub RevitUtlInit()
        NotFoundSections.Clear()
        nUnknownSectionNames = 0
        ReDim vUnknownSectionNames(0)
    End Sub

    ''' <summary>
    ''' Debug dump of the session to the trace: document, levels and element count.
    ''' </summary>
    Public Sub RevitUtl_Test()
        On Error Resume Next
        TheLogger.Trace("Document: " & TheRevitDocument.Title & " (" & TheRevitDocument.PathName & ")")
        For Each Lvl As Level In New FilteredElementCollector(TheRevitDocument).OfClass(GetType(Level)).ToElements()
            TheLogger.Trace("Level " & Lvl.Name & ": " & Trim(Str(Lvl.ProjectElevation)))
        Next
        TheLogger.Trace("Elements: " & Trim(Str(New FilteredElementCollector(TheRevitDocument).WhereElementIsNotElementType().GetElementCount())))
    End Sub

    ''' <summary>
    ''' True when a host application and an editable project document are set.
    ''' </summary>
    Public Function CheckRevitApplication() As Boolean
        CheckRevitApplication = False
        On Error GoTo LExit
        If TheRevitApplication Is Nothing Or TheRevitDocument Is Nothing Then GoTo LExit
        If TheRevitDocument.IsFamilyDocument Then GoTo LExit
        CheckRevitApplication = True
LExit:
    End Function

    ''' <summary>
    ''' Brings the host, the process this command runs in, to the front. Failures are ignored.
    ''' </summary>
    Public Sub RevitAppActivate()
        On Error Resume Next
        AppActivate(Process.GetCurrentProcess().Id)
    End Sub

    ''' <summary>
    ''' Closes the log, shows the message with the question matching the log state (errors, then
    ''' warnings, then success) and opens the log window on Yes.
    ''' </summary>
    Public Sub RevitUtl_ShowFinishedMessageAndReport(ByVal Message As String)
        TheLog.Finish()
        Dim Icon As MessageBoxIcon = MessageBoxIcon.Information
        Dim Question As String = My.Resources.R2R_FinishedMessage06
        If TheLog.AnyErrors Then
            Icon = MessageBoxIcon.Error
            Question = My.Resources.R2R_FinishedMessage02
        ElseIf TheLog.AnyWarnings Then
            Icon = MessageBoxIcon.Warning
            Question = My.Resources.R2R_FinishedMessage04
        End If
        If MessageBox.Show(TheRevitI32Window, Message & vbCr & Question, My.Resources.R2R_TITLE, MessageBoxButtons.YesNo, Icon) = DialogResult.Yes Then
            TheLog.Show()
        End If
    End Sub

    ''' <summary>
    ''' Asks for the file to send to: .smxx (or .smx when Decrypted) with SMX, .rtd without. A
    ''' cancelled dialog leaves FilePath unchanged.
    ''' </summary>
    Public Sub SetFilePath(ByRef FilePath As String, ByVal UseSmx As Boolean, ByVal Decrypted As Boolean)
        Using Dlg As New SaveFileDialog()
            Dlg.OverwritePrompt = True
            If UseSmx Then Dlg.Title = My.Resources.R2R_SaveSMXXFileTitle Else Dlg.Title = My.Resources.R2R_SaveFileTitle
            If TheRevitDocument IsNot Nothing AndAlso Trim(TheRevitDocument.Title) <> "" Then
                Dlg.FileName = IO.Path.GetFileNameWithoutExtension(TheRevitDocument.Title)
            Else
                Dlg.FileName = My.Resources.R2R_FileDefaultName
            End If
            If ShowFileDialog(Dlg, UseSmx, Decrypted) Then FilePath = Dlg.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Asks for an existing file to update from, with the same file types as SetFilePath.
    ''' </summary>
    Public Sub SetOpenFilePath(ByRef FilePath As String, ByVal UseSmx As Boolean, ByVal Decrypted As Boolean)
        Using Dlg As New OpenFileDialog()
            Dlg.CheckFileExists = True
            If UseSmx Then Dlg.Title = My.Resources.R2R_OpenSMXXFileTitle Else Dlg.Title = My.Resources.R2R_OpenFileTitle
            If ShowFileDialog(Dlg, UseSmx, Decrypted) Then FilePath = Dlg.FileName
        End Using
    End Sub

    Private Function ShowFileDialog(ByVal Dlg As FileDialog, ByVal UseSmx As Boolean, ByVal Decrypted As Boolean) As Boolean
        Dim Ext As String = "rtd"
        Dim Title As String = My.Resources.R2R_FileFilterRtd
        If UseSmx Then
            Title = My.Resources.R2R_FileFilterSmx
            Ext = "smxx"
            If Decrypted Then Ext = "smx"
        End If
        Dlg.RestoreDirectory = True
        Dlg.ValidateNames = True
        Dlg.DefaultExt = Ext
        Dlg.AddExtension = True
        ' For example "<title> (*.smxx)|*.smxx|<all> (*.*)|*.*", the chosen type first.
        Dlg.Filter = String.Format("{0} (*.{1})|*.{1}|{2} (*.*)|*.*", Title, Ext, My.Resources.R2R_FileFilterAll)
        ShowFileDialog = (Dlg.ShowDialog(TheRevitI32Window) = DialogResult.OK)
    End Function

    ''' <summary>
    ''' The project information element, or Nothing when there is none or no document.
    ''' </summary>
    Public Function GetProjectInfoElement() As Autodesk.Revit.DB.Element
        GetProjectInfoElement = Nothing
        On Error Resume Next
        GetProjectInfoElement = TheRevitDocument.ProjectInformation
    End Function

    ''' <summary>
    ''' Every element of the document that is of one of the given classes (or derives from one).
    ''' </summary>
    Public Function GetAllElements(ByVal Document As Autodesk.Revit.DB.Document, ByVal Types As List(Of Type)) As IList(Of Element)
        Return New FilteredElementCollector(Document).WherePasses(ClassesFilter(Types)).ToElements()
    End Function

    Public Function GetAllElementIds(ByVal Document As Autodesk.Revit.DB.Document, ByVal Types As List(Of Type)) As IList(Of ElementId)
        Return New List(Of ElementId)(New FilteredElementCollector(Document).WherePasses(ClassesFilter(Types)).ToElementIds())
    End Function

    Private Function ClassesFilter(ByVal Types As List(Of Type)) As ElementFilter
        Dim Filters As New List(Of ElementFilter)
        For Each T As Type In Types
            Filters.Add(New ElementClassFilter(T))
        Next
        Return New LogicalOrFilter(Filters)
    End Function

    ''' <summary>
    ''' Any error, including a Nothing or stale id, gives Nothing.
    ''' </summary>
    Public Function SafeGetElementById(ByVal Id As ElementId) As Autodesk.Revit.DB.Element
        SafeGetElementById = Nothing
        On Error Resume Next
        SafeGetElementById = TheRevitDocument.GetElement(Id)
    End Function

    ''' <summary>
    ''' True when an element with this id value exists in the document.
    ''' </summary>
    Public Function SafeIsValidElementIdValue(ByVal IdValue As Integer) As Boolean
        Return SafeGetElementById(New ElementId(CLng(IdValue))) IsNot Nothing
    End Function

    ''' <summary>
    ''' The type of a family instance, or Nothing for any other element.
    ''' </summary>
    Public Function GetFamilyInstanceSymbol(ByVal Id As ElementId) As FamilySymbol
        Dim Instance As FamilyInstance = TryCast(SafeGetElementById(Id), FamilyInstance)
        If Instance Is Nothing Then Return Nothing
        Return Instance.Symbol
    End Function

    ''' <summary>
    ''' Gives the usage the model reports, or 0 when it cannot be read.
    ''' </summary>
    Public Function SafeGetStructuralUsage(ByVal Instance As FamilyInstance) As StructuralInstanceUsage
        SafeGetStructuralUsage = CType(0, StructuralInstanceUsage)
        On Error Resume Next
        SafeGetStructuralUsage = Instance.StructuralUsage
    End Function

    ''' <summary>
    ''' Returns False when nothing was deleted, for example for an id no longer in the document.
    ''' </summary>
    Public Function DeleteRevitElement(ByVal Id As ElementId) As Boolean
        DeleteRevitElement = False
        Try
            If SafeGetElementById(Id) IsNot Nothing Then
                DeleteRevitElement = TheRevitDocument.Delete(Id).Count > 0
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Deletes entries 0 to n - 1, one progress step each, and returns how many were deleted.
    ''' </summary>
    Public Function DeleteRevitElements(ByVal vElem() As ElementId, ByVal n As Integer) As Integer
        Dim nDeleted As Integer = 0
        For i As Integer = 0 To n - 1
            If vElem(i) IsNot Nothing AndAlso DeleteRevitElement(vElem(i)) Then nDeleted += 1
            If Progress.ProgressSteps > 0 Then Progress.ProgressStep()
        Next
        Return nDeleted
    End Function

    ''' <summary>
    ''' Drops from the deletion list every super element (one element sent as several
    ''' analysis bars or panels) of which at least one analysis part still exists. The list stays
    ''' packed from index 0, and n is the new count.
    ''' </summary>
    Public Sub PreserveRevitSuperElements(ByRef vElem() As ElementId, ByRef n As Integer)
        Dim nKept As Integer = 0
        For i As Integer = 0 To n - 1
            Dim Item As clSuperBarItem = Nothing
            If vElem(i) IsNot Nothing Then Item = TheRevitSuperElements.Item4RevitId(CInt(vElem(i).Value))
            If Not RobotPartExists(Item) Then
                vElem(nKept) = vElem(i)
                nKept += 1
            End If
        Next
        n = nKept
    End Sub

    Private Function RobotPartExists(ByVal Item As clSuperBarItem) As Boolean
        If Item Is Nothing Then Return False
        For Each Ruid As Integer In Item.ElementIds
            If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
                If m_BarServ.FindWithId(Ruid) > 0 OrElse m_ObjServ.FindWithId(Ruid) > 0 Then Return True
            ElseIf m_BarServ.Exist(Ruid) OrElse m_ObjServ.Exist(Ruid) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Records that Element was sent as the analysis objects in Numbers, keyed by the element id
    ''' value. The numbers are user numbers until ChangeUserNumbersToRuids runs.
    ''' </summary>
    Public Sub StoreRevitSuperElementInfo(ByVal Numbers As Collection, ByVal Element As Element)
        Dim Item As clSuperBarItem = TheRevitSuperElements.Add(CInt(Element.Id.Value), CInt(Element.Id.Value))
        Item.Labels = ""
        Item.ElementIds.Clear()
        For Each Number In Numbers
            Item.ElementIds.Add(CInt(Number))
        Next
    End Sub

    ''' <summary>
    ''' Records an analysis super bar and the elements of its member bars, with the bar labels,
    ''' so that the next send can build it again.
    ''' </summary>
    Public Sub StoreRobotSuperBarInRevit(ByVal ElementIds As Collection, ByVal RobotSuperBar As RobotOM.RobotBar)
        Dim Item As clSuperBarItem = TheRobotSuperBars.Add(RobotSuperBar.Number, RobotSuperBar.UniqueId)
        Dim Labels As String = ""
        RobotLabels_BarGet(RobotSuperBar, Labels)
        Item.Labels = Labels
        Item.ElementIds.Clear()
        For Each Id As ElementId In ElementIds
            Item.ElementIds.Add(Id.Value)
        Next
    End Sub

    Public Sub DumpCurves(ByVal Curves As CurveArray)
        For Each Curve As Curve In Curves
            DumpCurve(Curve)
        Next
    End Sub

    Public Sub DumpCurves(ByVal Curves As CurveLoop)
        For Each Curve As Curve In Curves
            DumpCurve(Curve)
        Next
    End Sub

    Private Sub DumpCurve(ByVal Curve As Curve)
        TheLogger.Trace(Curve.GetType().Name & " " & XYZ2String(Curve.GetEndPoint(0)) & " - " & XYZ2String(Curve.GetEndPoint(1)))
    End Sub

    ''' <summary>
    ''' Text "x;y;z" with invariant, round-trip numbers, read back by String2XYZ.
    ''' </summary>
    Public Function XYZ2String(ByVal Point As XYZ) As String
        Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Return Point.X.ToString("R", Inv) & ";" & Point.Y.ToString("R", Inv) & ";" & Point.Z.ToString("R", Inv)
    End Function

    ''' <summary>
    ''' A missing or unreadable coordinate reads as 0, so "" gives (0, 0, 0).
    ''' </summary>
    Public Function String2XYZ(ByVal Value As String) As XYZ
        Dim Coords(2) As Double
        Dim Parts() As String = Split(Value & "", ";")
        For i As Integer = 0 To Math.Min(2, UBound(Parts))
            Double.TryParse(Trim(Parts(i)), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Coords(i))
        Next
        Return New XYZ(Coords(0), Coords(1), Coords(2))
    End Function

    ''' <summary>
    ''' Replaces each run of three or more joined lines whose vertices lie on one circle, each line
    ''' spanning at most 30 degrees of it, by the arc they approximate. Other curves stay as they
    ''' are, in order.
    ''' </summary>
    Public Sub ReconstructArcs(ByVal Curves As CurveArray)
        If Curves Is Nothing OrElse Curves.Size < 3 Then Exit Sub
        Dim Src As New List(Of Curve)
        For Each Curve As Curve In Curves
            Src.Add(Curve)
        Next
        Dim Res As New List(Of Curve)
        Dim i As Integer = 0
        While i < Src.Count
            Dim Last As Integer = -1
            Dim j As Integer = i + 2
            While j < Src.Count AndAlso LinesOnArc(Src, i, j)
                Last = j
                j += 1
            End While
            If Last >= 0 Then
                Dim Arc As Curve = Nothing
                Try
                    Arc = Autodesk.Revit.DB.Arc.Create(Src(i).GetEndPoint(0), Src(Last).GetEndPoint(1), Src((i + Last) \ 2).GetEndPoint(1))
                Catch ex As Exception
                End Try
                If Arc IsNot Nothing Then
                    Res.Add(Arc)
                    i = Last + 1
                    Continue While
                End If
            End If
            Res.Add(Src(i))
            i += 1
        End While
        If Res.Count < Src.Count Then
            Curves.Clear()
            For Each Curve As Curve In Res
                Curves.Append(Curve)
            Next
        End If
    End Sub

    Private Function LinesOnArc(ByVal Curves As List(Of Curve), ByVal First As Integer, ByVal Last As Integer) As Boolean
        Dim Pts As New List(Of XYZ)
        Pts.Add(Curves(First).GetEndPoint(0))
        For k As Integer = First To Last
            If Not TypeOf Curves(k) Is Line Then Return False
            If Not Curves(k).GetEndPoint(0).IsAlmostEqualTo(Pts(Pts.Count - 1)) Then Return False
            Pts.Add(Curves(k).GetEndPoint(1))
        Next
        ' Circle through the first, middle and last vertex.
        Dim A As XYZ = Pts(0), B As XYZ = Pts(Pts.Count \ 2), C As XYZ = Pts(Pts.Count - 1)
        Dim AB As XYZ = B - A, AC As XYZ = C - A
        Dim N As XYZ = AB.CrossProduct(AC)
        Dim N2 As Double = N.DotProduct(N)
        If N2 < ABS_EPS * ABS_EPS Then Return False
        Dim Center As XYZ = A + (N.CrossProduct(AB) * AC.DotProduct(AC) + AC.CrossProduct(N) * AB.DotProduct(AB)) / (2 * N2)
        Dim Radius As Double = Center.DistanceTo(A)
        Dim Eps As Double = Math.Max(0.001 * Radius, ABS_EPS)
        Dim MaxChord As Double = 2 * Radius * Math.Sin(Math.PI / 12)
        Dim Normal As XYZ = N.Normalize()
        For k As Integer = 0 To Pts.Count - 1
            If Math.Abs(Center.DistanceTo(Pts(k)) - Radius) > Eps Then Return False
            If Math.Abs((Pts(k) - Center).DotProduct(Normal)) > Eps Then Return False
            If k > 0 AndAlso Pts(k).DistanceTo(Pts(k - 1)) > MaxChord + Eps Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A column whose analysis bar runs downwards: model columns always run from bottom to top.
    ''' </summary>
    Public Function IsBarReversedColumn(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double,
                                        ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double,
                                        ByVal StructuralType As StructuralType) As Boolean
        Return StructuralType = StructuralType.Column AndAlso z1 > z2 + ABS_EPS
    End Function

    ''' <summary>
    ''' Half the larger plan side of the instance's bounding box, in feet; 0 without a box.
    ''' </summary>
    Public Function GetFootingRadiusFromBoundingBox(ByVal Instance As FamilyInstance) As Double
        GetFootingRadiusFromBoundingBox = 0
        On Error Resume Next
        Dim Box As BoundingBoxXYZ = Instance.get_BoundingBox(Nothing)
        If Box IsNot Nothing Then
            GetFootingRadiusFromBoundingBox = 0.5 * Math.Max(Box.Max.X - Box.Min.X, Box.Max.Y - Box.Min.Y)
        End If
    End Function

    ''' <summary>
    ''' True when the element carries a non-zero REX extensions parameter.
    ''' </summary>
    Public Function RevitUtl_ElementHasRexParameters(ByVal Element As Element) As Boolean
        RevitUtl_ElementHasRexParameters = False
        On Error Resume Next
        Dim Par As Parameter = TheRevitParameters.GetParameterOnlyByGUID(Element, TheRevitParameters.ParREXExtensionsGUID)
        If Par Is Nothing Then Par = TheRevitParameters.GetParameterByDefinitionName(Element, clRevitParameters.PAR_REX_EXTENSIONS)
        If Par IsNot Nothing Then RevitUtl_ElementHasRexParameters = Par.HasValue AndAlso Par.AsInteger() <> 0
    End Function

    ''' <summary>
    ''' Full path of a file in the family libraries, or "". The first call walks the
    ''' libraries once to fill both file-name caches; DUMMY_FILE_PATH does only that.
    ''' </summary>
    Public Function FindLibraryPath(ByVal FileName As String) As String
        FindLibraryPath = ""
        If TheLibraryFileNamesCache Is Nothing Then
            TheLibraryFileNamesCache = New clFileNamesCache
            TheLibraryTxtFileNamesCache = New clFileNamesCache
            modFileUtl.SetLibraryFileNamesCaches(TheLibraryFileNamesCache, TheLibraryTxtFileNamesCache)
            For Each Root As String In LibraryRoots()
                FileUtl_FindFilePath(Root, DUMMY_FILE_PATH, True)
            Next
            If TheLibraryFileNamesCache.CacheFileLimitExceeded Then TheLog.AddWarning(My.Resources.R2R_WarnCacheLimitExceeded)
        End If
        If FileName = DUMMY_FILE_PATH Then Exit Function
        Dim Paths As Collection = TheLibraryFileNamesCache.CachedFileItems(FileName)
        If Paths IsNot Nothing AndAlso Paths.Count > 0 Then Return Paths(1) & "\" & FileName
        ' A cache that hit its limit may miss the file, so the disk is searched then.
        If TheLibraryFileNamesCache.CacheFileLimitExceeded Then
            For Each Root As String In LibraryRoots()
                FindLibraryPath = FileUtl_FindFilePath(Root, FileName)
                If FindLibraryPath <> "" Then Exit Function
            Next
        End If
    End Function

    Private Function LibraryRoots() As List(Of String)
        Dim Roots As New List(Of String)
        On Error Resume Next
        For Each Pair As KeyValuePair(Of String, String) In TheRevitApplication.GetLibraryPaths()
            If Trim(Pair.Value) <> "" AndAlso Not Roots.Contains(Pair.Value) Then Roots.Add(Pair.Value)
        Next
        Return Roots
    End Function

    ''' <summary>
    ''' Same key as Add2UnknownSections builds: "category NAME" or the bare name.
    ''' </summary>
    Public Function IsUnknownSection(ByVal name As String, Optional ByVal CategoryIdValue As Long = 0) As Boolean
        Dim Key As String = name
        If CategoryIdValue <> 0 Then Key = Trim(Str(CategoryIdValue)) + " " + name
        For i As Integer = 0 To nUnknownSectionNames - 1
            If vUnknownSectionNames(i) = Key Then Return True
        Next
        Return False
    End Function

    Public Function IsNotFoundSection(ByVal name As String, ByVal StructuralType As StructuralType) As Boolean
        Return NotFoundSections.Contains(NotFoundSectionKey(name, StructuralType))
    End Function

    Public Sub Add2NotFoundSections(ByVal name As String, ByVal StructuralType As StructuralType)
        NotFoundSections.Add(NotFoundSectionKey(name, StructuralType))
    End Sub

    Private Function NotFoundSectionKey(ByVal name As String, ByVal StructuralType As StructuralType) As String
        Dim sUtl As New clStringUtl
        Return Trim(Str(CInt(StructuralType))) & " " & UCase(sUtl.NoSpaces(name))
    End Function

End Module
