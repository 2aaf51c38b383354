' Removes reinforcement-area data from a Revit structural column or beam. The matching helper for
' each category is created on first use and kept in a field for later calls.
Imports RevitPersistent = Autodesk.Revit.DB
Imports RevitApplication = Autodesk.Revit.ApplicationServices
Imports REXRevitStructural = REX.Reinforcement.ReinfAreas


Friend Class clTheoreticalReinforcement

#Region "Member variables"
    'Beam theoretical reinforcement class
    Private ReinfAreasBeam As REXRevitStructural.REXReinfAreasBeam = Nothing
    'Column (walls)
    Private ReinfAreasColumn As REXRevitStructural.REXReinfAreasColumn = Nothing
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Only structural columns and structural framing are handled; other categories are ignored.
    ''' Any exception, for example when the id does not resolve to a family instance, is logged as a
    ''' warning and swallowed, so callers never see the failure.
    ''' </summary>
    Public Sub DeleteOldReinforcementAreasFromFamilyInstance(elementId As Autodesk.Revit.DB.ElementId)
        Try
            Dim FamilyInstance As RevitPersistent.FamilyInstance
            FamilyInstance = RevitUtl.TheRevitDocument.GetElement(elementId)

            'delete area reinforcement
            If RevitCategories.IsRevitCategory(FamilyInstance.Category, RevitPersistent.BuiltInCategory.OST_StructuralColumns) Then
                ' The helper is created from the Revit application only when missing, then cached
                ' in the field so repeated deletions reuse it.
                If ReinfAreasColumn Is Nothing Then
                    ReinfAreasColumn = New REXRevitStructural.REXReinfAreasColumn(RevitUtl.TheRevitCommandData.Application.Application)
                End If
                If Not ReinfAreasColumn Is Nothing Then ReinfAreasColumn.RemoveFromHost(FamilyInstance)
            ElseIf RevitCategories.IsRevitCategory(FamilyInstance.Category, RevitPersistent.BuiltInCategory.OST_StructuralFraming) Then
                If ReinfAreasBeam Is Nothing Then
                    ReinfAreasBeam = New REXRevitStructural.REXReinfAreasBeam(RevitUtl.TheRevitCommandData.Application.Application)
                End If
                If Not ReinfAreasBeam Is Nothing Then ReinfAreasBeam.RemoveFromHost(FamilyInstance)
            End If

        Catch ex As Exception
            Trace.TraceWarning("Exception on removing old Reinforcement Areas. Element: " & elementId.ToString)
        End Try

    End Sub

#End Region

#Region "New and dispose"
    Public Sub New()
        ReinfAreasBeam = Nothing
        ReinfAreasColumn = Nothing
        ReinfAreasBeam = Nothing
        ReinfAreasColumn = Nothing
    End Sub
#End Region

End Class
