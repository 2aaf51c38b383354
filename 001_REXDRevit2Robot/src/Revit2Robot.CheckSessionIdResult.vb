Option Explicit On
Option Infer Off

Partial Module Revit2Robot

    ''' <summary>
    ''' Results of the check of the IDs against latest RST
    ''' </summary>
    Public Enum CheckSessionIdResult
        ''' <summary>
        ''' Values are implicit, numbered 0 to 4 in this order, so reordering changes them, and
        ''' an unset variable reads as LatestMatchInRST.
        ''' </summary>
        LatestMatchInRST    'Last ID in RSA matches the one, which was used to create latest available RST 
        OlderMatchInRST     'Last ID in RSA matches the one, which was used to create older than latest available RST 
        NoMatchInRST        'Last ID in RSA does not match any of IDs used to create RSTs 
        NoIdInRSA           'RSA does not contain any session ID 
        NoIdsInRST          'No useable session ID was found in available RSTs 
    End Enum

End Module
