' A List(Of T) that holds one page taken from an IQueryable, along with paging counts. Each
' constructor takes a 1-based page number and stores it 0-based in PageIndex. It then counts the
' whole source, works out TotalPages by ceiling division, and appends only that page's Skip/Take
' slice. The second constructor also returns the count through a ByRef argument. The setters are
' private, so only the constructors set these values.
Imports System.Linq.Expressions

Namespace BELREDOR.CALTANIA.Helpers
    Public Class PaginatedList(Of T)
        Inherits List(Of T)
        Public Property PageIndex() As Integer
            Get
                Return m_PageIndex
            End Get
            Private Set(ByVal value As Integer)
                m_PageIndex = value
            End Set
        End Property
        Private m_PageIndex As Integer
        Public Property PageSize() As Integer
            Get
                Return m_PageSize
            End Get
            Private Set(ByVal value As Integer)
                m_PageSize = value
            End Set
        End Property
        Private m_PageSize As Integer
        Public Property TotalCount() As Integer
            Get
                Return m_TotalCount
            End Get
            Private Set(ByVal value As Integer)
                m_TotalCount = value
            End Set
        End Property
        Private m_TotalCount As Integer
        Public Property TotalPages() As Integer
            Get
                Return m_TotalPages
            End Get
            Private Set(ByVal value As Integer)
                m_TotalPages = value
            End Set
        End Property
        Private m_TotalPages As Integer

        Public Sub New(ByVal source As IQueryable(Of T), ByVal pageIndex__1 As Integer, ByVal pageSize__2 As Integer)
            ' Page 3 with size 10 gives PageIndex 2, so 20 rows are skipped and 10 are taken.
            PageIndex = pageIndex__1 - 1
            PageSize = pageSize__2
            TotalCount = source.Count()
            ' With 25 rows and size 10, 2.5 rounds up to 3 pages. PageSize must be positive,
            ' because zero gives a non-finite quotient that CInt cannot convert.
            TotalPages = CInt((Math.Ceiling(CDbl(TotalCount) / PageSize)))

            ' The source is queried twice, once for Count and once here. Entity Framework needs
            ' ordered input before Skip, for example from QueryableExtension.OrderBy.
            Me.AddRange(source.Skip(PageIndex * PageSize).Take(PageSize))
        End Sub

        Public Sub New(ByVal source As IQueryable(Of T), ByVal pageIndex__1 As Integer, ByVal pageSize__2 As Integer, ByRef totalCount__3 As Integer)
            PageIndex = pageIndex__1 - 1
            PageSize = pageSize__2
            TotalCount = source.Count()
            TotalPages = CInt((Math.Ceiling(CDbl(TotalCount) / PageSize)))

            ' Gives the caller the total row count without reading the TotalCount property.
            totalCount__3 = TotalCount

            Me.AddRange(source.Skip(PageIndex * PageSize).Take(PageSize))
        End Sub
    End Class

End Namespace
