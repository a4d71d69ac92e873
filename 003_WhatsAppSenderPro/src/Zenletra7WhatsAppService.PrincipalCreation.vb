Partial Public NotInheritable Class Zenletra7WhatsAppService

    ''' <summary>
    ''' Creates the first principal of the current school session in three steps, each of which
    ''' throws when refused: the server grants the creation for the verified proof and operation id,
    ''' the account is committed locally under that grant (journal row LOCAL_COMMITTED), and the
    ''' server confirms it (FINALIZED). A failure after the local commit leaves the pending row for
    ''' FinalizePendingPrincipalCreation to confirm on the next attempt.
    ''' </summary>
    Public Shared Function CompletePendingPrincipalCreation(operationId As String, mobile As String, creationProof As String, fullName As String, userName As String, password As String) As Zenletra7PrincipalCompletionResult
        Dim completion As Zenletra7PrincipalCompletionResult = CompletePrincipalCreationOnServer(mobile, creationProof, operationId, fullName, userName, password)
        Dim jobTitle As String = If(completion.SchoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase), "مدير المجمع", "مدير المدرسة")
        SecurityManager.CreateFirstAdministratorWithServerAuthorization(Guid.Parse(operationId), completion.SchoolCode, fullName, userName, password, mobile, jobTitle)
        SecurityManager.FinalizePendingPrincipalCreation(completion.SchoolCode)
        completion.AdministratorCreated = True
        Return completion
    End Function

End Class
