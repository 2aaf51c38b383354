' Turns values from the SMX transfer library into user-facing text taken from the project's
' resources. A set of shared GetText overloads is selected by argument type, and each is a Select
' Case lookup. For values it does not list, an overload falls back to an empty string, the enum's
' ToString, or the type's Name. The TransferActionMessage overload builds on the action-kind and
' table overloads, joining their text with the message's native ids into one transfer-error line.
Option Strict Off
Public Class Smx2TextTranslator

    ''' <summary>
    ''' Gives the progress label for a message origin; any origin other than a Robot modification or
    ''' a Revit simulation yields an empty string rather than the enum name.
    ''' </summary>
    Public Shared Function GetText(origin As Autodesk.SMX.Core.MessageOriginContext) As String

        Dim Result As String

        Select Case origin
            Case Autodesk.SMX.Core.MessageOriginContext.RobotModification
                Result = My.Resources.R2R_ProgRobot
            Case Autodesk.SMX.Core.MessageOriginContext.RevitSimulation
                Result = My.Resources.R2R_ProgRevit
            Case Else
                Result = ""
        End Select

        Return Result

    End Function


    ''' <summary>
    ''' Maps the two listed export warnings to resource text; every other export message type
    ''' returns an empty string, unlike the enum overloads below that fall back to the value's name.
    ''' </summary>
    Public Shared Function GetText(type As Autodesk.SMX.Core.ExportMessage.ExportMessageType) As String

        Dim Result As String

        Select Case type
            Case Autodesk.SMX.Core.ExportMessage.ExportMessageType.SomeLoadTypesNotSupported
                Result = My.Resources.R2R_SomeLoadTypesNotSupported
            Case Autodesk.SMX.Core.ExportMessage.ExportMessageType.SomeElementsPinned
                Result = My.Resources.R2R_SomeElementsPinned
            Case Else
                Result = ""
        End Select

        Return Result

    End Function


    ''' <summary>
    ''' Gives the plural progress label for an SMX schema element type. Each Case compares Type
    ''' objects for exact equality, not inheritance, so an unlisted subclass falls through to its
    ''' bare Name even if its base, such as Load, has a case.
    ''' </summary>
    Public Shared Function GetText(type As Type) As String

        Dim Result As String

        Select Case type
            Case GetType(Autodesk.SMX.Core.Schema.AreaLoad)
                Result = My.Resources.R2R_ProgAreaLoads
            Case GetType(Autodesk.SMX.Core.Schema.AreaSupport)
                Result = My.Resources.R2R_ProgAreaSupports
            Case GetType(Autodesk.SMX.Core.Schema.AreaSupportType)
                Result = My.Resources.R2R_ProgAreaSupportTypes
            Case GetType(Autodesk.SMX.Core.Schema.Bar)
                Result = My.Resources.R2R_ProgBars
            Case GetType(Autodesk.SMX.Core.Schema.Level)
                Result = My.Resources.R2R_ProgLevels
            Case GetType(Autodesk.SMX.Core.Schema.LineLoad)
                Result = My.Resources.R2R_ProgLineLoads
            Case GetType(Autodesk.SMX.Core.Schema.LineSupport)
                Result = My.Resources.R2R_ProgLineSupports
            Case GetType(Autodesk.SMX.Core.Schema.LineSupportType)
                Result = My.Resources.R2R_ProgLineSupportTypes
            Case GetType(Autodesk.SMX.Core.Schema.LoadCase)
                Result = My.Resources.R2R_ProgLoadCases
            Case GetType(Autodesk.SMX.Core.Schema.LoadCombination)
                Result = My.Resources.R2R_ProgLoadCombinations
            Case GetType(Autodesk.SMX.Core.Schema.Node)
                Result = My.Resources.R2R_ProgNodes
            Case GetType(Autodesk.SMX.Core.Schema.Panel)
                Result = My.Resources.R2R_ProgPanels
            Case GetType(Autodesk.SMX.Core.Schema.PointLoad)
                Result = My.Resources.R2R_ProgPointLoads
            Case GetType(Autodesk.SMX.Core.Schema.PointSupport)
                Result = My.Resources.R2R_ProgPointSupports
            Case GetType(Autodesk.SMX.Core.Schema.PointSupportType)
                Result = My.Resources.R2R_ProgPointSupportTypes
            Case GetType(Autodesk.SMX.Core.Schema.RigidLink)
                Result = My.Resources.R2R_ProgRigidLinks
            Case GetType(Autodesk.SMX.Core.Schema.Load)
                Result = My.Resources.R2R_ProgGeneralLoads
            Case Else
                ' Name carries no namespace, so an unlisted schema class still shows short
                ' readable text.
                Result = type.Name
        End Select

        Return Result

    End Function


    ''' <summary>
    ''' Verb text for a transfer action; any kind other than delete, insert and update shows the
    ''' enum member's own name.
    ''' </summary>
    Public Shared Function GetText(actionKind As Autodesk.SMX.Core.TransferAction.ActionKind) As String

        Dim Result As String

        Select Case actionKind
            Case Autodesk.SMX.Core.TransferAction.ActionKind.akDelete
                Result = My.Resources.R2R_LogOperationDelete
            Case Autodesk.SMX.Core.TransferAction.ActionKind.akInsert
                Result = My.Resources.R2R_LogOperationInsert
            Case Autodesk.SMX.Core.TransferAction.ActionKind.akUpdate
                Result = My.Resources.R2R_LogOperationUpdate
            Case Else
                Result = actionKind.ToString()
        End Select

        Return Result

    End Function


    ''' <summary>
    ''' Reuses the same labels as the Type overload for the tables listed here; any other table
    ''' shows the raw enum member name.
    ''' </summary>
    Public Shared Function GetText(table As Autodesk.SMX.Core.ETable) As String

        Dim Result As String

        Select Case table
            Case Autodesk.SMX.Core.ETable.tb_AREA_SUPPORTS
                Result = My.Resources.R2R_ProgAreaSupports
            Case Autodesk.SMX.Core.ETable.tb_BARS
                Result = My.Resources.R2R_ProgBars
            Case Autodesk.SMX.Core.ETable.tb_LEVELS
                Result = My.Resources.R2R_ProgLevels
            Case Autodesk.SMX.Core.ETable.tb_LINE_SUPPORTS
                Result = My.Resources.R2R_ProgLineSupports
            Case Autodesk.SMX.Core.ETable.tb_LOADCASES
                Result = My.Resources.R2R_ProgLoadCases
            Case Autodesk.SMX.Core.ETable.tb_LOADS_COMBINATION
                Result = My.Resources.R2R_ProgLoadCombinations
            Case Autodesk.SMX.Core.ETable.tb_NODES
                Result = My.Resources.R2R_ProgNodes
            Case Autodesk.SMX.Core.ETable.tb_PANELS
                Result = My.Resources.R2R_ProgPanels
            Case Autodesk.SMX.Core.ETable.tb_POINT_SUPPORTS
                Result = My.Resources.R2R_ProgPointSupports
            Case Autodesk.SMX.Core.ETable.tb_RIGID_LINKS
                Result = My.Resources.R2R_ProgRigidLinks
            Case Autodesk.SMX.Core.ETable.tb_GENLOADS
                Result = My.Resources.R2R_ProgGeneralLoads
            Case Else
                Result = table.ToString()
        End Select

        Return Result

    End Function


    ''' <summary>
    ''' Builds one log line for a failed transfer action: the error prefix, then the verb and table
    ''' text from the overloads above, then the native ids. For example, an insert into tb_NODES
    ''' whose IncomingNativeIds is "12" reads as prefix, ": ", insert text, " ", nodes text, " 12".
    ''' </summary>
    Public Shared Function GetText(message As Autodesk.SMX.Core.TransferActionMessage) As String

        Dim Action As String = Nothing

        Action = GetText(message.Action.Kind) & " " & GetText(message.Action.AffectedTable)

        Dim ElementId As String = ""
        ' Picks the id list by kind: a delete shows only the base ids, an insert only the incoming
        ' ids, and an update shows incoming then base joined by an arrow. Any other kind leaves
        ' ElementId empty, so the line ends with a trailing space.
        Select Case message.Action.Kind
            Case Autodesk.SMX.Core.TransferAction.ActionKind.akDelete
                ElementId = message.BaseNativeIds
            Case Autodesk.SMX.Core.TransferAction.ActionKind.akInsert
                ElementId = message.IncomingNativeIds
            Case Autodesk.SMX.Core.TransferAction.ActionKind.akUpdate
                ElementId = message.IncomingNativeIds & " -> " & message.BaseNativeIds
        End Select

        Return My.Resources.R2R_Error_WhileTransfer & ": " & Action & " " & ElementId

    End Function


End Class
