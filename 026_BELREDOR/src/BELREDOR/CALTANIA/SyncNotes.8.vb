' Marks notes as deleted for one user and module, and later purges old deleted notes from the
' store. Both DeleteNoteByModule overloads share a flow. They load the matching live notes and
' give them all one new revision, the value from GetMaxRevision plus one. Then they save once.
' DeleteUnwantedNotes works per user id. It picks a revision threshold from each user's live and
' deleted notes and gathers deleted notes below it. It keeps only those last touched at least six
' months ago and removes them in a single save.
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA
Partial Friend Class SyncNotes

#Region "Member Variables"

#End Region

#Region "Notes"

    ''' <summary>
    ''' Soft-deletes the user's live start and due notes ("TS", "TD") of a task. Returns True only
    ''' when at least one note was marked.
    ''' </summary>
    Public Function DeleteNoteByModule(ByVal userId As Int64, ByVal moduleID As Int64) As Boolean

        Dim deleted As Boolean = False

        Using _context As ServerDbContext = New ServerDbContext(_connectionString)

            ' Takes the undeleted "TS" and "TD" notes of the user for this module only; other
            ' notes of the module, such as the user's own reminder ("TR"), stay.
            Dim notes As List(Of om_notes) = (From n In _context.om_notes
                                             Where n.user_id = userId AndAlso n.module_id = moduleID AndAlso (n.module_type = "TS" OrElse n.module_type = "TD") AndAlso n.is_deleted = False).ToList()

            ' If nothing matches, no revision is read, nothing is saved, and the method returns
            ' False.
            If Not notes Is Nothing AndAlso notes.Count > 0 Then

                ' The revision is read once before the loop, so every note marked in this call
                ' gets the same value, one above it.
                Dim revision As Int64 = GetMaxRevision(userId)

                For Each note In notes
                    note.last_modifiedby = userId
                    note.lastmodifieddate = Now
                    note.is_deleted = True
                    note.revision = revision + 1
                    ' Every change is queued first, so the single SaveChanges below writes all
                    ' marked notes together.
                    _context.Entry(note).State = Data.Entity.EntityState.Modified
                Next

                _context.SaveChanges()

                deleted = True

            End If

        End Using

        Return deleted

    End Function

    ''' <summary>
    ''' Matches the module type exactly.
    ''' </summary>
    Public Function DeleteNoteByModule(ByVal userId As Int64, ByVal moduleID As Int64, ByVal moduleType As String) As Boolean

        Dim deleted As Boolean = False

        Using _context As ServerDbContext = New ServerDbContext(_connectionString)

            ' Same flow as the first overload, but the filter uses whatever module type the caller
            ' passes instead of the fixed "TS"/"TD" pair.
            Dim notes As List(Of om_notes) = (From n In _context.om_notes
                                             Where n.user_id = userId AndAlso n.module_id = moduleID AndAlso n.module_type = moduleType AndAlso n.is_deleted = False).ToList()

            If Not notes Is Nothing AndAlso notes.Count > 0 Then

                ' As above, every note marked in this call shares one revision.
                Dim revision As Int64 = GetMaxRevision(userId)

                For Each note In notes
                    note.last_modifiedby = userId
                    note.lastmodifieddate = Now
                    note.is_deleted = True
                    note.revision = revision + 1
                    _context.Entry(note).State = Data.Entity.EntityState.Modified
                Next

                _context.SaveChanges()

                deleted = True

            End If

        End Using

        Return deleted

    End Function


    Public Sub DeleteUnwantedNotes()

        ' Any exception is passed to DebugLog.Write and swallowed, so callers never see a failure;
        ' nothing is removed unless SaveChanges is reached.
        Try


            Using _context As ServerDbContext = New ServerDbContext(_connectionString)

                ' Collects each distinct user id above Constant.DEFAULT_VALUE_INT_ZERO; notes at
                ' or below that value are handled separately after the loop.
                Dim users() As Integer = (From n In _context.om_notes
                                          Where n.user_id > Constant.DEFAULT_VALUE_INT_ZERO Select n.user_id).Distinct().ToArray()
                Dim notesToDelete As New List(Of om_notes)

                If Not users Is Nothing AndAlso users.Count > 0 Then

                    For Each userId In users
                        ' DefaultIfEmpty(-1) makes Max yield -1 instead of failing when the user
                        ' has no live notes; such a user is skipped entirely.
                        Dim revision As Int64 = (From n In _context.om_notes
                                                Where n.user_id = userId AndAlso n.is_deleted = False
                                                Select rev = n.revision).DefaultIfEmpty(-1).Max()

                        If revision <> -1 Then

                            Dim deletedRevision As Int64 = (From n In _context.om_notes
                                                Where n.user_id = userId AndAlso n.is_deleted = True
                                                Select rev = n.revision).DefaultIfEmpty(-1).Max()

                            If deletedRevision <> -1 Then

                                ' The threshold is set from both maxima. Live 10 and deleted 10
                                ' give 11, so every deleted note up to revision 10 qualifies. Live
                                ' 10 and deleted 14 give 14, so deleted notes at revision 14 are
                                ' kept. Live 12 and deleted 8 stay at 12.
                                If revision = deletedRevision Then
                                    revision += 1
                                ElseIf revision < deletedRevision Then
                                    revision = deletedRevision
                                End If

                            End If

                            ' Only deleted notes strictly below the threshold are gathered; live
                            ' notes are never candidates.
                            notesToDelete.AddRange((From n In _context.om_notes
                                       Where n.is_deleted = True AndAlso n.revision < revision AndAlso n.user_id = userId).ToList())

                        End If

                    Next

                    ' Applies the same threshold rule to notes whose user id equals
                    ' Constant.DEFAULT_VALUE_INT_ZERO, for live rows, and 0, for deleted rows.
                    Dim noTypeRevision As Int64 = (From n In _context.om_notes
                                                   Where n.user_id = Constant.DEFAULT_VALUE_INT_ZERO AndAlso
                                                   n.is_deleted = False
                                                   Select n.revision).DefaultIfEmpty(-1).Max()

                    If noTypeRevision > -1 Then

                        Dim deletedNoTypeRevision As Int64 = (From n In _context.om_notes
                                                              Where n.user_id = 0 AndAlso n.is_deleted = True
                                                Select n.revision).DefaultIfEmpty(-1).Max()

                        If noTypeRevision = deletedNoTypeRevision Then
                            noTypeRevision += 1
                        ElseIf noTypeRevision < deletedNoTypeRevision Then
                            noTypeRevision = deletedNoTypeRevision
                        End If

                        notesToDelete.AddRange((From n In _context.om_notes
                                                Where n.is_deleted = True AndAlso n.revision < noTypeRevision AndAlso n.user_id = 0).ToList)

                    End If

                    If Not notesToDelete Is Nothing AndAlso notesToDelete.Count > 0 Then

                        ' The cutoff is today's date, without time, minus six months.
                        Dim deleteDate As Date = DateAdd(DateInterval.Month, -6, Now.Date)

                        ' A note's last-modified date is used when present, otherwise its created
                        ' date. A note last touched seven months ago passes, while one touched
                        ' five months ago stays.
                        notesToDelete = notesToDelete.Where(Function(n) (Not n.lastmodifieddate Is Nothing AndAlso n.lastmodifieddate.Value.Date <= deleteDate) OrElse (n.lastmodifieddate Is Nothing AndAlso Nullable.Compare(n.created_date.Value.Date, deleteDate) <= 0)).ToList()

                        If Not notesToDelete Is Nothing AndAlso notesToDelete.Count > 0 Then

                            ' Removal is queued for every surviving candidate and committed by one
                            ' SaveChanges, across all users.
                            For Each note In notesToDelete
                                _context.om_notes.Remove(note)
                            Next

                            _context.SaveChanges()

                        End If

                    End If

                End If

            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

#End Region

End Class
End Namespace
