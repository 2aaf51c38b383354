' Runs the Revit-to-Robot transfer as a Revit external command hosted by the REX framework.
' DirectRevitAccess.Execute builds a REX context from the Revit command data, loads the REX
' engine, creates an Application and calls its Show, then maps the extension result stored in that
' context back to a Revit Result. Application is the REX-side object: Create or Modal stores the
' context in m_AppContext and sets m_IsAppContext, and Show then branches on the product type. In
' the Revit branch it reruns the transfer through RevitToRobotCmd and writes the message and
' result back into the same context, which is where Execute reads them; in the Robot branch it
' shows RobotMainDlg and runs RobotTransfer with the chosen settings.
Option Compare Text
Imports Autodesk.Revit.Attributes
Imports REX.Common
Imports Autodesk.Revit.DB
Imports Autodesk.REX.Framework
Imports Autodesk.Revit.UI
Imports REX.Common.Engine.Support
Imports Microsoft.Win32

''' <summary>
''' Manual transaction mode means Revit opens no transaction around this command, so any model
''' change made during the transfer has to start its own.
''' </summary>
<TransactionAttribute(TransactionMode.Manual)> _
<RegenerationAttribute(RegenerationOption.Manual)> _
<JournalingAttribute(JournalingMode.UsingCommandData)> _
Public Class DirectRevitAccess
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' Created anew on every Execute call; its Show works only on the context that its Create
    ''' stored.
    ''' </summary>
    Private AppRef As Application

    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        ' Any runtime error from here on jumps to REXErrorHandler, which returns Failed with the
        ' error text as the Revit message.
        On Error GoTo REXErrorHandler


        ' Spustenie REXu z Revit kontextu
        '-------------------------------------------------------------------

        AppRef = New Application()

        ' Get wraps the command data, the message and the selected elements into a REXContext;
        ' ShowInRevitContext later looks for the data and elements under the "ExternalCommandData"
        ' and "Elements" keys of Product.Objects.
        Dim customREXRevitContext As New REX.Common.REXRevitContext

        'vytvorenie kontextu
        Dim RevitContext As REXContext = customREXRevitContext.Get("2027", commandData.Application.Application.VersionName, commandData.Application.Application.Language, commandData, message, elements)
        RevitContext.Control.Mode = REXMode.REXModeInteractive
        RevitContext.Control.ControlMode = REXControlMode.REXTransferWithEngineControl
        ' The product type set just below is what Application.Show switches on, so this command
        ' leads to the ShowInRevitContext branch.
        RevitContext.Control.Parent = Nothing
        'nastavenie interface typu
        RevitContext.Product.Type = REXInterfaceType.REXRevit

        'vytvorenie servera
        Dim env As New REXEnvironment("2027")
        ' If the engine does not load, the command fails.
        If env.LoadEngine(RevitContext) Then
            'vytvorenie instancie aplikacie
            If AppRef.Create(RevitContext) Then
                ' Add path registration to avoid SMX assemblies mis-resolve
                '----------------------------------------------------------------
                Dim module_assembly_path As String = Reflection.Assembly.GetExecutingAssembly.Location
                ' Name and folder of this module's own assembly, e.g. C:\Addins\DRevit2Robot.dll
                ' gives the name DRevit2Robot and the folder C:\Addins; both are registered with
                ' the environment before Show runs.
                Dim rex_module_name As String = IO.Path.GetFileNameWithoutExtension(module_assembly_path)
                Dim rex_module_path As String = IO.Directory.GetParent(module_assembly_path).FullName
                ' Registration is skipped when the folder does not exist, and Show still runs.
                If Not env Is Nothing And IO.Directory.Exists(rex_module_path) Then
                    env.RegisterInternalModuleName(rex_module_name)
                    env.RegisterModulePath(rex_module_name, rex_module_path)
                End If

                'spustenie dosekvencie ... 
                AppRef.Show()

                'precitanie sprav z aplikacie
                RevitContext.Product.Data.TryGetValue("Message", message)

                ' In its Revit branch Show writes the message and sets Extension.Result from the
                ' inner command's result, so REXESC maps back to Cancelled, REXERR to Failed and
                ' anything else, including REXOK, to Succeeded.
                If RevitContext.Extension.Result = REXResultType.REXESC Then
                    Return Autodesk.Revit.UI.Result.Cancelled
                ElseIf RevitContext.Extension.Result = REXResultType.REXERR Then
                    Return Autodesk.Revit.UI.Result.Failed
                Else
                    Return Autodesk.Revit.UI.Result.Succeeded
                End If
            Else
                ' Create returns False when REXConst.CheckValidity fails.
                Return Autodesk.Revit.UI.Result.Failed
            End If
        End If
        ' Reached only when the engine failed to load, since every path inside the If returns.
        Return Autodesk.Revit.UI.Result.Failed
quitAddIn:
        Exit Function
REXErrorHandler:
        ' Err.Description carries the runtime error text back to Revit as the command's failure
        ' message.
        message = Err.Description
        Return Autodesk.Revit.UI.Result.Failed
    End Function
End Class

''' <summary>
''' REX application object driven by the engine; Create or Modal must store a context before Show,
''' because Show does nothing and returns False while m_IsAppContext is False.
''' </summary>
Public Class Application
    Implements IREXApplication2

    Public m_AppContext As REXContext
    Public m_IsAppContext As Boolean
    ''' <summary>
    ''' Culture name chosen in Create for non-Revit products; Show reapplies it to the environment
    ''' after the Robot branch.
    ''' </summary>
    Private m_currentCultureUI As String

    ''' <summary>
    ''' Answers True only to the "UserInterface" command object and Nothing to anything else; under
    ''' Option Compare Text the match ignores case.
    ''' </summary>
    Public Function Command(ByRef CommandStruct As REXCommand) As Object Implements IREXApplication.Command
        Dim commandResult As Object = Nothing
        If CommandStruct.CommandObject = "UserInterface" Then
            commandResult = True
        End If
        Return commandResult
    End Function

    Public Function Control() As Object Implements IREXApplication.Control
        Dim controlResult As Object = Nothing
        Return controlResult
    End Function

    Public Sub Close() Implements IREXApplication2.Close
    End Sub

    ''' <summary>
    ''' Builds the owner window and sets the resources culture: for Revit it uses the context
    ''' culture directly, otherwise it reads the environment culture and replaces it with the
    ''' context's when they differ, so the context culture is what ends up in m_currentCultureUI.
    ''' When CheckValidity fails it returns False without storing the context, which leaves a later
    ''' Show doing nothing.
    ''' </summary>
    Public Function Create(ByRef AppContext As REXContext) As Boolean Implements IREXApplication2.Create
        SetREXContext(AppContext)
        TheRevitI32Window = New RevitI32Window()
        Dim rexConst As New REX.Common.Engine.Support.REXConst()
        Dim created As Boolean
        If Not rexConst.CheckValidity() Then
            created = False
        Else
            If AppContext.Product.Type = REXInterfaceType.REXRevit Then
                TordelixCommon.ResourcesControlCultureManager.GetManager(AppContext.Control.CultureInfoName)
            Else
                Dim env As New REXEnvironment("2027")
                m_currentCultureUI = env.GetCultureInfo()
                If m_currentCultureUI <> AppContext.Control.CultureInfoName Then
                    m_currentCultureUI = AppContext.Control.CultureInfoName
                End If
                TordelixCommon.ResourcesControlCultureManager.GetManager(m_currentCultureUI)
            End If
            m_IsAppContext = True
            m_AppContext = AppContext
            created = True
        End If
        Return created
    End Function

    ''' <summary>
    ''' Stores the context and shows at once; it returns False whatever Show did.
    ''' </summary>
    Public Function Modal(ByRef AppContext As REXContext) As Boolean Implements IREXApplication2.Modal
        m_IsAppContext = True
        m_AppContext = AppContext
        Show()
        Return False
    End Function

    ''' <summary>
    ''' Overload for a REXApplicationContext: wraps it in a new REXContext and skips the validity
    ''' and culture steps of the other Create, returning True.
    ''' </summary>
    Public Function Create(ByRef AppContext As REXApplicationContext) As Boolean Implements IREXApplication2.Create
        Dim context As New REXContext(AppContext)
        SetREXContext(context)
        m_IsAppContext = True
        m_AppContext = context
        Return True
    End Function

    Public Function Modal(ByRef AppContext As REXApplicationContext) As Boolean Implements IREXApplication2.Modal
        Dim context As New REXContext(AppContext)
        SetREXContext(context)
        m_IsAppContext = True
        m_AppContext = context
        Show()
        Return False
    End Function

    Public Function [Event](ByRef EventStruct As REXEvent) As Object Implements IREXApplication2.[Event]
        Dim eventResult As Object = Nothing
        Return eventResult
    End Function

    ''' <summary>
    ''' Initializes an SMX assembly resolver before any branch runs; shown is True whenever a
    ''' context was stored, even for the branch that only shows a message box.
    ''' </summary>
    Public Function Show() As Boolean Implements IREXApplication2.Show
        Dim resolver As New SMXAssemblyResolver()
        resolver.Initialize()
        Dim shown As Boolean = False
        If m_IsAppContext Then
            Select Case m_AppContext.Product.Type
                Case REXInterfaceType.REXRevit
                    ShowInRevitContext()
                Case REXInterfaceType.REXRobot
                    ShowInRobotContext()
                    ' Restores the culture Create stored; a Robot product went through the
                    ' non-Revit path of Create, so this is the context's culture name.
                    Call New REXEnvironment("2027").SetCultureInfo(m_currentCultureUI)
                Case Else
                    ShowInNonRevitNorRobotContext()
            End Select
            shown = True
        End If
        Return shown
    End Function

    Public Sub ShowInNonRevitNorRobotContext()
        MsgBox(String.Format(My.Resources.R2R_ExtOnlyOnRevitOrRobot, m_AppContext.Product.VersionName), MsgBoxStyle.Exclamation, My.Resources.R2R_TITLE)
    End Sub

    ''' <summary>
    ''' Reruns the transfer as a Revit command with the command data and elements stored in the
    ''' context; either stays Nothing if its key is absent.
    ''' </summary>
    Public Sub ShowInRevitContext()
        Dim cmd As New RevitToRobotCmd()
        Dim commandData As ExternalCommandData = Nothing
        Dim elements As ElementSet = Nothing
        Dim message As String = Nothing
        Dim obj As Object = Nothing
        Dim runContextKey As String = "REX_RunContext"

        If m_AppContext.Product.Objects.TryGetValue("ExternalCommandData", obj) Then
            commandData = CType(obj, ExternalCommandData)
        End If
        If m_AppContext.Product.Objects.TryGetValue("Elements", obj) Then
            elements = CType(obj, ElementSet)
        End If

        Dim cmdResult As Autodesk.Revit.UI.Result
        ' When the context holds a "REX_RunContext" reference, that entry is passed as the ByRef
        ' message argument and VB writes any change back to it, while the local message stays
        ' Nothing.
        If m_AppContext.Extension.References.ContainsKey(runContextKey) Then
            cmdResult = cmd.Execute(commandData, m_AppContext.Extension.References(runContextKey), elements)
        Else
            cmdResult = cmd.Execute(commandData, message, elements)
        End If
        m_AppContext.Product.Data("Message") = message

        ' Nothing compares equal to "" in VB, so a Nothing message shows no box; any other text
        ' appears as an error box owned by the Revit window.
        If message <> "" Then
            System.Windows.Forms.MessageBox.Show(TheRevitI32Window, message, My.Resources.R2R_TITLE, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If

        ' Inverse of the mapping in DirectRevitAccess.Execute, so the command's result survives
        ' the round trip through the context.
        If cmdResult = Autodesk.Revit.UI.Result.Cancelled Then
            m_AppContext.Extension.Result = REXResultType.REXESC
        ElseIf cmdResult = Autodesk.Revit.UI.Result.Failed Then
            m_AppContext.Extension.Result = REXResultType.REXERR
        Else
            m_AppContext.Extension.Result = REXResultType.REXOK
        End If
    End Sub

    ''' <summary>
    ''' Shows the Robot dialog seeded with default settings and runs RobotTransfer only when the
    ''' dialog is accepted; Extension.Result is REXOK even when the user cancels.
    ''' </summary>
    Public Sub ShowInRobotContext()
        Dim robotApp As New RobotOM.RobotApplication()
        Dim settings As New RobotTransferSettings()
        Dim altKeyDown As Boolean = False

        Using dlg As New RobotMainDlg()
            dlg.REXContext = m_REXAppContext
            dlg.SetSettings(settings)
            Dim nodeSelection As RobotOM.RobotSelection = robotApp.Project.Structure.Selections.Get(RobotOM.IRobotObjectType.I_OT_NODE)
            Dim objectSelection As RobotOM.RobotSelection = robotApp.Project.Structure.Selections.Get(RobotOM.IRobotObjectType.I_OT_OBJECT)
            ' Tells the dialog whether anything is selected in Robot, e.g. 0 nodes and 3 objects
            ' gives True.
            dlg.SelectedInRobot = nodeSelection.Count + objectSelection.Count > 0
            ' Cleared so that a cancelled dialog leaves settings Nothing and the transfer below is
            ' skipped.
            settings = Nothing
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                settings = dlg.GetSettings()
                ' Whether Alt was held on OK is passed on to RobotTransfer.
                altKeyDown = dlg.AltKeyDownOnOK
            End If
        End Using

        If settings IsNot Nothing Then
            Using transfer As New RobotTransfer(m_AppContext, settings, altKeyDown)
                transfer.Run()
            End Using
        End If

        m_AppContext.Extension.Result = REXResultType.REXOK
    End Sub

    Public Sub New()
        m_IsAppContext = False
    End Sub
End Class
