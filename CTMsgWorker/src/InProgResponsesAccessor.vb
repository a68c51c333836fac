''' <summary>
''' Keeps one lazily created, in-memory record of in-progress responses: a Hashtable from web name
''' to an ArrayList of string values, each value held at most once per web. Add and remove turn
''' Nothing into the empty string and change the lists under a lock on the instance. The two lookups
''' skip a Nothing web name, so they never see values added with one, and InProgressResponseExists
''' fetches the list before locking and locks only its Contains scan.
''' </summary>
Friend Class InProgResponsesAccessor
    Private Shared moInstance As InProgResponsesAccessor
    Private moInProgResponses As Hashtable

    Friend Shared ReadOnly Property Instance() As InProgResponsesAccessor
        Get
            SyncLock GetType(InProgResponsesAccessor)
                If moInstance Is Nothing Then
                    moInstance = New InProgResponsesAccessor
                End If
            End SyncLock
            Return moInstance
        End Get
    End Property

    Private Sub New()
        moInProgResponses = New Hashtable
    End Sub

    ''' <summary>
    ''' Returns the stored list itself, not a copy; an unknown or Nothing web name gets a new empty
    ''' list that is not stored.
    ''' </summary>
    Friend Function GetInProgressResponsesForWeb(ByVal sWebName As String) As ArrayList
        Dim aInProgResponsesForWeb As ArrayList

        aInProgResponsesForWeb = New ArrayList
        If sWebName IsNot Nothing Then
            If moInProgResponses(sWebName) IsNot Nothing Then
                aInProgResponsesForWeb = CType(moInProgResponses(sWebName), ArrayList)
            End If
        End If

        Return aInProgResponsesForWeb
    End Function

    ''' <summary>
    ''' Contains compares with String equality, which is case-sensitive, so values differing only in
    ''' case count as different.
    ''' </summary>
    Friend Function InProgressResponseExists(ByVal sWebName As String, ByVal sReqID As String) As Boolean
        Dim bExists As Boolean
        Dim aInProgResponsesForWeb As ArrayList

        If sWebName IsNot Nothing Then
            If moInProgResponses(sWebName) IsNot Nothing Then
                aInProgResponsesForWeb = CType(moInProgResponses(sWebName), ArrayList)
                SyncLock Me
                    If aInProgResponsesForWeb.Contains(sReqID) Then
                        bExists = True
                    End If
                End SyncLock
            End If
        End If

        Return bExists
    End Function

    ''' <summary>
    ''' A value already present is not added again, so a single remove is enough to clear it.
    ''' </summary>
    Friend Sub AddInProgressResponse(ByVal sWebName As String, ByVal sVal As String)
        Dim aInProgResponsesForWeb As ArrayList
        If sWebName Is Nothing Then
            sWebName = String.Empty
        End If
        If sVal Is Nothing Then
            sVal = String.Empty
        End If
        SyncLock Me
            If moInProgResponses(sWebName) Is Nothing Then
                aInProgResponsesForWeb = New ArrayList
                aInProgResponsesForWeb.Add(sVal)
                moInProgResponses.Add(sWebName, aInProgResponsesForWeb)
            Else
                aInProgResponsesForWeb = CType(moInProgResponses(sWebName), ArrayList)
                If Not aInProgResponsesForWeb.Contains(sVal) Then
                    aInProgResponsesForWeb.Add(sVal)
                    moInProgResponses(sWebName) = aInProgResponsesForWeb
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' An unknown web or an absent value is ignored; the check for the web runs before the lock is
    ''' taken.
    ''' </summary>
    Friend Sub RemoveInProgressResponse(ByVal sWebName As String, ByVal sVal As String)
        Dim aInProgResponsesForWeb As ArrayList
        If sWebName Is Nothing Then
            sWebName = String.Empty
        End If
        If sVal Is Nothing Then
            sVal = String.Empty
        End If
        If moInProgResponses(sWebName) IsNot Nothing Then
            SyncLock Me
                aInProgResponsesForWeb = CType(moInProgResponses(sWebName), ArrayList)
                If aInProgResponsesForWeb.Contains(sVal) Then
                    aInProgResponsesForWeb.Remove(sVal)
                    moInProgResponses(sWebName) = aInProgResponsesForWeb
                End If
            End SyncLock
        End If
    End Sub
End Class
