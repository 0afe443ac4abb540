' Keeps the list of cinema sessions for one order and runs a connectivity check against the sales
' server. Sessions holds Session objects keyed by SessionId. On the first Add for an id it creates
' and populates a Session, and on later calls it returns the stored one. The user, cinema, app
' name, connection string and decompression flag given to the constructor go into every Session it
' builds. ClientId, TransIdTemp and OfflineTransNo are held at collection level and copied to each
' stored session when set, so sessions added earlier and later share the same values. Test calls
' Init, GetVersion, Register, TransNew and a parse of the TransNew reply in that order, stopping
' at the first failure.
Imports Calrevel.Connect.WebClient.Utility

Public NotInheritable Class Sessions : Inherits CollectionBase

	Private Const CLASSNAME As String = "Sessions."
	Private msCinemaId As String = ""
	Private msClientId As String = ""
	Private msTransIdTemp As String = ""
	Private msUserId As String = ""
	Private msConfigUtilAppName As String = ""
	Private moParent As Order
	Private mnOfflineTransNo As Integer = 0
	Private msConnectionString As String = ""
	Private _enableSalesServerDecompression As Boolean = False
	''' <summary>
	''' Returns the stored session with this SessionId, or builds a new one. A new session gets the
	''' collection's current CinemaId, ClientId, TransIdTemp and OfflineTransNo before Populate
	''' runs. It is added to the list only when Populate returns True; otherwise Nothing is returned
	''' and nothing is stored. Requires a non-empty cinema id and a non-zero SessionId.
	''' </summary>
	Public Function Add(ByVal SessionId As Integer) As Session
		'if the session exists return the po inter to it
		Dim mbFound, bOK As Boolean
		Dim nCounter As Integer
		Dim moSession As Session
        If msCinemaId = "" Or SessionId = 0 Then
            Throw New Exception("CALREVEL: Sessions must be initialised with a CinemaID and SessionID")
        End If

		' When the search ends without a match, moSession still holds the last item, so the
		' mbFound flag, not moSession, must decide whether to create a session.
		For nCounter = 0 To List.Count - 1
			moSession = List.Item(nCounter)

            If moSession.SessionId = SessionId Then
                mbFound = True
                Exit For
            End If
        Next nCounter
		'if session not found then create it
        If mbFound = False Then
            moSession = New Session(msUserId, SessionId, msConfigUtilAppName, Me, msConnectionString, _enableSalesServerDecompression)
            With moSession
                .CinemaId = msCinemaId
                .ClientId = msClientId
                .TransIdTemp = msTransIdTemp
                .OfflineTransNo = mnOfflineTransNo

                'now populate standard tickets
                bOK = .Populate

                ' A failed Populate leaves the list unchanged, so a later Add with the same id
                ' tries again from scratch.
                If bOK = False Then
                    Return Nothing
                End If

            End With
            'add session object to the collection
            List.Add(moSession)
        End If

        'return created session pointer
        Return moSession

    End Function
    ''' <summary>
    ''' Works like the single-argument Add but also requires a user id, and passes the movie name
    ''' and session date/time into Populate. If the session already exists, those two arguments are
    ''' ignored.
    ''' </summary>
    Public Function Add(ByVal SessionId As Integer, ByVal strMovieName As String, ByVal dtmSessionDateTime As DateTime) As Session
        'if the session exists return the po inter to it
        Dim mbFound, bOK As Boolean
        Dim nCounter As Integer
        Dim moSession As Session
        If msCinemaId = "" Or SessionId = 0 Or msUserId = "" Then
            Throw New Exception("CALREVEL: Sessions must be initialised with a CinemaID and SessionID")
        End If

        For nCounter = 0 To List.Count - 1
            moSession = List.Item(nCounter)

            If moSession.SessionId = SessionId Then
                mbFound = True
                Exit For
            End If
        Next nCounter
        'if session not found then create it
        If mbFound = False Then

            moSession = New Session(msUserId, SessionId, msConfigUtilAppName, Me, msConnectionString, _enableSalesServerDecompression)
            With moSession
                .CinemaId = msCinemaId
                .ClientId = msClientId
                .TransIdTemp = msTransIdTemp
                .OfflineTransNo = mnOfflineTransNo

                'now populate standard tickets
                bOK = .Populate(strMovieName, dtmSessionDateTime)

                If bOK = False Then
                    Return Nothing
                End If

            End With
            'add session object to the collection
            List.Add(moSession)
        End If

        'return created session pointer
        Return moSession

    End Function
	Public ReadOnly Property CinemaId() As String
		Get
			Return msCinemaId
		End Get
	End Property
	Friend Property Parent() As Order
		Get
			Return moParent
		End Get
		Set(ByVal value As Order)
			moParent = value
		End Set
	End Property
    ''' <summary>
    ''' Flattens the tickets of every session in list order; for example, sessions with 2 and 3
    ''' tickets yield 5 tickets. The query runs when it is enumerated, so it reflects the list at
    ''' that moment.
    ''' </summary>
    Public ReadOnly Property AllTickets() As IEnumerable(Of Ticket)
        Get
            Return From s As Session In List From t As Ticket In s.Tickets Select t
        End Get
    End Property
    ''' <summary>
    ''' Empties the list and resets the shared transaction values, so the next Add starts with an
    ''' empty TransIdTemp and an OfflineTransNo of 0. ClientId is kept.
    ''' </summary>
    Friend Sub AllCancelled()
        'remove all session from the collection
        List.Clear()
        msTransIdTemp = String.Empty
        mnOfflineTransNo = 0
    End Sub
    ''' <summary>
    ''' An index past the last item does nothing. A session whose SeatsOrdered is True throws
    ''' instead of being removed.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        'ensure the index is within the bounds
        If Index <= List.Count - 1 Then
            If CType(List.Item(Index), Session).SeatsOrdered Then
                Throw New Exception("CALREVEL: Sessions cannot be removed when tickets have been booked at Cinema")
            Else
                'remove the session
                List.RemoveAt(Index)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes the first session with this id. A session with no tickets is removed without
    ''' checking SeatsOrdered; otherwise SeatsOrdered must be False. An unknown id does nothing.
    ''' Exit For is needed after RemoveAt because the loop bound was fixed at the original count.
    ''' </summary>
    Public Sub RemoveBySessionID(ByVal SessionId As Integer)
        Dim oSession As Session
        Dim nCounter As Integer
        For nCounter = 0 To List.Count - 1
            oSession = List.Item(nCounter)

            If oSession.SessionId = SessionId Then
                If oSession.Tickets.Count = 0 Then
                    List.RemoveAt(nCounter)
                    Exit For
                Else
                    If oSession.SeatsOrdered Then
                        Throw New Exception("CALREVEL: Sessions cannot be removed when tickets have been booked at cinema")
                    Else
                        List.RemoveAt(nCounter)  'remove the session
                        Exit For
                    End If
                End If
            End If
        Next nCounter
    End Sub

    ''' <summary>
    ''' Finds a session by SessionId and, unlike Add, never creates or populates one. Returns
    ''' Nothing when the id is absent.
    ''' </summary>
    Public Function Session(ByVal SessionId As Integer) As Session
        Dim oSession As Session
        Dim nCounter As Integer
        For nCounter = 0 To List.Count - 1
            oSession = CType(List.Item(nCounter), Session)
            If oSession.SessionId = SessionId Then
                Return CType(List.Item(nCounter), Session)
            End If
        Next nCounter
        Return Nothing
    End Function
	''' <summary>
	''' Access by position; an index past the end gives Nothing rather than an exception.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal Index As Integer) As Session
		Get
			If Index <= List.Count - 1 Then
				Return CType(List.Item(Index), Session)
			End If
			Return Nothing
		End Get
	End Property
	Friend Property ClientId() As String
		Get
			Return msClientId
		End Get
		Set(ByVal value As String)
			Dim nCounter As Integer
			' The field serves sessions created later by Add, and the loop updates the sessions
			' already held.
			msClientId = value
			'ensure all sessions have the same value
			For nCounter = 0 To List.Count - 1
				CType(List.Item(nCounter), Session).ClientId = value
			Next
		End Set
	End Property
	Friend Property TransIdTemp() As String
		Get
			Return msTransIdTemp
		End Get
		Set(ByVal value As String)
			Dim nCounter As Integer
			' Propagated the same way as ClientId, so every session reports the same temporary
			' transaction id.
			msTransIdTemp = value
			'ensure all sessions have the same value
			For nCounter = 0 To List.Count - 1
				CType(List.Item(nCounter), Session).TransIdTemp = value
			Next
		End Set
	End Property
	Friend Property OfflineTransNo() As Integer
		Get
			Return mnOfflineTransNo
		End Get
		Set(ByVal value As Integer)
			Dim nCounter As Integer
			' Propagated the same way as ClientId. AllCancelled resets only this field, but it
			' also empties the list, so no stale session keeps the old number.
			mnOfflineTransNo = value
			'ensure all sessions have the same value
			For nCounter = 0 To List.Count - 1
				CType(List.Item(nCounter), Session).OfflineTransNo = value
			Next
		End Set
	End Property
	''' <summary>
	''' Parent is kept for the Parent property, and the other arguments are passed into each Session
	''' that Add constructs. Decompression is off unless requested.
	''' </summary>
	Friend Sub New(ByVal UserId As String, ByVal CinemaId As String, ByVal AppId As String, ByVal Parent As Order, ByVal ConnectionString As String, Optional ByVal EnableSalesServerDecompression As Boolean = False)
		moParent = Parent
		msCinemaId = CinemaId
		msUserId = UserId
		msConfigUtilAppName = AppId
		msConnectionString = ConnectionString
		_enableSalesServerDecompression = EnableSalesServerDecompression
	End Sub
End Class

''' <summary>
''' Wraps a single diagnostic call that checks a cinema can be reached through the sales server
''' proxy.
''' </summary>
Public Class Test
	Private msConfigUtilAppName As String = ""
	''' <summary>
	''' Returns 0 when every step succeeds, because the return value is never assigned on that path.
	''' Returns -9 when Init fails; -3 for an empty version, a parse failure or any exception; and
	''' the nonzero code from ExecVSSCmd when Register or TransNew fails. Outcome gains one line per
	''' completed step.
	''' </summary>
	Public Function Invoke(ByVal strCinema As String, ByRef Outcome As String) As Integer
		'This function performs a few tests to wake up the com components and
		' check the connection to the BMS.
		' the function takes the following parameters
		' Cinema - Cinema code for the local cinema
		' Outcome - holds the outcome of the call to the server

		'Basic tests only


		'declare vss parameters
		Dim oVSSParams As New VSSParameters
		Dim sExeNameVersion As String = ""
        Dim nVSSRtn As Integer
        Dim intCmdId As String
        Dim Request As String = ""
		Dim Version As String
		Dim Response As String = vbNullString
        Dim oReturnedDataset As Collection
        Dim strClientIPAddress As String

        ' The proxy is created with the app name from the constructor, and the Using block
        ' disposes it on every exit, including the Exit Function calls inside Try.
        Dim oSSproxy As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, String.Empty, String.Empty, False)

        Using (oSSProxy)
            strClientIPAddress = "111.111.111.111"
            ' An empty command id is sent with both Register and TransNew.
            intCmdId = ""
            Try
                'initialise parameters
                Utility.InitVSSParams(oVSSParams)

                'get today's date and time
                sExeNameVersion = Utility.GetExeNameVersion
                ' Register gets fixed values plus the executable name/version and the current time
                ' formatted as yyyyMMddHHmm; for example, a time of 15:05 ends the value with
                ' 1505.
                oVSSParams.Param1 = "Internet Sales"
                oVSSParams.Param2 = sExeNameVersion
                oVSSParams.Param3 = "0000"
                oVSSParams.Param4 = Format(Now(), "yyyyMMddHHmm")
                oVSSParams.Param5 = "NONE"
                oVSSParams.Param6 = "WWW"

                 'open the connection to the BMS
                 If oSSProxy.Init(strCinema, strClientIPAddress, False) = False Then
                     'check the call return
                     Outcome = "Error initialising sales server object"
                     Invoke = -9
                     Exit Function
                 Else
                     Outcome = "Sales server object initialised"

                     'this test gets the VSS version
                     Version = oSSProxy.GetVersion(Response)
                     ' An empty version string counts as failure, and the server's Response text
                     ' is appended to the outcome.
                     If Version = "" Then
                         Invoke = -3
                         Outcome = Outcome & vbNewLine & "Error getting version" & Response
                         Exit Function
                     Else
                         Outcome = Outcome & vbNewLine & "Version " & Version
                     End If

                     ' check we can talk to the BMS
                     nVSSRtn = oSSProxy.ExecVSSCmd(intCmdId, "Register", oVSSParams, Request, Response)
                     ' Only a return of 0 continues to TransNew, and any other code becomes the
                     ' function's result unchanged.
                     If nVSSRtn = 0 Then
                         Outcome = Outcome & vbNewLine & "Register executed correctly"
                     Else
                         Outcome = Outcome & vbNewLine & "VSS.Register Returned: " & nVSSRtn.ToString & " Unable to register the cinema" & Response
                         Invoke = nVSSRtn
                         Exit Function
                     End If

                     ' create a transaction header
                     ' We have to pass dummy information here as we haven't really started the booking!
                     InitVSSParams(oVSSParams)

                     ' The parameters were reset just above, so TransNew is sent with initialised
                     ' values only, and Request is cleared before the call.
                     Request = ""
                     nVSSRtn = oSSProxy.ExecVSSCmd(intCmdId, "TransNew", oVSSParams, Request, Response)
                     If nVSSRtn = 0 Then
                         Outcome = Outcome & vbNewLine & "TransNew executed correctly"
                     Else
                         Outcome = Outcome & "VSS.TransNew Returned: " & nVSSRtn.ToString & " could not create transNew"
                         Invoke = nVSSRtn
                         Exit Function
                     End If

                     ' parse the result
                     If oSSProxy.ParseVSSReturn(Request, oReturnedDataset, Response) = False Then
                         ' Reached when ParseVSSReturn cannot turn the TransNew reply in Request
                         ' into a dataset, which the following line would read from.
                         Outcome = Outcome & vbNewLine & "TransNew had a resulting parse error"
                         Invoke = -3
                         Exit Function
                     End If

                     ' Retrieve the token returned
                     intCmdId = oReturnedDataset(1)

                 End If


             Catch ex As Exception
                 'Exception handler
                 Outcome = ex.Message.ToString
                 ' An exception from building parameters or from any proxy call is reported as -3.
                 ' Its message replaces the progress text built so far in Outcome.
                 Invoke = -3
                 Exit Function
             End Try
         End Using

	End Function
	''' <summary>
	''' AppId is the name that Invoke later uses to create the proxy.
	''' </summary>
	Public Sub New(ByVal AppId As String)
		msConfigUtilAppName = AppId
	End Sub
End Class
