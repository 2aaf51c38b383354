' Loads the REX engine once for a Robot-targeted context derived from the Revit one. LoadEngine
' without arguments uses the application of TheRevitDocument when there is a document; the main
' overload builds m_REXAppContext from the application only while it is still Nothing, copies it
' into a new RobotContext with the run context "Robot", and sets EngineLoaded only when the
' environment loads the engine, so a failed load is tried again on the next call.
Imports Autodesk.Revit.ApplicationServices
Imports REX.Common
Imports Autodesk.REX.Framework

Public Class REXEngineLoader
    Public EngineLoaded As Boolean = False
    Public RevitContext As REXContext = Nothing
    Public RobotContext As REXContext = Nothing
    Public Env As REXEnvironment = Nothing
    Public Sub New()

    End Sub
    Public Sub LoadEngine()
        If TheRevitDocument Is Nothing Then
            LoadEngine(Nothing)
        Else
            LoadEngine(TheRevitDocument.Application)
        End If
    End Sub
    Public Sub LoadEngine(application As Autodesk.Revit.ApplicationServices.Application)
        If Not EngineLoaded Then
            If m_REXAppContext Is Nothing And Not application Is Nothing Then
                Dim customREXRevitContext As New REX.Common.REXRevitContext
                m_REXAppContext = customREXRevitContext.[Get](application)
            End If
            'vytvorenie kontextu
            RevitContext = m_REXAppContext
            'vytvorenie kontextu
            RobotContext = New REXContext(RevitContext)
            'nastavenie targetu
            REXController.SetRunContext(RobotContext, "Robot")
            'vytvorenie servera
            Env = New REXEnvironment()
            If Env.LoadEngine(RobotContext) Then
                EngineLoaded = True
            End If
        End If
    End Sub

End Class
