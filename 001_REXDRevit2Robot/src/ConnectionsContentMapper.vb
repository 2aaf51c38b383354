' Converts steel-connection content names between a general key/value form and the Revit and Robot
' contexts, with case-insensitive string comparisons. ConvertContextToGeneral turns a name into a
' pair of name and database name, creating a Revit material for system materials.
' ConvertGeneralToContext unpacks such a pair back into a name and returns the database through
' dbName. For section content it reads or switches the current Robot profile database held by
' TheRobotProjectPreferences.
Option Compare Text

#Region "Imports"

Imports Autodesk.Revit.DB
Imports RobotOM
Imports SMX.RSA
Imports SMX.RvtNewAM.Entities.Global
Imports REX.Common

#End Region ' Imports


Friend Class ConnectionsContentMapper
    Implements API.Steel.IContentConverter

    ''' <summary>
    ''' Passes converter messages to the transfer log at the given level.
    ''' </summary>
    Public Sub AddConversionInfo(ByVal level As Integer, ByVal msg As String) Implements API.Steel.IContentConverter.AddConversionInfo
        Call TransferEpilog.Log(level, msg)
    End Sub

    Public Function ConvertContextToGeneral(ByVal context As API.Steel.ESteelConnectionContext, ByVal contentType As API.Steel.EContentType, ByVal contentContextName As String, ByVal dbName As String) As Object Implements API.Steel.IContentConverter.ConvertContextToGeneral

        Select Case context

            Case API.Steel.ESteelConnectionContext.SC_CONTEXT_SYSTEM

                Select Case contentType

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_MATERIAL

                        Dim strCreatedMaterial As String

                        Dim InMaterial As Material = Nothing
                        strCreatedMaterial = Materials.CreateRevitMaterial(contentContextName, InMaterial, False)

                        ' A blank result from material creation leaves the original name in the
                        ' returned pair.
                        If Trim(strCreatedMaterial) <> "" Then
                            Return New KeyValuePair(Of String, String)(strCreatedMaterial, dbName)
                        End If

                End Select

        End Select

        ' Any case not handled above returns the incoming name and database unchanged.
        Return New KeyValuePair(Of String, String)(contentContextName, dbName)

    End Function

    Public Function ConvertGeneralToContext(ByVal context As API.Steel.ESteelConnectionContext, ByVal contentType As API.Steel.EContentType, ByVal generalContent As Object, ByRef dbName As String) As String Implements API.Steel.IContentConverter.ConvertGeneralToContext

        ' Any failing statement is skipped and execution goes on, so a failed key or value read
        ' leaves kval with empty parts.
        On Error Resume Next


        Dim kval As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)(generalContent.key, generalContent.value)

        Select Case context

            Case API.Steel.ESteelConnectionContext.SC_CONTEXT_PROJECT_CONFIGURATION

                ConvertGeneralToContext = kval.Key
                dbName = ""
                If Not kval.Value Is Nothing Then
                    dbName = kval.Value
                End If

                Select Case contentType

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_MATERIAL

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_PROFILE

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_FULL, _
                         API.Steel.EContentType.SC_CONTENT_TYPE_SECTION

                        ' An empty database name falls back to the current Robot profile database.
                        If dbName = "" Then dbName = TheRobotProjectPreferences.GetCurrentDatabase(RobotOM.IRobotDatabaseType.I_DBT_PROFILE)
                        Exit Function

                End Select

            Case API.Steel.ESteelConnectionContext.SC_CONTEXT_SYSTEM

                ConvertGeneralToContext = kval.Key

                Select Case contentType

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_FULL, _
                         API.Steel.EContentType.SC_CONTENT_TYPE_SECTION

                        ' For example, "  EURO " becomes "EURO.xml". Because comparison ignores
                        ' case, "EURO.XML" gets no second suffix.
                        dbName = Trim(kval.Value)
                        If Right(dbName, 4) <> ".xml" Then dbName = dbName & ".xml"

                        ' A blank value gives just ".xml", which leaves the current database
                        ' unchanged.
                        If dbName <> ".xml" Then

                            ' The Robot profile database is changed only when it differs from the
                            ' requested one.
                            If dbName <> TheRobotProjectPreferences.GetCurrentDatabase(RobotOM.IRobotDatabaseType.I_DBT_PROFILE) Then

                                TheRobotProjectPreferences.SetCurrentDatabase(RobotOM.IRobotDatabaseType.I_DBT_PROFILE, dbName)

                            End If

                        End If

                        Exit Function

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_MATERIAL

                        Dim MName As String = Revit2Robot.MapRevitMaterName(ConvertGeneralToContext, 1)
                        ' The mapped Robot material name replaces the key unless the mapping is
                        ' blank.
                        If Trim(MName) <> "" Then ConvertGeneralToContext = MName
                        dbName = ""
                        Exit Function

                    Case API.Steel.EContentType.SC_CONTENT_TYPE_PROFILE

                End Select


        End Select

        ' Profiles, and project-configuration materials, return the key and the value as given,
        ' with a missing value becoming an empty database name.
        ConvertGeneralToContext = kval.Key
        If Not kval.Value Is Nothing Then
            dbName = kval.Value
        Else
            dbName = ""
        End If

    End Function

End Class
