''' <summary>
''' Carries sync, start and end dates as plain strings. No format or ordering is enforced here, and
''' unset values stay null.
''' </summary>
Public Class EventDateArgs

    Public Sub New()
    End Sub


    Private _syncdate As String
    Public Property syncdate() As String
        Get
            Return _syncdate
        End Get
        Set(ByVal value As String)
            _syncdate = value
        End Set
    End Property


    Private _startdate As String
    Public Property startdate() As String
        Get
            Return _startdate
        End Get
        Set(ByVal value As String)
            _startdate = value
        End Set
    End Property

    Private _enddate As String
    Public Property enddate() As String
        Get
            Return _enddate
        End Get
        Set(ByVal value As String)
            _enddate = value
        End Set
    End Property
End Class
