' Defines data-transfer shapes for a group and the restriction links that belong to it. Group
' holds the group's settings. The Friend properties IRestrictionGroups and IHiddenGroups hold
' om_group_restriction model rows, and the public RestrictionGroups and HiddenGroups hold
' GroupRestriction objects. GroupRestrictionType supplies two string codes.
Namespace BELREDOR.CALTANIA.DTO
    Public Class GroupRestrictionType
        Public Const [DEFAULT] As String = ""
        Public Const HIDDEN As String = "H"
    End Class

    Public Class GroupRestriction

        Sub New()
            MyBase.New()

            ' Every string starts as String.Empty, so a new instance never has Nothing in these
            ' fields.
            TempID = String.Empty
            DisplayName = String.Empty
            Type = String.Empty
        End Sub

        Public Property RestrictionID() As Long
        Public Property GroupID() As Long
        Public Property RestrictionGroupID() As Long
        Public Property TempID() As String
        Public Property DisplayName() As String
        Public Property Type() As String
    End Class

    Public Class Group

        Sub New()
            MyBase.New()
            GroupName = String.Empty
            HideOffline = False
            BlockFile = False
            FilterType = String.Empty
            ' HideOffline, BlockFile and UpdatedDate get values here even though their types allow
            ' Nothing; CompanyID and the three flags below start as Nothing.
            UpdatedDate = #01/01/1900#
        End Sub

        Public Property GroupID() As Long
        Public Property GroupName() As String
        Public Property HideOffline() As System.Nullable(Of Boolean)
        Public Property BlockFile() As System.Nullable(Of Boolean)
        Public Property FilterType() As String
        Public Property CompanyID() As System.Nullable(Of Long)
        Public Property UpdatedDate() As System.Nullable(Of DateTime)
		Public Property RemoteDesktop() As System.Nullable(Of Boolean)
		Public Property VoiceChat() As System.Nullable(Of Boolean)
		Public Property VideoChat() As System.Nullable(Of Boolean)
		
        ''' <summary>
        ''' Friend scope keeps the raw model rows visible only inside this assembly.
        ''' </summary>
        Friend Property IRestrictionGroups() As IEnumerable(Of Model.om_group_restriction)
        Friend Property IHiddenGroups() As IEnumerable(Of Model.om_group_restriction)

		Public Property RestrictionGroups() As List(Of GroupRestriction)
		''' <summary>
		''' HiddenGroups is a field, not a property. Neither restriction list is created in the
		''' constructor, so both start as Nothing.
		''' </summary>
		Public HiddenGroups As List(Of GroupRestriction)

	End Class
End Namespace
