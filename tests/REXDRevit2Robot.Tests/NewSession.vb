Imports System.Reflection
Imports REX.DRevit2Robot

''' <summary>
''' Each test begins a new session of the hosts, as the classes' constructors call it: the plug-in's option stores as
''' the add-in loads them (the options of a session stay in them), and no analysis host running.
''' </summary>
Friend Module NewSession

    Sub Begin()
        For Each store As Type In {GetType(clOptions), GetType(clCommonOptions), GetType(clSendOptions), GetType(clUpdateOptions)}
            store.TypeInitializer?.Invoke(Nothing, Nothing)
        Next
        GetType(RobotOM.RobotApplication).GetField("s_running", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

End Module
