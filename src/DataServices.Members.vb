' Member records and loyalty activation records are written and read through stored procedures.
' Each public method checks its key inputs, calls EstablishConnection, and either builds a
' SqlCommand for ExecuteCmd or fills a name/value array for GetDataSet. Results come back as a
' Boolean, a CreateMbr value or a DataSet, and a text reason goes into the ByRef Outcome. All six
' methods call Dispose in their Finally block, so each call ends by disposing the instance and the
' next call starts again with EstablishConnection. CreateMember calls GetMemberByEmail before it
' inserts, to check for a duplicate.
Imports System.Data.SqlClient

Partial Public NotInheritable Class DataServices
	Implements IDisposable

	''' <summary>
	''' Creates member
	''' </summary>
	''' <remarks>
	''' MemberID is returned by way of a ByRef parameter
	''' </remarks>
	Public Function CreateMember(ByRef MemberID As String, _
		ByVal MemberEmail As String, ByVal MemberPassword As String, _
		ByVal MemberFirstName As String, ByVal MemberLastName As String, _
		ByVal MemberDOB As DateTime, ByVal MemberGender As String, _
		ByVal MemberHomeAddress1 As String, ByVal MemberHomeAddress2 As String, _
		ByVal MemberHomeAddress3 As String, ByVal MemberHomeNumber As String, _
		ByVal MemberMobileNumber As String, ByVal MemberMoviePref As String, _
		ByRef Outcome As String) As CreateMbr

		Dim dsMember As DataSet
		Dim db As SqlCommand
		Dim lsCursor As String = ""
		Dim params(,) As String
		Dim iCount As Integer
		Dim iRowCount As Integer
		Dim bDisposed As Boolean

		ReDim params(1, 3)
		iRowCount = 0
		bDisposed = False

		' Outcome starts as OUT_OK and is overwritten only on failure paths, so ALREADY_EXISTS and
		' SUCCESS both return with Outcome still OUT_OK.
		Outcome = OUT_OK
		Try
			' A blank or all-space e-mail returns FAIL, with Outcome saying that an e-mail
			' address is required.
			If MemberEmail.Trim = "" Or MemberEmail Is Nothing Then
				Outcome = "Must specify a Member Email."
				Return CreateMbr.FAIL
			End If

			'get DB connection
			If Not EstablishConnection(lsCursor) Then
				' EstablishConnection reports its reason in lsCursor, which is appended here so
				' the caller sees why the connection failed.
				Outcome = "Could Not Create Member: " & lsCursor
				Return CreateMbr.FAIL
			End If

			' get by email to see if we have one already
			dsMember = GetMemberByEmail(MemberEmail, lsCursor)

			' lsCursor is reused as the status text of each helper call, so at this point it
			' reflects only the e-mail lookup; either a missing DataSet or any status other than
			' OUT_OK counts as failure.
			If dsMember Is Nothing Or lsCursor <> OUT_OK Then
				Outcome = "Could Not Get Member Email: " & lsCursor
				Return CreateMbr.FAIL
			Else
				' Any row in the first table means the e-mail is already registered; MemberID is
				' left as the caller passed it and nothing is inserted.
				If dsMember.Tables(0).Rows.Count > 0 Then
					Return CreateMbr.ALREADY_EXISTS
				End If
			End If

			'get DB connection again
			If Not EstablishConnection(lsCursor) Then
				Outcome = "Could Not Create Member: " & lsCursor
				Return CreateMbr.FAIL
			End If
			Dim sproc As String = "spCreateMember"

			db = New SqlCommand
			db.CommandType = CommandType.StoredProcedure
			db.CommandText = sproc
			With db.Parameters
				' @RowCount goes in as 0 and comes back as InputOutput; after execution any value
				' of 0 or less is treated as a failed insert.
				.Add("@RowCount", SqlDbType.Int)
				.Item("@RowCount").Value = 0
				.Item("@RowCount").Direction = ParameterDirection.InputOutput
				' The new member ID comes back through this fixed 32-character Char parameter,
				' which is sent empty; because Char values are padded to full length, the value
				' read back is trimmed below.
				.Add("@Members_strMSCSSID", SqlDbType.Char, 32)
				.Item("@Members_strMSCSSID").Value = ""
				.Item("@Members_strMSCSSID").Direction = ParameterDirection.InputOutput
				.Add("@Members_strEmailAddress", SqlDbType.NVarChar)
				.Item("@Members_strEmailAddress").Value = MemberEmail
				.Add("@Members_strPassword", SqlDbType.NVarChar)
				.Item("@Members_strPassword").Value = MemberPassword
				.Add("@Members_strFirstName", SqlDbType.NVarChar)
				.Item("@Members_strFirstName").Value = MemberFirstName
				.Add("@Members_strLastName", SqlDbType.NVarChar)
				.Item("@Members_strLastName").Value = MemberLastName
				.Add("@Members_dtmDateOfBirth", SqlDbType.DateTime)
				.Item("@Members_dtmDateOfBirth").Value = MemberDOB
				.Add("@Members_strSex", SqlDbType.Char)
				' Only the first character of the gender string is sent, so "Female" becomes "F";
				' an empty string throws here, and the Catch turns that into FAIL with the
				' exception message in Outcome.
				.Item("@Members_strSex").Value = MemberGender(0)
				.Add("@Members_strPostalAddress1", SqlDbType.NVarChar)
				.Item("@Members_strPostalAddress1").Value = MemberHomeAddress1
				.Add("@Members_strPostalAddress2", SqlDbType.NVarChar)
				.Item("@Members_strPostalAddress2").Value = MemberHomeAddress2
				.Add("@Members_strPostalAddress3", SqlDbType.NVarChar)
				.Item("@Members_strPostalAddress3").Value = MemberHomeAddress3
				.Add("@Members_strPhoneNumber", SqlDbType.VarChar)
				.Item("@Members_strPhoneNumber").Value = MemberHomeNumber
				.Add("@Members_strMobilePhoneNumber", SqlDbType.VarChar)
				.Item("@Members_strMobilePhoneNumber").Value = MemberMobileNumber
				.Add("@Members_strFilmGenrePreference", SqlDbType.VarChar)
				.Item("@Members_strFilmGenrePreference").Value = MemberMoviePref
			End With

			' execute the stored procedure
			ExecuteCmd(db, lsCursor)

			'get the return values from the params collection
			For iCount = 0 To db.Parameters.Count - 1
				' Output values are found by matching parameter names rather than by position, so
				' the order of the Add calls above does not affect this loop.
				If db.Parameters(iCount).ParameterName = "@Members_strMSCSSID" Then
					MemberID = CType(db.Parameters(iCount).Value, String)
					MemberID = MemberID.Trim
				ElseIf db.Parameters(iCount).ParameterName = "@RowCount" Then
					' CInt on a DBNull value would throw and end in the Catch as FAIL, so a
					' procedure that leaves @RowCount unset does not count as success.
					iRowCount = CInt(db.Parameters(iCount).Value)
				End If
			Next

			'check the values
			If iRowCount <= 0 Then
				' Chr(13) & Chr(10) is a CRLF line break; the same text goes to Outcome and to
				' Utility.ErrorMgr.
				Dim str As String = _
					sproc & Chr(13) & Chr(10) & "Problem creating member: " & _
					MemberEmail & Chr(13) & Chr(10) & _
					"Row count should be 1, instead it is: " & iRowCount
				Outcome = str
				Utility.ErrorMgr(0, str, "DataServices.CreateMember", msConfigUtilAppName)
				Return CreateMbr.FAIL
			ElseIf MemberID = "" Then
				Dim str As String = _
					sproc & Chr(13) & Chr(10) & "Problem creating member: " & _
					MemberEmail & Chr(13) & Chr(10) & _
					"No MemberID returned"
				Outcome = str
				Utility.ErrorMgr(0, str, "DataServices.CreateMember", msConfigUtilAppName)
				Return CreateMbr.FAIL
			Else
				Return CreateMbr.SUCCESS
			End If

		Catch ex As Exception
			Outcome = ex.Message
			Utility.ErrorMgr(0, ex.Message, "DataServices.CreateMember", msConfigUtilAppName)
			Return CreateMbr.FAIL
		Finally
			' The lookup DataSet is disposed, but the command is only dereferenced, not disposed.
			If Not (dsMember Is Nothing) Then
				dsMember.Dispose()
				dsMember = Nothing
			End If

			If Not (db Is Nothing) Then
				db = Nothing
			End If

			' Finally runs after every Return above, including the early validation failures, so
			' Dispose happens on every exit path.
			Dispose()
		End Try
	End Function

	''' <summary>
	''' Updates member
	''' </summary>
	''' <remarks>
	''' MemberID is the only parameter that is required for an update.
	''' The update SPROC will update all fields passed in, and ignore any fields not passed in.
	''' </remarks>
	Public Function UpdateMember(ByVal MemberID As String, _
		 Optional ByVal MemberEmail As String = Nothing, Optional ByVal MemberPassword As String = Nothing, _
		 Optional ByVal MemberFirstName As String = Nothing, Optional ByVal MemberLastName As String = Nothing, _
		 Optional ByVal MemberDOB As DateTime = #12:00:00 AM#, Optional ByVal MemberGender As String = Nothing, _
		 Optional ByVal MemberHomeAddress1 As String = Nothing, Optional ByVal MemberHomeAddress2 As String = Nothing, _
		 Optional ByVal MemberHomeAddress3 As String = Nothing, Optional ByVal AreaCode As String = Nothing, _
		 Optional ByVal MemberComment As String = Nothing, Optional ByVal MemberPhoneNumber As String = Nothing, _
		 Optional ByVal AreaPrefix As String = Nothing, Optional ByVal MemberMobileNumber As String = Nothing, _
		 Optional ByVal MemberMoviePref As String = Nothing, Optional ByVal EmailNewsletterEnabled As String = Nothing, _
		 Optional ByVal MembershipEnabled As String = Nothing, Optional ByVal LoyaltyMembershipNumber As String = Nothing, _
		 Optional ByVal LoyaltyMatchMade As String = Nothing, Optional ByVal LoyaltyCardNumber As String = Nothing, _
		 Optional ByRef Outcome As String = "") As Boolean

		Dim dsMember As DataSet
		Dim db As SqlCommand
		Dim lsCursor As String = ""
		Dim sproc As String

		Try
			' An empty or Nothing ID is rejected before any connection is made. On success Outcome
			' is never assigned, so the caller gets back whatever value it passed in.
			If MemberID = "" Or MemberID Is Nothing Then
				Outcome = "Must specify a Member ID."
				Return False
			End If

			'get DB connection
			If Not EstablishConnection(lsCursor) Then
				Outcome = "Could not establish a database connection."
				Return False
			End If

			' The procedure takes CUST_ prefixed parameters, unlike the Members_ names used by
			' spCreateMember.
			sproc = "spUpdateCustomer"
			db = New SqlCommand
			db.CommandType = CommandType.StoredProcedure
			db.CommandText = sproc
			With db.Parameters
				.Add("@CUST_ID", SqlDbType.NVarChar)
				.Item("@CUST_ID").Value = MemberID
				.Add("@CUST_EMAIL", SqlDbType.NVarChar)
				' Every optional text field goes through Utility.Nz with DBNull.Value as the
				' second argument; the date and the two integer flags below make the same choice
				' inline, sending DBNull when no value is supplied.
				.Item("@CUST_EMAIL").Value = Utility.Nz(MemberEmail, DBNull.Value)
				.Add("@PASSWORD", SqlDbType.NVarChar)
				.Item("@PASSWORD").Value = Utility.Nz(MemberPassword, DBNull.Value)
				.Add("@CUST_FNAME", SqlDbType.NVarChar)
				.Item("@CUST_FNAME").Value = Utility.Nz(MemberFirstName, DBNull.Value)
				.Add("@CUST_LNAME", SqlDbType.NVarChar)
				.Item("@CUST_LNAME").Value = Utility.Nz(MemberLastName, DBNull.Value)
				.Add("@DOB", SqlDbType.DateTime)
				' The default #12:00:00 AM# is midnight of 1 January 0001, equal to
				' DateTime.MinValue, so an omitted birth date is sent as DBNull rather than that
				' date.
				.Item("@DOB").Value = IIf(MemberDOB <> DateTime.MinValue, MemberDOB, DBNull.Value)
				.Add("@SEX", SqlDbType.Char)
				.Item("@SEX").Value = Utility.Nz(MemberGender, DBNull.Value)
				.Add("@CUST_POST1", SqlDbType.NVarChar)
				.Item("@CUST_POST1").Value = Utility.Nz(MemberHomeAddress1, DBNull.Value)
				.Add("@CUST_POST2", SqlDbType.NVarChar)
				.Item("@CUST_POST2").Value = Utility.Nz(MemberHomeAddress2, DBNull.Value)
				.Add("@CUST_POST3", SqlDbType.NVarChar)
				.Item("@CUST_POST3").Value = Utility.Nz(MemberHomeAddress3, DBNull.Value)
				.Add("@CUST_PHONE", SqlDbType.VarChar)
				.Item("@CUST_PHONE").Value = Utility.Nz(MemberPhoneNumber, DBNull.Value)
				.Add("@CUST_MOBILE", SqlDbType.VarChar)
				.Item("@CUST_MOBILE").Value = Utility.Nz(MemberMobileNumber, DBNull.Value)
				.Add("@FILM_GENRE_PREFERENCE", SqlDbType.VarChar)
				.Item("@FILM_GENRE_PREFERENCE").Value = Utility.Nz(MemberMoviePref, DBNull.Value)
				.Add("@CUST_COMMENT", SqlDbType.NVarChar)
				.Item("@CUST_COMMENT").Value = Utility.Nz(MemberComment, DBNull.Value)
				.Add("@EMAIL_NEWSLETTER_ENABLED", SqlDbType.Int)
				' CObj gives both branches of If the common type Object, which Integer and DBNull
				' lack. For example, "1" sends 1, while "yes" or Nothing fails IsNumeric and sends
				' DBNull.
				.Item("@EMAIL_NEWSLETTER_ENABLED").Value = If(IsNumeric(EmailNewsletterEnabled), CObj(CInt(EmailNewsletterEnabled)), DBNull.Value)
				.Add("@MEMBERSHIP_ENABLED", SqlDbType.Int)
				.Item("@MEMBERSHIP_ENABLED").Value = If(IsNumeric(MembershipEnabled), CObj(CInt(MembershipEnabled)), DBNull.Value)
				' AreaPrefix is mapped to the phone area parameter and AreaCode to the postal area
				' parameter, as written here.
				.Add("@CUST_PHONE_AREA", SqlDbType.VarChar)
				.Item("@CUST_PHONE_AREA").Value = Utility.Nz(AreaPrefix, DBNull.Value)
				.Add("@CUST_POSTAL_AREA", SqlDbType.VarChar)
				.Item("@CUST_POSTAL_AREA").Value = Utility.Nz(AreaCode, DBNull.Value)
				.Add("@CUST_MEMBER_NO", SqlDbType.VarChar)
				.Item("@CUST_MEMBER_NO").Value = Utility.Nz(LoyaltyMembershipNumber, DBNull.Value)
				.Add("@CUST_LOYALTY_MATCHED", SqlDbType.Char)
				.Item("@CUST_LOYALTY_MATCHED").Value = Utility.Nz(LoyaltyMatchMade, DBNull.Value)
				.Add("@CUST_LOYALTY_CARD_NO", SqlDbType.NVarChar)
				.Item("@CUST_LOYALTY_CARD_NO").Value = Utility.Nz(LoyaltyCardNumber, DBNull.Value)
			End With

			'Return the number of updated records (should only be 1 - check membership id)
			If ExecuteCmd(db, lsCursor) <= 0 Then
				Outcome = "No rows were updated, check membership id: " & MemberID
				Return False
			Else
				Return True
			End If

		Catch ex As Exception
			Outcome = ex.Message
			Utility.ErrorMgr(0, ex.Message, "DataServices.UpdateMember", msConfigUtilAppName)
			Return False
		Finally
			If Not (dsMember Is Nothing) Then
				dsMember.Dispose()
				dsMember = Nothing
			End If

			If Not (db Is Nothing) Then
				db = Nothing
			End If

			Dispose()
		End Try
	End Function

	''' <summary>
	''' Inserts a loyalty activation row through spCreateLoyaltyMemberActivation from the membership
	''' number, a 1/0 activation flag and ActivationLink, which is sent as the activation code.
	''' Outcome is set only on failure, and an empty or Nothing number is rejected before
	''' connecting.
	''' </summary>
	Public Function CreateLoyaltyMemberActivation(ByVal LoyaltyMembershipNumber As String, ByVal IsActivated As Boolean, ByVal ActivationLink As String, ByRef Outcome As String) As Boolean
		Dim dsActivation As DataSet
		Dim db As SqlCommand
		Dim lsCursor As String = ""
		Dim params(,) As String

		ReDim params(1, 3)

		Try
			If LoyaltyMembershipNumber = "" Or LoyaltyMembershipNumber Is Nothing Then
				Outcome = "Must specify a Loyalty Membership Number."
				Return False
			End If

			'get DB connection
			If Not EstablishConnection(lsCursor) Then
				Outcome = "Could not establish a database connection."
				Return False
			End If

			Dim sproc As String = "spCreateLoyaltyMemberActivation"

			db = New SqlCommand
			db.CommandType = CommandType.StoredProcedure
			db.CommandText = sproc
			With db.Parameters
				.Add("@LoyaltyMemberActivation_strLoyaltyMembershipNo", SqlDbType.VarChar)
				.Item("@LoyaltyMemberActivation_strLoyaltyMembershipNo").Value = LoyaltyMembershipNumber
				.Add("@LoyaltyMemberActivation_intActivated", SqlDbType.Int)
				' The Boolean is turned into the Int 1 or 0 that the procedure's parameter type
				' takes.
				If IsActivated = True Then
					.Item("@LoyaltyMemberActivation_intActivated").Value = 1
				Else
					.Item("@LoyaltyMemberActivation_intActivated").Value = 0
				End If
				.Add("@LoyaltyMemberActivation_strActivationCode", SqlDbType.NVarChar)
				' A Nothing link is passed through Utility.Nz with DBNull.Value as the
				' alternative, the same as the optional fields in UpdateMember.
				.Item("@LoyaltyMemberActivation_strActivationCode").Value = Utility.Nz(ActivationLink, DBNull.Value)
			End With

			'Return the number of affected records (should only be 1).
			If ExecuteCmd(db, lsCursor) <= 0 Then
				' The message includes every input; IsActivated is joined as the text "True" or
				' "False".
				Outcome = "Could not execute the stored procedure with parameters (" & LoyaltyMembershipNumber & "," & IsActivated & "," & ActivationLink & ")."
				Return False
			End If

			Return True
		Catch ex As Exception
			Outcome = ex.Message
			Utility.ErrorMgr(0, ex.Message, "DataServices.CreateLoyaltyMemberActivation", msConfigUtilAppName)
			Return False
		Finally
			If Not (dsActivation Is Nothing) Then
				dsActivation.Dispose()
				dsActivation = Nothing
			End If

			If Not (db Is Nothing) Then
				db = Nothing
			End If

			Dispose()
		End Try
	End Function

	''' <summary>
	''' Returns the activation rows for one loyalty number through GetDataSet, passing the caller's
	''' Outcome along so GetDataSet can set it. The number is not checked for empty input here. The
	''' Finally Dispose runs only after GetDataSet has returned its DataSet.
	''' </summary>
	Public Function GetLoyaltyMemberActivation(ByVal LoyaltyMembershipNumber As String, ByRef Outcome As String) As DataSet
		Dim lsCursor As String = ""
		Dim params(,) As String

		Outcome = OUT_OK
		' ReDim params(1, 0) gives 2 rows by 1 column: row 0 holds the parameter name and row 1
		' its value, one column per parameter.
		ReDim params(1, 0)

		Try
			'get DB connection
			If Not EstablishConnection(lsCursor) Then
				Outcome = "Could Not Retrieve Member: " & lsCursor
				Return Nothing
			End If

			' set params
			params(0, 0) = "@LoyaltyMemberActivation_strLoyaltyMembershipNo"
			params(1, 0) = LoyaltyMembershipNumber

			Return GetDataSet("spGetLoyaltyMemberActivation", params, Outcome)

		Catch ex As Exception
			Outcome = ex.Message
			Utility.ErrorMgr(0, ex.Message, "DataServices.GetLoyaltyMemberActivation", msConfigUtilAppName)
			Return Nothing
		Finally
			Dispose()
		End Try
	End Function

	''' <summary>
	''' Records activation for a loyalty number through spLoyaltyMemberActivation with only the
	''' number and a 1/0 flag, and no activation code. An empty or Nothing number is rejected before
	''' connecting.
	''' </summary>
	Public Function LoyaltyMemberActivation(ByVal LoyaltyMembershipNumber As String, ByVal IsActivated As Boolean, ByRef Outcome As String) As Boolean
		Dim dsActivation As DataSet
		Dim db As SqlCommand
		Dim lsCursor As String = ""

		Try
			If LoyaltyMembershipNumber = "" Or LoyaltyMembershipNumber Is Nothing Then
				Outcome = "Must specify a Loyalty Membership Number."
				Return False
			End If

			'get DB connection
			If Not EstablishConnection(lsCursor) Then
				Outcome = "Could not establish a database connection."
				Return False
			End If

			Dim sproc As String = "spLoyaltyMemberActivation"

			db = New SqlCommand
			db.CommandType = CommandType.StoredProcedure
			db.CommandText = sproc
			With db.Parameters
				.Add("@LoyaltyMemberActivation_strLoyaltyMembershipNo", SqlDbType.VarChar)
				.Item("@LoyaltyMemberActivation_strLoyaltyMembershipNo").Value = LoyaltyMembershipNumber
				.Add("@LoyaltyMemberActivation_intActivated", SqlDbType.Int)
				If IsActivated = True Then
					.Item("@LoyaltyMemberActivation_intActivated").Value = 1
				Else
					.Item("@LoyaltyMemberActivation_intActivated").Value = 0
				End If
			End With

			'Return the number of affected records (should only be 1).
			If ExecuteCmd(db, lsCursor) <= 0 Then
				Outcome = "Could not execute the stored procedure with parameters (" & LoyaltyMembershipNumber & "," & IsActivated & ")."
				Return False
			End If

			' Unlike CreateLoyaltyMemberActivation, success here copies the status ExecuteCmd left
			' in lsCursor into Outcome.
			Outcome = lsCursor

			Return True
		Catch ex As Exception
			Outcome = ex.Message
			Utility.ErrorMgr(0, ex.Message, "DataServices.LoyaltyMemberActivation", msConfigUtilAppName)
			Return False
		Finally
			If Not (dsActivation Is Nothing) Then
				dsActivation.Dispose()
				dsActivation = Nothing
			End If

			If Not (db Is Nothing) Then
				db = Nothing
			End If

			Dispose()
		End Try
	End Function

	''' <summary>
	'''   Creates a member loyalty link.
	''' </summary>
	Public Function CreateMemberLoyaltyLink(ByVal LoyaltyMembershipNumber As String, ByVal MemberId As String, ByRef Outcome As String) As Boolean
		Dim dsLink As DataSet
		Dim db As SqlCommand
		Dim lsCursor As String = ""
		Dim params(,) As String

		ReDim params(1, 3)

		Try
			' Both keys are required. The loyalty number is checked first, so if both are missing
			' the caller sees only the loyalty number message.
			If LoyaltyMembershipNumber = "" Or LoyaltyMembershipNumber Is Nothing Then
				Outcome = "Must specify a Loyalty Membership Number."
				Return False
			End If

			If MemberId = "" Or MemberId Is Nothing Then
				Outcome = "Must specify a Web Membership ID."
				Return False
			End If

			'get DB connection
			If Not EstablishConnection(lsCursor) Then
				Outcome = "Could not establish a database connection."
				Return False
			End If

			Dim sproc As String = "spCreateMemberLoyaltyLink"

			db = New SqlCommand
			db.CommandType = CommandType.StoredProcedure
			db.CommandText = sproc
			With db.Parameters
				.Add("@MemberLoyaltyLink_strLoyaltyMembershipNo", SqlDbType.VarChar)
				.Item("@MemberLoyaltyLink_strLoyaltyMembershipNo").Value = LoyaltyMembershipNumber
				' The member ID uses the same parameter name as the ID that CreateMember reads
				' back from spCreateMember.
				.Add("@Members_strMSCSSID", SqlDbType.Char)
				.Item("@Members_strMSCSSID").Value = MemberId
			End With

			'Return the number of affected records (should only be 1).
			If ExecuteCmd(db, lsCursor) <= 0 Then
				Outcome = "Could not execute the stored procedure with parameters (" & LoyaltyMembershipNumber & "," & MemberId & ")."
				Return False
			End If

			Return True
		Catch ex As Exception
			Outcome = ex.Message
			Utility.ErrorMgr(0, ex.Message, "DataServices.CreateMemberLoyaltyLink", msConfigUtilAppName)
			Return False
		Finally
			If Not (dsLink Is Nothing) Then
				dsLink.Dispose()
				dsLink = Nothing
			End If

			If Not (db Is Nothing) Then
				db = Nothing
			End If

			Dispose()
		End Try
	End Function

End Class
