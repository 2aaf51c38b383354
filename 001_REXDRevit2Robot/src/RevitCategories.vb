''' <summary>
''' Holds Revit category display names and numeric category ids, plus IsRevitCategory overloads that
''' test whether a category or id matches a given id. Each overload ends in a plain comparison of
''' two Long values, so callers can pass a Category, ElementIds, a BuiltInCategory or the constants
''' here interchangeably. CategoryIdFoundationSlabs and CategoryIdStructuralFoundations hold the
''' same id, so a test against either accepts the same elements.
''' </summary>
Friend Module RevitCategories
    'The following values were taken from the exported revit file 'json' 
    Public Const CategoryStructuralColumns As String = "Structural Columns"
    Public Const CategoryStructuralFraming As String = "Structural Framing"
    Public Const CategoryCurtainWallMullions As String = "Curtain Wall Mullions"
    Public Const CategoryWalls As String = "Walls"
    Public Const CategoryFloors As String = "Floors"
    Public Const CategoryStructuralFoundations As String = "Structural Foundations"
    Public Const CategoryProjectInformation As String = "Project Information"
    Public Const CategoryStructuralLoadCases As String = "Structural Load Cases"
    Public Const CategoryStructuralLoads As String = "Structural Loads"
    Public Const CategoryPointLoads As String = "Point Loads"
    Public Const CategoryLineLoads As String = "Line Loads"
    Public Const CategoryAreaLoads As String = "Area Loads"

    ''' <summary>
    ''' Ids are negative, as for Revit built-in categories, and are compared against
    ''' Category.Id.Value or ElementId.Value.
    ''' </summary>
    Public Const CategoryIdStructuralColumns As Long = -2001330
    Public Const CategoryIdStructuralFraming As Long = -2001320
    Public Const CategoryIdCurtainWallMullions As Long = -2000171
    Public Const CategoryIdWalls As Long = -2000011
    Public Const CategoryIdFloors As Long = -2000032
    Public Const CategoryIdFoundationSlabs As Long = -2001300
    Public Const CategoryIdStructuralFoundations As Long = -2001300
    Public Const CategoryIdProjectInformation As Long = -2003101
    Public Const CategoryIdStructuralLoadCases As Long = -2005210
    Public Const CategoryIdStructuralLoads As Long = -2005200
    Public Const CategoryIdPointLoads As Long = -2005201
    Public Const CategoryIdLineLoads As Long = -2005202
    Public Const CategoryIdAreaLoads As Long = -2005203
    Public Const CategoryIdStructuralConnections As Long = -2009030

    ''' <summary>
    ''' A Nothing category returns False instead of throwing; otherwise the result is True only when
    ''' its id value equals CategoryId.
    ''' </summary>
    Public Function IsRevitCategory(category As Autodesk.Revit.DB.Category, CategoryId As Long) As Boolean
        Dim bRetVal = False

        If category IsNot Nothing Then
            If category.Id.Value = CategoryId Then
                bRetVal = True
            End If
        End If

        IsRevitCategory = bRetVal
    End Function
    Public Function IsRevitCategory(id1 As Autodesk.Revit.DB.ElementId, id2 As Autodesk.Revit.DB.ElementId) As Boolean
        Return IsRevitCategory(id1.Value, id2.Value)
    End Function
    ''' <summary>
    ''' The enum's numeric value is widened to Long so it compares directly with ElementId.Value and
    ''' with the constants above.
    ''' </summary>
    Public Function IsRevitCategory(id1 As Autodesk.Revit.DB.ElementId, CategoryId2 As Autodesk.Revit.DB.BuiltInCategory) As Boolean
        Return IsRevitCategory(CLng(id1.Value), CLng(CategoryId2))
    End Function
    ''' <summary>
    ''' Every other overload, directly or indirectly, ends here in plain equality of two ids.
    ''' </summary>
    Public Function IsRevitCategory(CategoryId1 As Long, CategoryId2 As Long) As Boolean
        Dim bRetVal = False

        If CategoryId1 = CategoryId2 Then
            bRetVal = True
        End If

        IsRevitCategory = bRetVal
    End Function

End Module
