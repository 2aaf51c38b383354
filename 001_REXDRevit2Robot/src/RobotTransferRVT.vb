' Moves structural data between a Revit document and SMX XML in both directions. The import path
' parses the XML, imports it into the document and runs RSA2RST, all inside one transaction. The
' export path either writes the document out as SMX XML or, in epilog mode, runs RST2RSA instead.
' Both public entry points initialize an SMXAssemblyResolver before calling their private workers.
Imports Autodesk.SMX
Imports Autodesk.SMX.Core
Imports REX.DRevit2Robot.TransferEpilog
Imports REX.Foundation
Imports Autodesk.SMX.RvtNewAM

Public Class RobotTransferRVT

    ''' <summary>
    ''' Returns False when the import reports anything other than Success. Exceptions are rethrown
    ''' after rollback, so True means the transaction was committed.
    ''' </summary>
    Private Shared Function _RunTransferRVT(ByVal doc As Autodesk.Revit.DB.Document, strSMX As String, strTransferSettings As String, observer As IObserver) As Boolean
        Dim model As Model = Autodesk.SMX.Core.Model.ImportFromXmlString(strSMX)
        Using importer As New SMXImporter(model, doc, observer)

            Dim t As Autodesk.Revit.DB.Transaction = New Autodesk.Revit.DB.Transaction(doc)
            t.SetName("RobotTransferRVT")
            t.Start()
            Try
                Dim eTransferResult As Autodesk.SMX.Core.ETransferResult = importer.ImportFromSMX(Nothing, UpdateAspectSelection.LoadFromRegistry())
                If eTransferResult = ETransferResult.Success Then
                    ' The settings and RSA2RST run only after a successful import and inside the
                    ' same transaction, so their changes commit or roll back with the imported
                    ' elements.
                    OptionsRSA2RST(strTransferSettings)
                    RSA2RST(True, doc, observer)
                    t.Commit()
                Else
                    t.RollBack()
                    Return False
                End If
            Catch e As Exception
                ' Rolling back before rethrowing keeps partial imports out of the document.
                t.RollBack()
                Throw
            End Try
        End Using
        Return True
    End Function

    Private Shared Function _RunTransferRSA(ByVal doc As Autodesk.Revit.DB.Document, strTransferSettings As String, observer As IObserver, isEpilog As Boolean) As String
        ' In epilog mode the document is not exported, and the caller gets an empty string instead
        ' of XML.
        If isEpilog Then
            OptionsRSA2RST(strTransferSettings)
            RST2RSA(True, doc, observer)
            Return ""    'nic
        End If
        Dim smxStr As String
        Using exporter As New SMXExporter(doc, observer)
            smxStr = exporter.ExportToSmx().ExportToXmlString
        End Using
        Return smxStr
    End Function

    Public Shared Function RunTransferRVT(ByVal doc As Autodesk.Revit.DB.Document, strSMX As String, transferSettings As String, observer As IObserver) As Boolean
        ' A new resolver is created and initialized on every call, before the worker does any SMX
        ' work.
        Dim resolver As New SMXAssemblyResolver()
        resolver.Initialize()
        Return _RunTransferRVT(doc, strSMX, transferSettings, observer)
    End Function

    Public Shared Function RunTransferRSA(ByVal doc As Autodesk.Revit.DB.Document, transferSettings As String, observer As IObserver, isEpilog As Boolean) As String
        Dim resolver As New SMXAssemblyResolver()
        resolver.Initialize()
        Return _RunTransferRSA(doc, transferSettings, observer, isEpilog)
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
End Class
