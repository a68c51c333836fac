' Keeps an in-memory, process-wide record of requests in progress, held by one lazily created
' instance. An outer Hashtable maps web name to an inner Hashtable of request ID to
' Common.InProgRequestStruct. Set and remove change these tables under a lock on the instance,
' while the two getters read without taking it.
Imports CTCommon

Friend Class InProgRequestsAccessor
    Private Shared moInstance As InProgRequestsAccessor
    Private moInProgRequestsAllWebs As Hashtable

    ''' <summary>
    ''' The type lock is taken on every read, not only the first, so concurrent first calls still
    ''' create exactly one instance.
    ''' </summary>
    Friend Shared ReadOnly Property Instance() As InProgRequestsAccessor
        Get
            SyncLock GetType(InProgRequestsAccessor)
                If moInstance Is Nothing Then
                    moInstance = New InProgRequestsAccessor
                End If
            End SyncLock
            Return moInstance
        End Get
    End Property

    Private Sub New()
        moInProgRequestsAllWebs = New Hashtable
    End Sub

    ''' <summary>
    ''' Returns the stored inner table itself, so callers see later additions and removals; an
    ''' unknown or Nothing web name gets a new empty table that is not stored.
    ''' </summary>
    Friend Function GetInProgressRequestsForWeb(ByVal sWebName As String) As Hashtable
        Dim htInProgRequestsForWeb As Hashtable

        htInProgRequestsForWeb = New Hashtable
        If sWebName IsNot Nothing Then
            If moInProgRequestsAllWebs(sWebName) IsNot Nothing Then
                htInProgRequestsForWeb = CType(moInProgRequestsAllWebs(sWebName), Hashtable)
            End If
        End If

        Return htInProgRequestsForWeb
    End Function

    ''' <summary>
    ''' A Nothing web name never matches, even though SetInProgressRequest files Nothing under the
    ''' empty string; on a miss the ByRef struct is reset to a new default and False is returned.
    ''' </summary>
    Friend Function GetInProgressRequest(ByVal sWebName As String, ByVal sReqID As String, ByRef oInProgRequestStruct As Common.InProgRequestStruct) As Boolean
        Dim bRetVal As Boolean
        Dim oInProgRequest As Common.InProgRequestStruct
        Dim htInProgRequestsForWeb As Hashtable

        oInProgRequestStruct = New Common.InProgRequestStruct
        If sWebName IsNot Nothing Then
            If moInProgRequestsAllWebs(sWebName) IsNot Nothing Then
                htInProgRequestsForWeb = CType(moInProgRequestsAllWebs(sWebName), Hashtable)
                If htInProgRequestsForWeb(sReqID) IsNot Nothing Then
                    oInProgRequestStruct = CType(htInProgRequestsForWeb(sReqID), Common.InProgRequestStruct)
                    bRetVal = True
                End If
            End If
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' An existing RequestID is left alone, so a second call for the same request keeps the first
    ''' struct; any exception is swallowed, leaving the caller no sign of whether the entry was
    ''' stored.
    ''' </summary>
    Friend Sub SetInProgressRequest(ByVal sWebName As String, ByVal oVal As Common.InProgRequestStruct)
        Dim htInProgRequestsForWeb As Hashtable
        Try
            If sWebName Is Nothing Then
                sWebName = String.Empty
            End If
            SyncLock Me
                ' Creating a web's table and registering it both happen under the lock, so two
                ' threads cannot both add a table for the same web.
                If moInProgRequestsAllWebs(sWebName) Is Nothing Then
                    htInProgRequestsForWeb = New Hashtable
                    htInProgRequestsForWeb.Add(oVal.RequestID, oVal)
                    moInProgRequestsAllWebs.Add(sWebName, htInProgRequestsForWeb)
                Else
                    htInProgRequestsForWeb = CType(moInProgRequestsAllWebs(sWebName), Hashtable)
                    If Not htInProgRequestsForWeb.ContainsKey(oVal.RequestID) Then
                        htInProgRequestsForWeb.Add(oVal.RequestID, oVal)
                        moInProgRequestsAllWebs(sWebName) = htInProgRequestsForWeb
                    End If
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub RemoveInProgressRequest(ByVal sWebName As String, ByVal sReqID As String)
        Dim htInProgRequestsForWeb As Hashtable
        Try
            If sWebName Is Nothing Then
                sWebName = String.Empty
            End If
            If sReqID Is Nothing Then
                sReqID = String.Empty
            End If
            If moInProgRequestsAllWebs(sWebName) IsNot Nothing Then
                SyncLock Me
                    htInProgRequestsForWeb = CType(moInProgRequestsAllWebs(sWebName), Hashtable)
                    If htInProgRequestsForWeb.ContainsKey(sReqID) Then
                        htInProgRequestsForWeb.Remove(sReqID)
                        moInProgRequestsAllWebs(sWebName) = htInProgRequestsForWeb
                    End If
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
