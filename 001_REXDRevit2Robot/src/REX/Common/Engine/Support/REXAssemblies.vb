' Option Compare Text makes the name comparison below case-insensitive. Initialize hooks
' AssemblyResolve, so each assembly load the runtime fails on passes through it. Only simple names
' referenced by the executing assembly are probed: first the module's Shared config folder, then
' Assemblies, then AssemblyCache under the REX config path. Returning Nothing lets the load fail
' as usual.
Option Compare Text
Imports Autodesk.REX.Framework
Imports System.IO
Imports System.Reflection


Namespace Global.REX.Common.Engine.Support
Public Class REXAssemblies

    Public Sub Initialize()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
    End Sub

    Public Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        Dim rexEnv As New REXEnvironment(REXConst.REX_DedicatedVersionName)
        Dim REXPATH As String = rexEnv.GetPath(REXEnvironment.PathType.Config)
        If System.IO.Directory.Exists(REXPATH) Then
            Dim refAss As System.Reflection.AssemblyName() = System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies()
            Dim assemblyPath As String = ""
            For Each asm As AssemblyName In refAss
                If asm.FullName.Split(","c)(0) = args.Name.Split(","c)(0) Then
                    Dim name As String = args.Name.Split(","c)(0) + ".dll"
                    assemblyPath = Path.Combine(rexEnv.GetModulePath(REXEnvironment.PathType.Config, "Shared"), name)

                    If File.Exists(assemblyPath) Then Exit For

                    assemblyPath = Path.Combine(Path.Combine(REXPATH, "Assemblies"), name)

                    If File.Exists(assemblyPath) Then Exit For

                    ' This last candidate is not checked inside the loop; the test after the loop
                    ' covers it. If no reference matches, no candidate is set and Nothing is
                    ' returned.
                    assemblyPath = Path.Combine(Path.Combine(REXPATH, "AssemblyCache"), name)

                    Exit For
                End If
            Next
            If File.Exists(assemblyPath) Then
                Try
                    ' Load errors are swallowed, and the method falls through to return Nothing.
                    Return Assembly.LoadFrom(assemblyPath)
                Catch
                End Try
            End If
        End If
        Return Nothing
    End Function
End Class
End Namespace
