' Sorts an IQueryable by a property named at run time. It builds the lambda p => p.Property and
' wraps it in a call to Queryable.OrderBy or OrderByDescending, so the query provider translates
' the sort just as it would a compiled lambda.
Imports System.Linq.Expressions
Imports System.Reflection

Namespace BELREDOR.CALTANIA.Helpers
    Public Module QueryableExtension

        <System.Runtime.CompilerServices.Extension>
        Public Function OrderBy(Of T)(ByVal source As IQueryable(Of T), ByVal propertyName As String, ByVal asc As Boolean) As IQueryable(Of T)
            Dim entityType = GetType(T)
            ' The lookup is case-sensitive, and it returns Nothing for unknown names or fields,
            ' which makes MakeMemberAccess throw.
            Dim propInfo = entityType.GetProperty(propertyName)
            Dim parameter = Expression.Parameter(entityType, "p")
            Dim propertyAccess = Expression.MakeMemberAccess(parameter, propInfo)
            Dim orderByExp = Expression.Lambda(propertyAccess, parameter)
            ' The generic arguments are the entity type and the property's type, so the call
            ' matches Queryable's two-parameter OrderBy.
            Dim resultExp = Expression.[Call](GetType(Queryable), If(asc, "OrderBy", "OrderByDescending"), New Type() {entityType, propInfo.PropertyType}, source.Expression, Expression.Quote(orderByExp))
            Return source.Provider.CreateQuery(Of T)(resultExp)
        End Function
    End Module
End Namespace
