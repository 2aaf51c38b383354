Module SectionNames

    Sub ShowUpdateLog()


        If TheRevitJournal.UserInteraction() Then

            ' The section check runs only in a 32-bit process and only when the journal allows
            ' user interaction.
            If IntPtr.Size = 4 Then
                AllSectionsFound()
            End If


        End If

        '05/08/2008 - goes here to be aware of new rst added during r->r conversion and/or
        '             added by user in Robot
        StoreRobotSuperBars()

        If Not m_UpdateFromPartialSend Then
            If TheUpdateOptions.Selection = 0 Then
                RobotMerge.UpdateLinkedRtdFile()
            End If
        End If

        If TheUpdateOptions.ShowModified Then
            SetRevitSelection()
        End If

    End Sub

End Module
