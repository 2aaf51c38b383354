Imports System.IO
Imports System.Reflection
Imports Autodesk.REX.Framework

''' <summary>
''' Supplies assemblies the runtime cannot find on its own. Initialize hooks AssemblyResolve into
''' the current application domain, and this must happen before the dependent types load. Each
''' failed load then tries the REX framework first, and otherwise a DLL in the shared Structural SMX
''' folder under Common Program Files.
''' </summary>
Class SMXAssemblyResolver

    Public Sub New()
    End Sub

    Public Sub Initialize()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
    End Sub

    '===============================================================================
    Public Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
        '===============================================================================
        Try
            ' The REX framework resolves first; the SMX folder is tried only when it returns
            ' Nothing.
            Dim content_asm As Assembly = Autodesk.REX.Framework.REXAssemblies.Resolve(sender, args, Assembly.GetExecutingAssembly())
            If ( content_asm IsNot Nothing) Then
                Return content_asm
            End If

            'Resolve as a SMX assembly
            Dim sm_assembly_path As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & _
                "\Autodesk Shared\Structural\SMX\" & _
                "2027" & "\" & _
                args.Name.Split(",")(0) & ".dll"
            If (File.Exists(sm_assembly_path)) Then
                Return Assembly.LoadFrom(sm_assembly_path)
            End If

        Catch ex As Exception
        End Try

        ' Any exception is swallowed here, so a missing file and a failed load both end in Nothing
        ' and the runtime reports its usual load failure.
        Return Nothing
    End Function

End Class
