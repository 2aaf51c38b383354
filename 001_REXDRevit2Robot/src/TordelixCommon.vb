' Caches resource managers and culture information for the executing assembly.
' AResourcesControlManager builds one Manager on its first call and returns that same instance
' afterwards. AResourcesControlCultureManager rebuilds its CultureManager whenever the language
' number or culture name differs from the last one requested, falling back to language 1 or
' "en-US" when loading fails. The user culture properties read the system default LCID once
' through kernel32 and fall back to the thread's cultures. Text comparison makes the culture-name
' check case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Autodesk.Common
Module TordelixCommon

    ''' <summary>
    ''' Module-level instances, so every caller in the assembly shares the same cached managers.
    ''' </summary>
    Public ResourcesControlCultureManager As New AResourcesControlCultureManager

    Public ResourcesControlManager As New AResourcesControlManager

    Public Class AResourcesControlManager
        Private m_ResControl As AResourcesControl.Manager
        Public Overloads Function GetManager() As AResourcesControl.Manager
            GetManager = GetManager("res")
        End Function
        Public Overloads Function GetManager(ByVal Lang As Long) As AResourcesControl.Manager
            GetManager = GetManager("res", Lang)
        End Function
        Public Overloads Function GetManager(ByVal SubPath As String, _
                                    Optional ByVal Lang As Long = 1L) As Object
            ' Only the first call constructs the manager; later arguments are ignored, so
            ' GetManager(3) followed by GetManager("other", 5) returns the manager built with
            ' language 3 and "res".
            If m_ResControl Is Nothing Then
                m_ResControl = New AResourcesControl.Manager(System.Reflection.Assembly.GetExecutingAssembly, Lang, SubPath)
                ' A failed load is retried once with Language set to 1.
                If Not m_ResControl.Loaded Then
                    m_ResControl.Language = 1
                    m_ResControl.Load()
                End If
            End If
            GetManager = m_ResControl
        End Function
    End Class

    Public Class AResourcesControlCultureManager
        Private m_ResControl As AResourcesControl.CultureManager
        ''' <summary>
        ''' Starts at -1 so the first call with any other number takes the rebuild branch; a call
        ''' with -1 itself goes to the else branch instead.
        ''' </summary>
        Private m_Language As Long = -1
        Private m_CultureInfo As String = ""
        Private CurrentUICultureRef As System.Globalization.CultureInfo
        Private CurrentCultureRef As System.Globalization.CultureInfo

        Public Overloads Function GetManager() As AResourcesControl.CultureManager
            ' Returns Nothing until one of the other overloads has built a manager.
            GetManager = m_ResControl
        End Function

        Public Overloads Function GetManager(ByVal Lang As Long) As AResourcesControl.CultureManager

            ' The number and the name are tracked separately, so after GetManager(2) and then
            ' GetManager("fr-FR"), a second GetManager(2) matches the stored 2 and returns the
            ' "fr-FR" manager.
            If Lang <> m_Language Then
                m_Language = Lang
                GetManager = ReGetManager(Lang)
            Else
                If m_ResControl Is Nothing Then
                    m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, Lang)
                    If Not m_ResControl.Loaded Then
                        ' This fallback constructs a new manager for language 1, whereas
                        ' ReGetManager sets Language to 1 on the same object and calls Load.
                        m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, 1)
                    End If
                End If
                GetManager = m_ResControl
            End If
        End Function

        Public Function ReGetManager(ByVal Lang As Long) As AResourcesControl.CultureManager

            ' Always builds a fresh manager, replacing whatever was cached, whichever key produced
            ' it.
            m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, Lang)
            If Not m_ResControl.Loaded Then
                m_ResControl.Language = 1
                m_ResControl.Load()
            End If
            ReGetManager = m_ResControl

        End Function

        Public Overloads Function GetManager(ByVal CultureInfoName As String) As AResourcesControl.CultureManager

            ' Under text comparison "EN-us" equals "en-US", so differing case does not trigger a
            ' rebuild.
            If CultureInfoName <> m_CultureInfo Then
                m_CultureInfo = CultureInfoName
                GetManager = ReGetManager(CultureInfoName)
            Else
                If m_ResControl Is Nothing Then
                    m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, CultureInfoName)
                    If Not m_ResControl.Loaded Then
                        m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, "en-US")
                    End If
                End If
                GetManager = m_ResControl
            End If
        End Function

        Public Function ReGetManager(ByVal CultureInfoName As String) As AResourcesControl.CultureManager
            m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, CultureInfoName)
            If Not m_ResControl.Loaded Then
                m_ResControl = New AResourcesControl.CultureManager(System.Reflection.Assembly.GetExecutingAssembly, "en-US")
            End If
            ReGetManager = m_ResControl
        End Function

        Public ReadOnly Property UserCurrentCulture() As System.Globalization.CultureInfo
            Get
                If CurrentCultureRef Is Nothing Then
                    Try
                        ' Read once and cached; if the CultureInfo constructor throws for the
                        ' LCID, the thread's current culture is used.
                        CurrentCultureRef = New System.Globalization.CultureInfo(GetSystemDefaultLCID)
                    Catch
                        CurrentCultureRef = System.Threading.Thread.CurrentThread.CurrentCulture
                    End Try
                End If
                UserCurrentCulture = CurrentCultureRef
            End Get
        End Property

        Public ReadOnly Property UserCurrentUICulture() As System.Globalization.CultureInfo
            Get
                If CurrentUICultureRef Is Nothing Then
                    Try
                        CurrentUICultureRef = New System.Globalization.CultureInfo(GetSystemDefaultLCID)
                    Catch
                        CurrentUICultureRef = System.Threading.Thread.CurrentThread.CurrentUICulture
                    End Try
                End If
                UserCurrentUICulture = CurrentUICultureRef
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Win32 call returning the system default locale identifier, passed straight to CultureInfo
    ''' above.
    ''' </summary>
    Public Declare Function GetSystemDefaultLCID Lib "kernel32.dll" () As Integer

End Module
