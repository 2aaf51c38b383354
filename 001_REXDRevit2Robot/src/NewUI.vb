' Connects the Revit-to-Robot dialogs to the REX engine for help, about and window icon calls, all
' through m_REXAppContext. RawRevitToRobotCmds is a choice dialog that never closes itself. Each
' of its buttons hides the form and leaves isToFile and showNiceDlg for the caller to read. On
' load it sets the engine icon and checks the Send option by default.
Imports System.Windows.Forms

Module DlgUtils
    Public Const REX_DRevit2Robot As String = "DRevit2Robot"
    Public Const HELP_CONTEXT_GENERAL As Integer = 0
    Public Const HELP_CONTEXT_SEND As Integer = 1
    Public Const HELP_CONTEXT_UPDATE As Integer = 2

    Public Enum eHelp
        UpdateOptions = HELP_CONTEXT_UPDATE
    End Enum

    ''' <summary>
    ''' On Error Resume Next means a failing engine call leaves no trace, so the link click simply
    ''' does nothing.
    ''' </summary>
    Public Sub InvokeHelp(Optional ByVal context As Integer = HELP_CONTEXT_GENERAL)
        On Error Resume Next

        m_REXAppContext.Engine.System.Modules.Help(REX_DRevit2Robot, CType(context, Long))
    End Sub

    Public Sub InvokeAbout(Optional ByVal context As Integer = HELP_CONTEXT_GENERAL)
        On Error Resume Next

        Dim execName As System.Reflection.AssemblyName = _
            System.Reflection.Assembly.GetExecutingAssembly.GetName

        ' Fallback version used only when the executing assembly name is Nothing.
        Dim dwMajor As Integer = 23
        Dim dwMinor As Integer = 0
        Dim strMajor As String = Trim(Str(dwMajor))
        Dim strMinor As String = Trim(Str(dwMinor))

        Dim name As String = REX_DRevit2Robot

        If Not execName Is Nothing Then
            name = execName.Name

            ' The assembly version replaces the fallback, so version 3.1 gives "3.1" before the
            ' fixed suffix.
            strMajor = execName.Version.Major.ToString
            strMinor = execName.Version.Minor.ToString
        End If
        Dim escape As String = "LevelFree"
        Dim productname As String = My.Resources.R2R_DRevit2RobotReadableShort
        ' The engine receives one tab-separated string: module name, a fixed marker, the readable
        ' product name and the version text.
        Dim info As String = name & vbTab & escape & vbTab & productname _
            & vbTab & strMajor & "." & strMinor & ".20100330"

        m_REXAppContext.Engine.System.Modules.About(info)
    End Sub

    Public Sub SetREXDlgIcon(ByRef dlg As Form)
        On Error Resume Next
        ' The engine returns an object that is cast to Icon; if the call or cast fails, the form
        ' keeps its designer icon.
        dlg.Icon = CType(m_REXAppContext.Engine.System.Resources.EngineIcon( _
            System.Reflection.Assembly.GetExecutingAssembly.GetName.Name), System.Drawing.Icon)
    End Sub
End Module

Partial Public Class RawRevitToRobotCmds
    Private lastClick As Date
    ''' <summary>
    ''' Mirrors CheckBoxUseFile and is updated on every toggle.
    ''' </summary>
    Public isToFile As Boolean = False
    ''' <summary>
    ''' Set only on the cmdUnPAP path, which double-clicking the form or either group box also
    ''' takes.
    ''' </summary>
    Public showNiceDlg As Boolean = False

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' OK and Cancel both only hide the form, so the caller cannot tell them apart from this class
    ''' alone.
    ''' </summary>
    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Me.Hide()
    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub InitialUpdateControls()
        RadioButtonSend.Checked = True
    End Sub

    Private Sub UpdateControls()
    End Sub

    Private Sub RawRevitToRobotCmds_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        cmdUnPAP_Click(sender, e)
    End Sub

    Private Sub RevitToRobotCmds_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetREXDlgIcon(Me)
        InitialUpdateControls()
        UpdateControls()
    End Sub

    Private Sub CheckBoxUseFile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxUseFile.CheckedChanged
        isToFile = CheckBoxUseFile.Checked
        UpdateControls()
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        InvokeHelp(HELP_CONTEXT_GENERAL)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        InvokeAbout(HELP_CONTEXT_GENERAL)
    End Sub

    Private Sub cmdUnPAP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUnPAP.Click
        showNiceDlg = True
        Me.Hide()
    End Sub

    Private Sub GroupBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupBox1.DoubleClick
        cmdUnPAP_Click(sender, e)
    End Sub

    Private Sub GroupBoxFile_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupBoxFile.DoubleClick
        cmdUnPAP_Click(sender, e)
    End Sub
End Class
