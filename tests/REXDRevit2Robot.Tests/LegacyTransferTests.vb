Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Autodesk.Revit.UI
Imports RobotOM

''' <summary>
''' The older, element-by-element transfer that the command takes when Ctrl is held as it starts, run from the CAD
''' start (Host cad) through the plug-in's dialogs; the dialogs are answered by a timer on the test's thread.
''' </summary>
Public Class LegacyTransferTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this constructor resets the
    ''' plug-in's option stores and the running analysis host before every test, and no test sees
    ''' options or a project left by another.
    ''' </summary>
    Public Sub New()
        NewSession.Begin()
    End Sub

    ''' <summary>Two steel columns, a rotated beam pinned at its end, a brace, a footing, a slab with a hole, a wall with
    ''' an opening, a curtain wall, point, line and area supports, a rigid link, two load cases, a combination and loads.
    ''' Lengths in feet.</summary>
    Private Const ModelXml As String = "<CadModel displayUnits='METRIC'>
<Element class='Level' id='2' name='Level 1' elevation='0'/><Element class='Level' id='3' name='Level 2' elevation='10'/>
<Element class='Family' id='10' name='Steel Column' category='OST_StructuralColumns'><P n='FAMILY_STRUCT_MATERIAL_TYPE' v='1'/></Element>
<Element class='FamilySymbol' id='11' name='HEB 200' family='10' active='true'/><Element class='FamilySymbol' id='16' name='HEB 300' family='10' active='true'/>
<Element class='Family' id='12' name='Steel Beam' category='OST_StructuralFraming'><P n='FAMILY_STRUCT_MATERIAL_TYPE' v='1'/></Element>
<Element class='FamilySymbol' id='13' name='IPE 200' family='12' active='true'/>
<Element class='Family' id='14' name='Footing' category='OST_StructuralFoundation'><P n='FAMILY_STRUCT_MATERIAL_TYPE' v='2'/></Element>
<Element class='FamilySymbol' id='15' name='F 1500' family='14' active='true'><P name='Width' type='Double' v='4.9'/><P name='Length' type='Double' v='4.9'/></Element>
<Element class='Family' id='17' name='Mullion' category='OST_CurtainWallMullions'/><Element class='FamilySymbol' id='18' name='M 50x150' family='17' active='true'/>
<Element class='Family' id='19' name='System Panel' category='OST_CurtainWallPanels'/><Element class='FamilySymbol' id='21' name='Glazed' family='19' active='true'/>
<Element class='Material' id='20' name='Steel S235'/><Element class='Material' id='22' name='Concrete C30'/>
<Element class='FloorType' id='25' name='Slab 200'><Layers><Layer width='0.656167979' function='Structure' material='22'/></Layers></Element>
<Element class='WallType' id='26' name='Wall 200' kind='Basic'><Layers><Layer width='0.656167979' function='Structure' material='22'/></Layers></Element>
<Element class='WallType' id='27' name='Curtain Wall 1' kind='Curtain'/>
<Element class='LoadNature' id='30' name='Dead'/><Element class='LoadNature' id='31' name='Live'/>
<Element class='LoadCase' id='32' name='DL1' category='Dead'><P n='LOAD_CASE_NATURE' v='30'/></Element>
<Element class='LoadCase' id='33' name='LL1' category='Live'><P n='LOAD_CASE_NATURE' v='31'/></Element><Element class='LoadCase' id='39' name='WL1' category='Wind'/>
<Element class='LoadCombination' id='34' name='ULS' state='UltimateMax' type='Combination'><Component case='32' factor='1.35'/><Component case='33' factor='1.5'/></Element>
<Element class='PointLoadType' id='35' name='P'/><Element class='LineLoadType' id='36' name='L'/><Element class='AreaLoadType' id='37' name='A'/>
<Element class='AnalyticalLinkType' id='38' name='Rigid Link' releases='0 0 0 0 0 0'/>
<Element class='FamilyInstance' id='40' symbol='11' structuralType='Column'><P n='STRUCTURAL_MATERIAL_PARAM' v='20'/><P n='FAMILY_BASE_LEVEL_PARAM' v='2'/><Line p0='0 0 0' p1='0 0 10'/></Element>
<Element class='FamilyInstance' id='41' symbol='11' structuralType='Column'><P n='STRUCTURAL_MATERIAL_PARAM' v='20'/><P n='FAMILY_BASE_LEVEL_PARAM' v='2'/><Line p0='20 0 0' p1='20 0 10'/></Element>
<Element class='FamilyInstance' id='42' symbol='13' structuralType='Brace'><P n='STRUCTURAL_MATERIAL_PARAM' v='20'/><Line p0='0 0 0' p1='20 0 10'/></Element>
<Element class='FamilyInstance' id='44' symbol='13' structuralType='Beam'><P n='STRUCTURAL_MATERIAL_PARAM' v='20'/><P n='INSTANCE_REFERENCE_LEVEL_PARAM' v='3'/>
 <P n='STRUCTURAL_BEND_DIR_ANGLE' v='0.5235987755982988'/><P n='ANALYTICAL_BEAM_END_RELEASE_TYPE' v='1'/><P n='ANALYTICAL_BEAM_END_RELEASE_MOMENT_X' v='1'/>
 <P n='ANALYTICAL_BEAM_END_RELEASE_MOMENT_Y' v='1'/><P n='ANALYTICAL_BEAM_END_RELEASE_MOMENT_Z' v='1'/><Line p0='0 0 10' p1='20 0 10'/></Element>
<Element class='FamilyInstance' id='46' symbol='15' structuralType='Footing' point='20 0 0'><P n='FAMILY_BASE_LEVEL_PARAM' v='2'/></Element>
<Element class='Floor' id='50' type='25' level='3'>
 <Loop><Line p0='0 0 10' p1='20 0 10'/><Line p0='20 0 10' p1='20 15 10'/><Line p0='20 15 10' p1='0 15 10'/><Line p0='0 15 10' p1='0 0 10'/></Loop>
 <Loop><Line p0='8 6 10' p1='12 6 10'/><Line p0='12 6 10' p1='12 9 10'/><Line p0='12 9 10' p1='8 9 10'/><Line p0='8 9 10' p1='8 6 10'/></Loop></Element>
<Element class='Wall' id='52' type='26'><P n='WALL_BASE_CONSTRAINT' v='2'/><P n='WALL_HEIGHT_TYPE' v='3'/><Line p0='0 15 0' p1='20 15 0'/></Element>
<Element class='Opening' id='53' host='52'><Loop><Line p0='5 15 2' p1='8 15 2'/><Line p0='8 15 2' p1='8 15 6'/><Line p0='8 15 6' p1='5 15 6'/><Line p0='5 15 6' p1='5 15 2'/></Loop></Element>
<Element class='Wall' id='54' type='27'><P n='WALL_BASE_CONSTRAINT' v='2'/><P n='WALL_HEIGHT_TYPE' v='3'/><Line p0='30 0 0' p1='30 15 0'/></Element>
<Element class='Mullion' id='55' symbol='18' host='54'><Line p0='30 0 0' p1='30 0 10'/></Element>
<Element class='Panel' id='57' symbol='21' host='54' thickness='0.1'><Loop><Line p0='30 0 0' p1='30 15 0'/><Line p0='30 15 0' p1='30 15 10'/><Line p0='30 15 10' p1='30 0 10'/><Line p0='30 0 10' p1='30 0 0'/></Loop></Element>
<Element class='BoundaryConditions' id='60' host='40' point='0 0 0'><P n='BOUNDARY_CONDITIONS_TYPE' v='0'/></Element>
<Element class='BoundaryConditions' id='61' host='50'><P n='BOUNDARY_CONDITIONS_TYPE' v='1'/><Line p0='0 15 10' p1='20 15 10'/></Element>
<Element class='BoundaryConditions' id='62' host='50'><P n='BOUNDARY_CONDITIONS_TYPE' v='2'/>
 <Loop><Line p0='0 0 10' p1='20 0 10'/><Line p0='20 0 10' p1='20 15 10'/><Line p0='20 15 10' p1='0 15 10'/><Line p0='0 15 10' p1='0 0 10'/></Loop></Element>
<Element class='Hub' id='80' origin='20 0 10'/><Element class='Hub' id='81' origin='25 0 10'/><Element class='AnalyticalLink' id='82' type='38' startHub='80' endHub='81'/>
<Element class='PointLoad' id='70' host='44' type='35' point='10 0 10'><P n='LOAD_CASE_ID' v='32'/><P n='LOAD_FORCE_FZ' v='-1000'/></Element>
<Element class='LineLoad' id='71' host='44' type='36'><P n='LOAD_CASE_ID' v='33'/><P n='LOAD_LINEAR_FORCE_FZ1' v='-500'/><P n='LOAD_LINEAR_FORCE_FZ2' v='-500'/><Line p0='0 0 10' p1='20 0 10'/></Element>
<Element class='AreaLoad' id='72' host='50' type='37'><P n='LOAD_CASE_ID' v='32'/><P n='LOAD_AREA_FORCE_FZ1' v='-200'/>
 <Loop><Line p0='0 0 10' p1='20 0 10'/><Line p0='20 0 10' p1='20 15 10'/><Line p0='20 15 10' p1='0 15 10'/><Line p0='0 15 10' p1='0 0 10'/></Loop></Element>
</CadModel>"

    ''' <summary>Holds or releases Ctrl the way a key press leaves it in the window system's keyboard state.</summary>
    Private Shared Sub HoldCtrl(down As Boolean)
        ' The X11 backend of Windows Forms keeps its own key-state table, and the command reads
        ' Ctrl from there, so this method writes that table directly through reflection instead of
        ' sending a key event.
        Dim x11 As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        ' GetInstance is called first so that the backend exists before its static Keyboard field
        ' is read.
        x11.GetMethod("GetInstance", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
        Dim keyboard As Object = x11.GetField("Keyboard", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        ' Index &H11 is the virtual-key code for Ctrl, and &H80 is the high bit that marks a key
        ' as pressed; writing 0 clears both that bit and the toggle bit.
        CType(keyboard.GetType().GetField("key_state_table", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(keyboard), Byte())(&H11) = If(down, &H80, 0)
    End Sub

    Private Shared Function Find(Of T As Control)(form As Control, name As String) As T
        ' The search goes through nested containers, and Single throws when no control or more
        ' than one control has the name, so a renamed control fails the test and no other control
        ' is set by mistake.
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Runs Host cad on the model with Ctrl held. Each dialog that comes on top is answered by the step of its class (and
    ''' then closed with OK); file dialogs get the path; message boxes are answered No. Returns the dialogs' classes seen.
    ''' </summary>
    Private Shared Function RunCad(model As String, selected As Long(), steps As Dictionary(Of String, Action(Of Form)), Optional file As String = "") As List(Of String)
        ' If a test supplies steps for an options dialog, the main dialog must open it through its
        ' options button before the main dialog is accepted.
        Dim options As Boolean = steps.ContainsKey("SendOptions") OrElse steps.ContainsKey("UpdateOptions")
        ' The first action runs the command. The second action gets each dialog that comes to the
        ' top, with a count, and answers it; the returned entries name the dialogs seen, in order.
        Dim seen = Drive(Sub()
                             ' Ctrl must already be down when the command starts, because that is
                             ' when it picks the element-by-element path.
                             HoldCtrl(True)
                             Try
                                 Dim message As String = Nothing
                                 ' The command fills in message when it fails, and the assertion
                                 ' shows that message so a failing run says why.
                                 Dim result As Result = Host.Program.Cad(model, selected, False, message)
                                 Assert.True(result = Result.Succeeded, result.ToString() & ": " & message)
                             Finally
                                 ' Ctrl is released in Finally even when the command or the
                                 ' assertion throws, so the next test does not start with Ctrl
                                 ' held down.
                                 HoldCtrl(False)
                             End Try
                         End Sub,
                         Sub(dialog, count)
                             Dim name As String = dialog.GetType().Name
                             If name = "MessageBoxForm" Then
                                 ' Setting DialogResult on a modal form closes it. Answering No
                                 ' dismisses every question the command asks.
                                 dialog.DialogResult = DialogResult.No
                             ElseIf name = "DialogForm" Then
                                 PickFile(dialog, file)
                             ElseIf steps.ContainsKey(name) Then
                                 ' The step sets the dialog's controls first. The dialog is then
                                 ' accepted with its default button, or, on its first showing when
                                 ' options are wanted, the options button is clicked instead.
                                 steps(name)(dialog)
                                 ' The options dialog opens first; the main dialog is answered once it is closed.
                                 If name = "RSAIntegrationCmds" AndAlso options AndAlso count = 1 Then Click(dialog, "ButtonOptions") Else dialog.AcceptButton.PerformClick()
                             Else
                                 ' A dialog with no step is closed unanswered, and its class still
                                 ' shows up in the list of dialogs seen, so the assertions on that
                                 ' list catch it.
                                 dialog.Close()
                             End If
                         End Sub)
        ' Only the text before the first colon of each entry is kept, which is the dialog's class
        ' name, so the assertions compare class names in their order.
        Return seen.Select(Function(s) s.Split(":"c)(0)).ToList()
    End Function

    ''' <summary>The main dialog's choice: send or update, directly or through a file.</summary>
    Private Shared Function Main(send As Boolean, toFile As Boolean) As Action(Of Form)
        Return Sub(f)
                   ' Only one radio button is checked, and the group clears the other one. For
                   ' example, send = False checks RadioButtonUpdate.
                   Find(Of RadioButton)(f, If(send, "RadioButtonSend", "RadioButtonUpdate")).Checked = True
                   ' toFile chooses between going through a project file, whose path the file
                   ' dialog then receives, and working with the running analysis program directly.
                   Find(Of CheckBox)(f, "CheckBoxUseFile").Checked = toFile
               End Sub
    End Function

    Private Shared Function NewModel() As String
        ' Each test writes a new copy of the model, because the command writes its changes back
        ' into this same file and the tests read them from it afterwards.
        Dim path As String = TempFile("legacy.xml")
        File.WriteAllText(path, ModelXml)
        Return path
    End Function

    ''' <summary>The running analysis program's project is kept in a file of its own.</summary>
    Private Shared Sub KeepRunningProject()
        ' A later New RobotApplication() reattaches to the project that the send left running,
        ' because its file is found through this variable. Each test gets its own temporary file.
        Environment.SetEnvironmentVariable(RobotApplication.RunningProjectVariable, TempFile("running.xml"))
    End Sub

    Private Shared Function Elements(model As String) As Dictionary(Of String, XElement)
        ' Elements are keyed by id, and ToDictionary throws on a duplicate id, so an element
        ' written twice fails the test here.
        Return XDocument.Load(model).Root.Elements("Element").ToDictionary(Function(e) CStr(e.Attribute("id")))
    End Function

    ''' <summary>An element's geometry and type as the model file holds them.</summary>
    Private Shared Function Shape(e As XElement) As String
        ' Parameters (P children) are left out, so values the command writes, such as unique ids,
        ' do not count as a change. Column 40, for example, gives "FamilyInstance11" followed by
        ' its Line element. A missing attribute adds nothing.
        Return CStr(e.Attribute("class")) & CStr(e.Attribute("symbol")) & CStr(e.Attribute("type")) & String.Concat(e.Elements().Where(Function(c) c.Name <> "P").Select(Function(c) c.ToString()))
    End Function

    ''' <summary>
    ''' Sends the whole model directly with explicit options, checks what the analysis project
    ''' holds, then updates from the unchanged project and expects every element's shape to stay the
    ''' same.
    ''' </summary>
    <Fact>
    Public Sub SendDirectlyThenUpdateChangesNothing()
        KeepRunningProject()
        Dim model As String = NewModel()
        Dim seen = RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {
            {"RSAIntegrationCmds", Main(True, False)},
            {"SendOptions", Sub(f)
                                ' The options chosen are: use the beam's releases, send the
                                ' curtain wall with its mullions and panels, and send the dead
                                ' load into the first case in the list.
                                Find(Of RadioButton)(f, "RadioButtonReleasesUse").Checked = True
                                Find(Of RadioButton)(f, "RadioButtonCurtainWallMixed").Checked = True
                                Find(Of RadioButton)(f, "RadioButtonDeadCase").Checked = True
                                Find(Of ComboBox)(f, "ComboBoxCases").SelectedIndex = 0
                            End Sub}})
        ' The main dialog appears twice: first to open the options, then, after the options are
        ' closed, to be accepted. The last message box is the final report, answered No.
        Assert.Equal({"RSAIntegrationCmds", "SendOptions", "RSAIntegrationCmds", "MessageBoxForm"}, seen)

        ' The send leaves the analysis program running with the project.
        Dim projectStructure As RobotStructure = New RobotApplication().Project.Structure
        ' Columns, brace, beam and the curtain wall's mullion; the beam keeps its rotation and its pinned end.
        Assert.Equal(5, projectStructure.Bars.GetAll().Count)
        ' Bars are numbered in the model's order of bar elements: columns 40 and 41, brace 42,
        ' then beam 44 as bar 4.
        Dim beam As RobotBar = projectStructure.Bars.Get(4)
        Assert.Equal("IPE 200", beam.GetLabelName(IRobotLabelType.I_LT_BAR_SECTION))
        Assert.Equal("Steel S235", beam.GetLabelName(IRobotLabelType.I_LT_MATERIAL))
        ' The release label comes from the beam's end release parameters: all three moments are
        ' released at the end, which gives a fixed start and a pinned end.
        Assert.Equal("Revit Fixed-Pinned", beam.GetLabelName(IRobotLabelType.I_LT_BAR_RELEASE))
        ' The bend angle 0.5235987755982988 rad is 30 degrees. It comes back as a gamma of -30
        ' degrees, checked to 6 decimals.
        Assert.Equal(-30.0, beam.Gamma, 6)
        ' Slab, wall and curtain wall panels with their thicknesses; the holes; the line support's polyline.
        Dim objects = Enumerable.Range(1, projectStructure.Objects.GetAll().Count).Select(Function(i) CType(projectStructure.Objects.GetAll().Get(i), RobotObjObject)).ToList()
        Assert.Equal({"Slab 200", "Wall 200", "Curtain Wall 1"}, objects.Where(Function(o) o.Main.Attribs.Meshed <> 0).Select(Function(o) o.GetLabelName(IRobotLabelType.I_LT_PANEL_THICKNESS)))
        ' The three unmeshed objects are the slab's hole, the wall's opening and the line
        ' support's polyline.
        Assert.Equal(3, objects.Where(Function(o) o.Main.Attribs.Meshed = 0).Count())
        ' The point support and the footing's support, the rigid link.
        Assert.Equal("Revit BC Fixed", CType(projectStructure.Nodes.Get(1), RobotNode).GetLabelName(IRobotLabelType.I_LT_SUPPORT))
        ' Node 3 is the footing's point (20 0 0), and the footing's support label takes the name
        ' of its family type.
        Assert.Equal("F 1500", CType(projectStructure.Nodes.Get(3), RobotNode).GetLabelName(IRobotLabelType.I_LT_SUPPORT))
        Assert.Equal(1, projectStructure.Nodes.RigidLinks.Count)
        ' The loads land on their hosts: the point and line loads on the beam, the area load as a contour.
        Dim dead = CType(projectStructure.Cases.Get(1), RobotSimpleCase)
        Assert.Equal("I_LRT_DEAD I_LRT_BAR_FORCE_CONCENTRATED I_LRT_IN_CONTOUR",
                     String.Join(" ", Enumerable.Range(1, dead.Records.Count).Select(Function(i) dead.Records.Get(i).Type.ToString())))
        ' The concentrated force from point load 70 lists bar 4, the beam that hosts it.
        Assert.Equal("4", dead.Records.Get(2).Objects.ToText())
        ' Case 2 is LL1. Its line load has equal end values (-500 at both ends) and still arrives
        ' as a trapezoidal bar load.
        Assert.Equal(IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE, CType(projectStructure.Cases.Get(2), RobotSimpleCase).Records.Get(1).Type)
        ' WL1 has no nature parameter, yet it comes out as a wind case, which matches its
        ' category.
        Assert.Equal(IRobotCaseNature.I_CN_WIND, CType(projectStructure.Cases.Get(3), RobotSimpleCase).Nature)
        ' The unique ids are stored back in the document.
        Dim sent = Elements(model)
        ' The unique id is written as a named parameter (attribute name, not n), and its value
        ' must equal the bar's unique id in the project.
        Assert.Equal(CStr(beam.UniqueId), sent("44").Elements("P").Single(Function(p) CStr(p.Attribute("name")) = "RM Unique Id").Attribute("v").Value)

        ' Nothing changed in the project, so no synchronizer dialog opens: only the main dialog
        ' and the final message appear.
        Assert.Equal({"RSAIntegrationCmds", "MessageBoxForm"}, RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {{"RSAIntegrationCmds", Main(False, False)}}))
        Dim updated = Elements(model)
        ' The same ids before and after show that the update neither added nor removed an element.
        Assert.Equal(sent.Keys, updated.Keys)
        Assert.All(sent.Keys, Sub(id) Assert.Equal(Shape(sent(id)), Shape(updated(id))))
    End Sub

    ''' <summary>
    ''' Sends the model, edits the analysis project (moves a node, changes a section, deletes a bar,
    ''' adds a slab and a combination), then updates and checks how each edit reaches the model
    ''' file.
    ''' </summary>
    <Fact>
    Public Sub UpdateAppliesTheAnalysisChangesToTheExistingElements()
        KeepRunningProject()
        Dim model As String = NewModel()
        RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {{"RSAIntegrationCmds", Main(True, False)}})
        Dim robot As New RobotApplication()

        ' In the analysis program: the top of the second column moves, and the slab's corner with it; the first column
        ' takes another section, the brace goes, and a new slab comes.
        Dim projectStructure As RobotStructure = robot.Project.Structure
        ' Node 4 is the top of the second column, at 20 ft, which is 6.096 m. It moves to 6.5 m.
        CType(projectStructure.Nodes.Get(4), RobotNode).X = 6.5
        Dim contour = CType(CType(projectStructure.Objects.Get(6), RobotObjObject).Main.Geometry, RobotGeoContour)
        ' The slab's contour keeps its own points, so the one segment that starts at the old
        ' corner (6.096, 0) is moved as well. Single fails if there is not exactly one such
        ' corner.
        Enumerable.Range(1, contour.Segments.Count).Select(Function(i) CType(contour.Segments.Get(i), RobotGeoSegment).P1).Single(Function(p) Math.Abs(p.X - 6.096) < 0.000001 AndAlso p.Y = 0).X = 6.5
        ' A label must be created and stored in the project before SetLabel can give it to a bar.
        projectStructure.Labels.Store(projectStructure.Labels.Create(IRobotLabelType.I_LT_BAR_SECTION, "HEB 300"))
        projectStructure.Bars.Get(1).SetLabel(IRobotLabelType.I_LT_BAR_SECTION, "HEB 300")
        ' The first column is marked as analysed as its centre line.
        projectStructure.Labels.Store(projectStructure.Labels.Create(IRobotLabelType.I_LT_MEMBER_TYPE, "RevitColumn"))
        projectStructure.Bars.Get(1).SetLabel(IRobotLabelType.I_LT_MEMBER_TYPE, "RevitColumn")
        ' Bar 3 is brace 42, which the update is then expected to delete from the model.
        projectStructure.Bars.Delete(3)
        Dim points = CType(robot.CmpntFactory.Create(IRobotComponentType.I_CT_POINTS_ARRAY), RobotPointsArray)
        points.SetSize(4)
        ' The new contour lies at 3.048 m, which is 10 ft, the elevation of Level 2, and spans x
        ' 10 to 14 m and y 0 to 4 m.
        points.Set(1, 10, 0, 3.048) : points.Set(2, 14, 0, 3.048) : points.Set(3, 14, 4, 3.048) : points.Set(4, 10, 4, 3.048)
        Dim number As Integer = projectStructure.Objects.FreeNumber
        projectStructure.Objects.CreateContour(number, points)
        Dim slab = CType(projectStructure.Objects.Get(number), RobotObjObject)
        ' Marking the object as meshed makes it a panel, the same test that the first test uses to
        ' tell panels from holes and polylines.
        slab.Main.Attribs.Meshed = -1
        slab.GetPart(1).Attribs.SetLabel(IRobotLabelType.I_LT_PANEL_THICKNESS, "Slab 200")
        ' And a second ultimate combination.
        projectStructure.Cases.CreateCombination(5, "ULS2", IRobotCombinationType.I_CBT_ULS, IRobotCaseNature.I_CN_PERMANENT, IRobotCaseAnalizeType.I_CAT_COMB).CaseFactors.New(1, 1.0)

        ' This snapshot of ids lets the assertions below find the elements the update created.
        Dim before = Elements(model)
        ' The synchronizer's step changes nothing, so every proposed action is accepted as it is
        ' offered.
        Dim seen = RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {
            {"RSAIntegrationCmds", Main(False, False)}, {"clChangesSynchronizerDialog", Sub(f) Return}})
        Assert.Equal({"RSAIntegrationCmds", "clChangesSynchronizerDialog", "MessageBoxForm"}, seen)
        Dim after = Elements(model)
        ' The same column and beam now end at the moved node (6.5 m is 21.3255 ft); no element is made twice.
        Assert.Equal("<Line p0=""20 0 0"" p1=""21.325459317585302 0 10"" />", after("41").Element("Line").ToString())
        ' Beam 44 shared node 4 with column 41, so its end moves with the column's top.
        Assert.Equal("<Line p0=""0 0 10"" p1=""21.325459317585302 0 10"" />", after("44").Element("Line").ToString())
        Assert.Contains("<Line p0=""0 0 10"" p1=""21.325459317585302 0 10"" />", after("50").Element("Loop").ToString())
        ' Symbol 16 is the HEB 300 type, which already exists in the model. The column gets it
        ' instead of a new type.
        Assert.Equal("16", CStr(after("40").Attribute("symbol")))
        ' Its analysis mode writes neither its usage nor its unique id.
        Assert.Equal({"1", CStr(CType(projectStructure.Bars.Get(1), RobotBar).UniqueId)}, {"INSTANCE_STRUCT_USAGE_PARAM", "RM Unique Id"}.Select(Function(n) after("40").Elements("P").Single(Function(p) CStr(If(p.Attribute("n"), p.Attribute("name"))) = n).Attribute("v").Value))
        ' The brace deleted in the project is removed from the model.
        Assert.False(after.ContainsKey("42"))
        Dim made = after.Keys.Except(before.Keys).Select(Function(id) after(id)).ToList()
        ' Sorting puts the class names in alphabetical order, so exactly one new Floor and one new
        ' LoadCombination pass, whatever order they were created in.
        Assert.Equal({"Floor", "LoadCombination"}, made.Select(Function(e) CStr(e.Attribute("class"))).OrderBy(Function(c) c))
        ' The new combination's state must parse to Ultimate, which is the mapping of the
        ' project's ULS combination type.
        Assert.Equal(Autodesk.Revit.DB.Structure.LoadCombinationState.Ultimate, CType([Enum].Parse(GetType(Autodesk.Revit.DB.Structure.LoadCombinationState), CStr(made.Single(Function(e) e.Attribute("state") IsNot Nothing).Attribute("state"))), Autodesk.Revit.DB.Structure.LoadCombinationState))
    End Sub

    ''' <summary>
    ''' After node 4 moves, the synchronizer's row for beam 44 is set to take no action. Column 41
    ''' then follows the node while the beam keeps its old line.
    ''' </summary>
    <Fact>
    Public Sub UpdateKeepsAnElementSetToNoneAndMovesTheOthers()
        KeepRunningProject()
        Dim model As String = NewModel()
        RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {{"RSAIntegrationCmds", Main(True, False)}})
        CType(New RobotApplication().Project.Structure.Nodes.Get(4), RobotNode).X = 6.5

        RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {
            {"RSAIntegrationCmds", Main(False, False)},
            {"clChangesSynchronizerDialog", Sub(f)
                                                ' The row is found by its element id. Single fails
                                                ' if the grid lists beam 44 in no row or in several
                                                ' rows.
                                                Dim row = Find(Of DataGridView)(f, "DataGridView1").Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("ColumnRSTID").Value) = "44")
                                                Dim combo = CType(row.Cells("ColumnCMPAction"), DataGridViewComboBoxCell)
                                                ' The third choice in the action list is the one the
                                                ' test's name calls None.
                                                combo.Value = combo.Items(2)
                                            End Sub}})
        Dim after = Elements(model)
        Assert.Equal("<Line p0=""20 0 0"" p1=""21.325459317585302 0 10"" />", after("41").Element("Line").ToString())
        Assert.Equal("<Line p0=""0 0 10"" p1=""20 0 10"" />", after("44").Element("Line").ToString())
    End Sub

    ''' <summary>
    ''' Adds a group of both columns to the model, then sends and updates directly, and expects the
    ''' group to survive with the same members.
    ''' </summary>
    <Fact>
    Public Sub UpdateDirectlyKeepsTheGroups()
        KeepRunningProject()
        Dim model As String = NewModel()
        ' The group elements are added before the closing tag of the freshly written model, so
        ' they are part of what is sent.
        File.WriteAllText(model, ModelXml.Replace("</CadModel>", "<Element class='GroupType' id='90' name='Columns'/><Element class='Group' id='91' type='90' members='40 41'/></CadModel>"))
        RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {{"RSAIntegrationCmds", Main(True, False)}})
        RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {{"RSAIntegrationCmds", Main(False, False)}})
        ' The group must still exist and still list columns 40 and 41, in that order.
        Assert.Contains(Elements(model).Values, Function(e) CStr(e.Attribute("class")) = "Group" AndAlso CStr(e.Attribute("members")) = "40 41")
    End Sub

    ''' <summary>
    ''' Sends to a project file, moves the beam's end in that file, and updates only the selected
    ''' beam from it. Column 41, which shares the node, is not selected and keeps its line.
    ''' </summary>
    <Fact>
    Public Sub SendToAFileAndUpdateTheSelectionFromIt()
        Dim model As String = NewModel()
        Dim project As String = TempFile("project.rtd")
        ' The file dialog receives this path, so the send writes the project here and not to the
        ' running program.
        RunCad(model, {}, New Dictionary(Of String, Action(Of Form)) From {{"RSAIntegrationCmds", Main(True, True)}}, project)
        Dim robot As New RobotApplication()
        ' The project is opened from the file, because without KeepRunningProject this test has no
        ' running project to reattach to.
        robot.Project.Open(project)
        ' Columns, brace and beam: without a choice in the options the curtain wall goes simplified, without mullions.
        Assert.Equal(4, robot.Project.Structure.Bars.GetAll().Count)

        ' The beam's end moves; the update takes only the selected beam (the current CAD selection option).
        CType(robot.Project.Structure.Nodes.Get(4), RobotNode).X = 6.5
        ' The edit is saved back into the same file so that the update reads the moved node.
        robot.Project.SaveAs(project)
        ' Element 44 is passed as the CAD selection, and the update options restrict the update to
        ' that selection.
        Dim seen = RunCad(model, {44L}, New Dictionary(Of String, Action(Of Form)) From {
            {"RSAIntegrationCmds", Main(False, True)},
            {"UpdateOptions", Sub(f) Find(Of RadioButton)(f, "RadioButtonSelCurrentRevit").Checked = True},
            {"clChangesSynchronizerDialog", Sub(f) Return}}, project)
        ' Between the second main dialog and the synchronizer, the file dialog asks which project
        ' file to read.
        Assert.Equal({"RSAIntegrationCmds", "UpdateOptions", "RSAIntegrationCmds", "DialogForm", "clChangesSynchronizerDialog", "MessageBoxForm"}, seen)
        Dim after = Elements(model)
        Assert.Equal("<Line p0=""0 0 10"" p1=""21.325459317585302 0 10"" />", after("44").Element("Line").ToString())
        ' Column 41 ends at the same node but was not selected, so its top stays at 20 ft.
        Assert.Equal("<Line p0=""20 0 0"" p1=""20 0 10"" />", after("41").Element("Line").ToString())
    End Sub

End Class
