''' <summary>
''' A search: every condition must hold. No condition gives every row.
''' </summary>
Public Class FindExpression
    Public Property Conditions As New List(Of Criteria.Criterion)
End Class

Namespace Criteria
    Public Enum CriterionOperator
        Equal
        NotEqual
        Contains
        GreaterThan
        LessThan
    End Enum

    Public Class Criterion
        Public Property FieldName As String
        Public Property [Operator] As CriterionOperator
        Public Property Value As Object
    End Class
End Namespace
