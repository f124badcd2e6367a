''' <summary>
''' Approval states a week can take, from not approved through to final.
''' </summary>
Public Enum DbWeekApprobation
NotApproved
ApprovalPending
Approved
[Final]
End Enum
