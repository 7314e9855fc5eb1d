' Console entry point that runs OCR on one image file for a job and records the outcome in the
' Jobs table. The arguments are the job GUID, the file name, the catalog ID and an optional first
' page number. If any of the first three is missing, Main returns without logging or touching the
' database. OmniPage.ProcessDocument does the recognition and the progress writes, and its result
' decides the final status set here. Each UpdateJob opens its own DBLayer and disposes its
' connection before returning.
Imports LiveDBLayer
Module OCRJPG
    Sub Main()
        Dim strJobGUID As String
        Dim strFileName As String
        Dim strCatalogID As String

        Dim intPageNo As Integer

        Try
            If My.Application.CommandLineArgs.Count > 0 Then
                strJobGUID = My.Application.CommandLineArgs.Item(0)
            Else
                Exit Sub
            End If

            If My.Application.CommandLineArgs.Count > 1 Then
                strFileName = My.Application.CommandLineArgs.Item(1)
            Else
                Exit Sub
            End If

            If My.Application.CommandLineArgs.Count > 2 Then
                strCatalogID = My.Application.CommandLineArgs.Item(2)
            Else
                Exit Sub
            End If

            If My.Application.CommandLineArgs.Count > 3 Then
                ' The argument string converts implicitly to Integer, so a non-numeric value
                ' throws. The Catch below only logs it, and the job row is left unchanged.
                intPageNo = My.Application.CommandLineArgs.Item(3)
            Else
                intPageNo = 1
            End If

            Call LogEntry(strCatalogID, LogLevel.LowLevelLog)

            ' ProcessDocument returns True on success, so Not turns that into IsError: success
            ' writes 'Finished' and any caught failure writes 'Error'.
            Call UpdateJob(strJobGUID, Not OmniPage.ProcessDocument(strJobGUID, strFileName, strCatalogID, intPageNo))

        Catch ex As Exception
            Call LogEntry("Main - " & ex.Message, LogLevel.LowLevelLog)
        End Try
    End Sub

    ''' <summary>
    ''' Writes page and percent progress for the job. For example, CurrentSection 3 of TotalSections
    ''' 8 gives 37.5, and zero sections gives 0 instead of dividing by zero.
    ''' </summary>
    Private Sub UpdateJob(ByVal JobGUID As String, ByVal PageNo As Integer, ByVal CurrentSection As Integer, ByVal TotalSections As Integer)
        Dim objDBLayer As DBLayer
        Dim strSQL As String
        Dim intPercent As Single

        objDBLayer = New DBLayer

        If TotalSections > 0 Then
            intPercent = ((CurrentSection / TotalSections) * 100)
        Else
            intPercent = 0
        End If

        strSQL = "UPDATE Jobs SET CurrentPage = " & PageNo & ", LastAccessed = " & LiveServerADO.GetValueString(Now()) & ", StatusPercent = " & intPercent.ToString & " WHERE GUID = " & LiveServerADO.GetValueString(JobGUID)

        If objDBLayer.ExecuteQuery(strSQL) = False Then
            Call LogEntry("Unable to Execute Query " & strSQL, LogLevel.LowLevelLog)
        End If

        If Not objDBLayer.Connection Is Nothing Then
            objDBLayer.Connection.Dispose()
        End If

        objDBLayer = Nothing
    End Sub

    Private Sub UpdateJob(ByVal JobGUID As String, ByVal IsError As Boolean)
        Dim objDBLayer As DBLayer
        Dim strSQL As String
        Dim strStatus As String

        objDBLayer = New DBLayer

        If IsError = False Then
            strStatus = "'Finished'"
        Else
            strStatus = "'Error'"
        End If

        ' StatusPercent is set to 100 for both outcomes, so only Status tells a finished job from
        ' a failed one.
        strSQL = "UPDATE Jobs SET LastAccessed = " & LiveServerADO.GetValueString(Now()) & ", Status = " & strStatus & ",  StatusPercent = 100 WHERE GUID = " & LiveServerADO.GetValueString(JobGUID)
        Try
            If objDBLayer.ExecuteQuery(strSQL) = False Then
                Call LogEntry("Unable to Execute Query " & strSQL, LogLevel.LowLevelLog)
            End If

            If Not objDBLayer.Connection Is Nothing Then
                objDBLayer.Connection.Dispose()
            End If
        Catch ex As Exception
            Call LogEntry("Update Job (finish) - " & ex.Message, LogLevel.LowLevelLog)
        End Try

        objDBLayer = Nothing
    End Sub

End Module
