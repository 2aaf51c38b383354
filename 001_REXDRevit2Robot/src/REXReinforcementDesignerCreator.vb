' Loads the "DReinfDesign" REX extension on demand and keeps its reinforcement-design interface.
' REXReinforcementDesignerCreator holds the application instance and delegates to
' REXExtensionCreator, which loads the extension, makes sure the shared engine loader has a Robot
' context, creates the extension in that context and queries its API for the reinforcement
' definition. FreeExtension releases the instance and clears both references.
Option Compare Text
Imports Autodesk.REX.Framework
Imports REX.Common

Public Class REXReinforcementDesignerCreator
    Public Const RexModuleName As String = "DReinfDesign"
    Public AppInst As Autodesk.REX.Framework.REXApplicationInstance = Nothing
    Public ExtensionCreator As New REXExtensionCreator
    Public Sub New()
    End Sub
    Public Sub CreateExtension()
        ' Loads only while no reinforcement interface is held. FreeExtension clears
        ' ExtensionCreator.iRnfDesign too, so a later call after freeing loads again.
        If ExtensionCreator.iRnfDesign Is Nothing Then
            AppInst = ExtensionCreator.CreateExtension(RexModuleName)
        End If
    End Sub
    Public Sub FreeExtension()
        ExtensionCreator.FreeExtension(AppInst)
        AppInst = Nothing
        ExtensionCreator.iRnfDesign = Nothing
    End Sub

End Class
Public Class REXExtensionCreator
    Public iRnfDesign As Global.REX.API.Interfaces.IReinforcementDesign = Nothing
    Public Sub New()
    End Sub
    Public Function CreateExtension(RexModuleName As String) As Autodesk.REX.Framework.REXApplicationInstance
        ' The instance is returned even when engine loading or extension creation fails, so a
        ' non-Nothing result does not mean iRnfDesign was set.
        Dim matRTCRnfDesign As REXApplicationInstance = REXAccessibility.LoadStandardExtension(RexModuleName)
        If Not matRTCRnfDesign Is Nothing Then
            TheREXEngineLoader.LoadEngine()
            If TheREXEngineLoader.EngineLoaded Then
                If matRTCRnfDesign.Extension.Create(TheREXEngineLoader.RobotContext) Then
                    ' Under Option Compare Text this name match ignores case.
                    If RexModuleName = "DReinfDesign" Then
                        'vytvorenie instancie
                        Dim iExtensionAPI As Global.REX.API.IExtensionAPI = REXController.QueryAPIObject(matRTCRnfDesign.Extension)
                        'referencia na REX.API
                        Me.iRnfDesign = iExtensionAPI.Reinforcement.Definition
                    End If
                End If
            End If
        End If
        Return matRTCRnfDesign
    End Function
    Public Sub FreeExtension(AppInst As Autodesk.REX.Framework.REXApplicationInstance)
        If Not AppInst Is Nothing Then
            AppInst.FreeExtension()
        End If
    End Sub

End Class
