' Undoes a policy: ExecuteLocationUndo first calls PrepUndo to set the policy's last-status flag,
' stores the host in the shared aspHost field, then sends BriteRenPolicy.PolicyAction a Policy
' whose Value is "*UNDO*". Both methods log exceptions without rethrowing.
Imports LabTech.Interfaces

Public Class TW_Undo
    Public Shared aspHost As IServiceHost4

    Public Shared Sub ExecuteLocationUndo(policyObjectId As String, lthost As IServiceHost4)
        Try
            Logevent($"Policy ID to UNDO: {policyObjectId}")

            PrepUndo(policyObjectId)

            aspHost = lthost
            ' CInt throws on a non-numeric ID, which the Catch logs, so PolicyAction is skipped.
            Dim pol As New Policy With {
                .ID = CInt(policyObjectId),
                .Value = "*UNDO*"
            }
            BriteRenPolicy.PolicyAction(pol, aspHost)
        Catch ex As Exception
            Logevent($"TW_Undo threw exception: {ex.GetBaseException.ToString}- {ex.Message} Policy Object ID: {policyObjectId}")
        End Try
    End Sub

    Public Shared Sub PrepUndo(ByVal policyId As String)
        Try

            Logevent("Prep Undo")
            Dim polId = 0
            ' A failed parse leaves polId at 0, so "abc" or "0" returns before any status change.
            Integer.TryParse(policyId, polId)
            If polId = 0 Then
                Return
            End If

            BriteRenPolicy.SetLastPolicyStatus(polId, True)
        Catch ex As Exception
            Logevent($"PrepUndo threw exception: {ex.GetBaseException.ToString}- {ex.Message} Policy Object ID: {policyId}")
        End Try
    End Sub
End Class
