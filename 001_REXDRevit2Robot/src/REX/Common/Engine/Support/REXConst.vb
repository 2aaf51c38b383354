Namespace Global.REX.Common.Engine.Support
''' <summary>
''' Contains constants that must be referenced by all the REX projects dealing with a specific version of REX.
''' </summary>
Public Class REXConst
    ''' <summary>
    ''' REXEnvironment uses this to pick which install folders it resolves paths from.
    ''' </summary>
    Public Const REX_DedicatedVersionName As String = "2027"

    '*** BETA versione validity post
    Dim validity As Date = #5/31/2019#
    ''' <summary>
    ''' {0} takes the date and {1} takes the name.
    ''' </summary>
    Const validityText As String = "The Beta version of Extensions {1} has expired on {0}"

    '*************************************************************************
    ' REVIT BASIC NAMES
    '*************************************************************************
    Public Const REX_RevitName As String = "Revit"
    Public Const REX_RevitSubNameStructure As String = "Structure"
    Public Const REX_RevitSubNameArchitecture As String = "Architecture"
    Public Const REX_RevitSubNameMEP As String = "MEP"
    Public Const REX_RevitSubNameOneBox As String = ""

    '*************************************************************************
    ' Check validity
    '*************************************************************************
    Public Function CheckValidity() As Boolean

        Dim bFree As Boolean = True

        Return bFree
    End Function

End Class
End Namespace
