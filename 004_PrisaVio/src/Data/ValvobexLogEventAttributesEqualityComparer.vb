Namespace Data
    ''' <summary>
    ''' Two events are equal when every attribute a merge carries over matches: type, paid state,
    ''' exclusion, operator, worksite and client. Times and comments are not compared. Text is
    ''' compared as VB does, so Nothing equals an empty string.
    ''' </summary>
    Public Class ValvobexLogEventAttributesEqualityComparer
        Implements IEqualityComparer(Of ValvobexLogDatabaseEventViewModel)

        Public Overloads Function Equals(x As ValvobexLogDatabaseEventViewModel, y As ValvobexLogDatabaseEventViewModel) As Boolean Implements IEqualityComparer(Of ValvobexLogDatabaseEventViewModel).Equals
            Return x.EventType = y.EventType AndAlso Nullable.Equals(x.IsApproved, y.IsApproved) AndAlso
                x.ValvobexLogEvent.IsExcluded = y.ValvobexLogEvent.IsExcluded AndAlso
                x.Operator = y.Operator AndAlso x.Worksite = y.Worksite AndAlso x.Client = y.Client
        End Function

        Public Overloads Function GetHashCode(obj As ValvobexLogDatabaseEventViewModel) As Integer Implements IEqualityComparer(Of ValvobexLogDatabaseEventViewModel).GetHashCode
            Return (If(obj.EventType, ""), obj.IsApproved, obj.ValvobexLogEvent.IsExcluded, If(obj.Operator, ""), If(obj.Worksite, ""), If(obj.Client, "")).GetHashCode()
        End Function
    End Class
End Namespace
