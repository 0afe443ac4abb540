Imports System.Text
Imports Calrevel.Common

''' <summary>
''' Shared helpers for the web client. Module-level fields are shared by every request in the
''' AppDomain.
''' </summary>
Public Module Utility
#Region "Constants And Enums"

#Region "Constants"

    Public Const VSS_DELIMITER = "|" ' VSS delimiter
    Public Const APP_NAME As String = "CalrevelWebClient" ' Application name
    Public Const FORMAT_VSSTIME As String = "yyyyMMddHHmmss" ' Time returned By VSS
    Public Const MSG_VSS_UNREACHABLE As String = "Could Not Connect To Cinema" ' Message to display If cannot connect to VSS

    ' Package items types
    Public Const PACK_ITEM_TICKET As String = "T"
    Public Const PACK_ITEM_CONCESSION As String = "I"

#End Region

#Region "Enums"

    ''' <summary>
    ''' Arbitary sections for writing to the INI file
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum IniSections
        GENERAL = 1
        LOGGING
    End Enum

    ''' <summary>
    ''' Error numbers passed to ErrorMgr by where the error came from or how grave it is.
    ''' </summary>
    Public Enum AppId
        WEB_CLIENT = 0
    End Enum

    Public Enum ErrSeverity
        WARNING = 1
    End Enum

    Public Enum ErrSource
        DB = ERR_DB_ERROR
    End Enum

    Public Enum ErrorTypes
        CALREVELError = ERR_VB_ERROR
    End Enum

    Public NotInheritable Class ErrHandler
        Public Enum Severity
            remResolve = 2
        End Enum
    End Class

    ''' <summary>
    ''' Return codes of the Sales Server's typed replies.
    ''' </summary>
    Public Enum ReturnCodes
        Success = VSS_OK
    End Enum


#End Region

#Region "CalrevelIT Error Codes"


    Public Const EXEC_OK = 0 ' Execution Successful Code
    Public Const NO_ERROR As Integer = EXEC_OK
    Public Const errMssgCode As Integer = ERR_DB_ERROR
    Public Const MSSQL2005_DEADLOCK_RETURN_VALUE As Integer = -1205
    Public Const ERR_VSS_UNREACHABLE = -1 ' VSS unreachable
    Public Const ERR_DB_ERROR = -2 ' Error updating the database
    Public Const ERR_VB_ERROR = -3 ' Visual Basic error encountered
    Public Const ERR_VSS_CMDERROR = -4 ' VSS Command Error
    Public Const ERR_PERSIST_ERROR = -5 ' Error Calling Persist Objects
    Public Const VSS_DATA_MISSING = -6 ' VSS Data was missing
    Public Const ERR_ORDER_CANCELLED = -7 ' Order had been cancelled
    Public Const ERR_DATA_MISSING = -8 ' Some data, Usually session data was missing
    Public Const ERR_INIT = -9 ' Initialization Error
    Public Const ERR_SEATS_NOT_BOOKED = -10 ' Seats Not Booked Failure
    Public Const ERR_SEAT_DATA_INPUT_ERROR = -11
    Public Const ERR_PAY_SETSTATUS = -12 ' Error in SetStatus in the Payment object
    Public Const PAY_FAIL_LOCAL = -13
    Public Const PAY_DECLINED = -14
    Public Const PAY_ERROR_POST_CHARGE = -15
    Public Const ERR_MATCH_TICKET = -16
    Public Const ERR_PAYMENTMODULE_INTERNAL As Integer = -17
    Public Const ERR_PAYMENTMODULE_CONNECTOR As Integer = -18
    Public Const LTY_SETMEMBERINFO_MBR_REQUIRED As Integer = -19
    Public Const LTY_SETMEMBERINFO_ERR As Integer = -20
    Public Const LTY_NOT_ENOUGH_POINTS As Integer = -21
    Public Const LTY_ERR_GET_UPDATED_POINTS As Integer = -22
    Public Const LTY_ERR_DELETE_MBR As Integer = -23
    Public Const LTY_NOT_SUPPORTED_CINEMA As Integer = -24
    Public Const LTY_LOCAL_TIMEOUT As Integer = -25
    Public Const EXEC_OFFLINE As Integer = -26 'An attempt was made to perform an online action offline
    Public Const ERR_SETOFFLINETRANSNO As Integer = -27
    Public Const REQ_PAYMENTMODULE_RECONFIRM As Integer = -28
    Public Const OVV_NOT_SUPPORTED_CINEMA As Integer = -29
    Public Const OVV_VOUCHER_NOT_COMMITTED As Integer = -30
    Public Const LTY_SIGN_IN_REQUIRED As Integer = -31
    Public Const PAY_ERROR_PRE_COMMIT As Integer = -32
    Public Const PAY_ERROR_INCOMPLETE_PAYMENT As Integer = -33
    Public Const PAY_VOID_PRE_COMMIT As Integer = -34
    Public Const PAY_VOID_POST_COMMIT As Integer = -35
    Public Const PAY_VOID_INCOMPLETE_PAYMENT As Integer = -36
    Public Const PAY_SUCCESS_WITH_ERROR As Integer = -37
    Public Const OVV_PIN_REQUIRED As Integer = -38
    Public Const WRN_MULTIPLE_CINEMA_GIFT_STORES As Integer = -39
    Public Const WRN_MULTIPLE_LOYALTY_CARDS As Integer = -40

    Public Const LTY_VALIDATERECOGNITION_CARDREQUIRED As Integer = -42
    Public Const CARD_WALLET_TOKEN_INVALID As Integer = -43
    Public Const INSECURE_CARD_WALLET_ACCESS As Integer = -44
    Public Const CARD_WALLET_REQUIRES_LOYALTY_INFO As Integer = -45
    Public Const LTY_MEMBER_BANNED_FROM_UNPAID_BOOKING As Integer = -46

    Public Const PAY_DUPLICATE_DETECTED As Integer = -47
    Public Const ERR_FUNCTION_DENIED As Integer = -99


#End Region


#Region "VSS Error Codes"


    Public Const VSS_OK As Integer = 0
    Public Const VSS_CMD_ERR As Integer = 1
    Public Const VSS_ORDERTICKET_NONE As Integer = 2
    Public Const VSS_ORDERTICKET_NOTALLOC As Integer = 3 ' Error from OrderTicket Function
    Public Const VSS_INVALIDPARMS As Integer = 4 ' Invalid Parameters
    Public Const VSS_GENERAL_ERROR As Integer = 5
    Public Const VSS_BOOKINGPICKUPPREVERR As Integer = 9
    Public Const VSS_BOOKINGPICKUPDNE As Integer = 10
    Public Const VSS_BOOKINGPICKUPDONE As Integer = 11
    Public Const VSS_BOOKINGPRINTERR As Integer = 12
    Public Const VSS_PACKAGEITEMFAIL As Integer = 13
    Public Const VSS_PACKAGEPRICEERROR As Integer = 14
    Public Const VSS_PAY_UNPAIDEXPIRED As Integer = 15
    Public Const VSS_PAY_FAIL As Integer = 16

    Public Const VSS_CANCELBOOK_DNE As Integer = 17
    Public Const VSS_CANCELBOOK_NOTUNPAID As Integer = 18
    Public Const VSS_CANCELBOOK_DONE As Integer = 19

    Public Const VSS_REFUND_NOSEQ As Integer = 20
    Public Const VSS_PAID_VOUCH_ERROR As Integer = 21
    Public Const VSS_REFUND_CANCELLED As Integer = 22
    Public Const VSS_REFUND_UNPAID As Integer = 23
    Public Const VSS_REFUND_PICKEDUP As Integer = 24

    Public Const VSS_BKEDIT_PICKEDUP As Integer = 25
    Public Const VSS_BKEDIT_CANCEL As Integer = 26
    Public Const VSS_BKEDIT_INPROG As Integer = 27
    Public Const VSS_BKEDIT_CHGSTATUS As Integer = 28

    Public Const VSS_REFUND_CUTOFFFOR_SCHANNEL As Integer = 40
    Public Const VSS_ORDERTICKET_NOTAVAILFOR_SCHANNEL As Integer = 41
    Public Const VSS_VOUCHER_INVALID As Integer = 45
    Public Const VSS_VOUCHER_ALREADY_COMMITTED As Integer = 46
    Public Const VSS_VOUCHER_ORDER_NO_VOUCHERS As Integer = 48
    Public Const VSS_BOOKING_REFUNDED_OR_CANCELLED As Integer = 77
    Public Const VSS_EXECUTE_FAILED_TICKET_PURCHASE_RULE As Integer = 95

    Public Const VSS_SESSION_SOLD_OUT As Integer = 159

    Public Const MemberProviderInitError As Short = 80
    Public Const MemberProviderPreloadError As Short = 81
    Public Const MemberProviderDataError As Short = 82
    Public Const MemberProviderValidateError As Short = 83
    Public Const MemberProviderDBError As Short = 84
    Public Const MemberProviderUnknownError As Short = 85
    Public Const MemberProviderInvalidTicketTypeError As Short = 86
    Public Const MemberProviderRequireSubscriptionError As Short = 87
    Public Const MemberProviderNotApprovedError As Short = 88
    Public Const MemberProviderRefundError As Short = 91

    Public Const VSS_TICKETS_NOT_ONSALE As Integer = 121
    Public Const VSS_DYNAMIC_TICKET_UNAVAILABLE_FOR_SALE As Integer = 130


#End Region

#Region "Transaction status"


    Public Const TS_NEW As String = ""
    Public Const TS_NEW_DEL As String = "D"
    Public Const TS_VSS As String = "S"
    Public Const TS_VSS_DEL As String = "SD"
    Public Const TS_BOOKED As String = "B"
    Public Const TS_BOOKED_DEL As String = "BD"


#End Region

#End Region

#Region "Public Attributes"

    ''' <summary>
    ''' Hold the Proc Name and Parameters To Call VSS on (Exchange)
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure VSSParameters
        Dim Param1 As String
        Dim Param2 As String
        Dim Param3 As String
        Dim Param4 As String
        Dim Param5 As String
        Dim Param6 As String
    End Structure

#End Region

#Region "Public Functions"

#Region "Get application, Error Handling, and Logging type functions"

    ''' <summary>
    ''' Resets all six parameters to empty strings, so none of them is Nothing when passed on.
    ''' </summary>
    Friend Sub InitVSSParams(ByRef vpInput As Utility.VSSParameters)
        vpInput.Param1 = ""
        vpInput.Param2 = ""
        vpInput.Param3 = ""
        vpInput.Param4 = ""
        vpInput.Param5 = ""
        vpInput.Param6 = ""
    End Sub

    ''' <summary>
    ''' Returns the EXE name.
    ''' </summary>
    Public Function GetExeName() As String

        Dim appName As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Return appName
    End Function

    ''' <summary>
    ''' Returns the EXE version
    ''' </summary>
    Public Function GetExeVersion() As String

        ' Reads the file version of the assembly holding this module, not of the calling web
        ' application.
        Dim exeVersion As String = FileVersionInfo.GetVersionInfo(GetExeName).FileVersion

        Return exeVersion
    End Function

    Public Function GetExeNameVersion() As String

        Dim s As String = GetExeName() & " " & GetExeVersion()
        Return s

    End Function

#End Region

    Public Function CIntFromDec(ByVal Value As Decimal) As Integer

        ' Multiplies a dollar amount into whole cents. CInt rounds halves to even, so 12.345 gives
        ' 1234 and 12.355 gives 1236. Amounts above about 21,474,836.47 overflow Int32 and throw.
        Return CInt(Value * 100D)
    End Function
    Public Function CDecFromInt(ByVal Value As Integer) As Decimal
        ' Divides cents back into dollars, e.g. 1999 gives 19.99.
        Return CDec(Value / 100)
    End Function

    Friend Function ParseCentAsDollar(ByVal valueInCents As String) As Decimal
        Dim dummy As Decimal
        If Decimal.TryParse(valueInCents, dummy) Then
            ' Parses with the current culture. For example, "1250" gives 12.5. Empty, Nothing or
            ' unparsable input gives 0, which cannot be told apart from a real zero.
            Return dummy / 100
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the File Directory
    ''' </summary>
    Public Function GetFileDirectory(ByVal FilePath As String) As String
        ' Get File Directory
        Dim CurPos As Integer

        ' A path that already ends in a backslash is returned unchanged.
        If Right(FilePath, 1) = "\" Then
            Return FilePath
        End If

        CurPos = Len(FilePath)

        ' Scans backwards for the last backslash.
        While CurPos >= 1
            If Mid(FilePath, CurPos, 1) = "\" Then Exit While
            CurPos = CurPos - 1
        End While

        ' With no backslash, or one only in the first position, the result is empty.
        ' "C:\logs\a.txt" gives "C:\logs\", while "\a.txt" gives "".
        If CurPos <= 1 Then Return ""

        ' The result keeps the trailing backslash.
        Return Mid(FilePath, 1, CurPos)

    End Function

    Public Sub ErrorMgr(ByVal ErrNumber As Integer, ByVal ErrMsg As String, ByVal ErrSource As String)

        Try

            ' An empty app id makes the full overload fall back to APP_NAME.
            ErrorMgr(ErrNumber, ErrMsg, ErrSource, "")
        Catch
            ' We should catch any Exception here as well as handle by re-raising down the stack
            ' We get a ThreadAbortException when a Response.Redirect occurs
            ' In those cases we do not want do handle them here, but allow WebClientErrorHandler.VB to handle.
            '            Null on purpose
        End Try

    End Sub


    Public Sub ErrorMgr(ByVal ErrNumber As Integer, ByVal ErrMsg As String, ByVal ErrSource As String, ByVal ErrorLogAppId As String)

        Try

            ErrorMgr(ErrNumber, ErrMsg, ErrSource, ErrorLogAppId, False)
        Catch
            ' We should catch any Exception here as well as handle by re-raising down the stack
            ' We get a ThreadAbortException when a Response.Redirect occurs
            ' In those cases we do not want do handle them here, but allow WebClientErrorHandler.VB to handle.
            '           Null on purpose
        End Try

    End Sub

    ''' <summary>
    ''' Handles all errors passed to it
    ''' </summary>
    Public Sub ErrorMgr(ByVal ErrNumber As Integer, _
                        ByVal ErrMsg As String, _
                        ByVal ErrSource As String, _
                        ByVal ErrorLogAppId As String, _
                        ByVal SkipPhysicalLog As Boolean)

        Dim dteNow As DateTime
        Dim sNow As String
        Dim sLogMsg As String
        Dim sAppId As String
        ' Evaluated outside the Try, so an exception here leaves this overload. Only the shorter
        ' overloads swallow it.
        Dim sVersion As String = GetExeVersion()

        Try
            ' Nothing or an empty app id falls back to APP_NAME.
            If Nz(ErrorLogAppId, "") <> "" Then
                sAppId = ErrorLogAppId
            Else
                sAppId = APP_NAME
            End If

            dteNow = Now()

            ' Writes to the database only when the LOGGING setting is exactly "Y". This happens
            ' even when SkipPhysicalLog is True, and it uses the same timestamp as the file entry.
            If GetSetting("CentraliseErrorLogs", IniSections.LOGGING, "N") = "Y" Then
                ' The result is ignored, so a failed database write does not stop the file log.
                WriteLogToDB(sAppId, dteNow, sVersion, ErrNumber, ErrSource, "Standard Error", ErrMsg, "")
            End If

            ' Log Error to File
            sNow = Format(dteNow, "ddd dd MMM yyyy, HH:mm:ss")

            sLogMsg = "visWebClient v" & sVersion & " date: " & sNow
            sLogMsg = sLogMsg & "Error Encountered in: " & ErrSource & ". ErrorNo:" & ErrNumber & ": " & ErrMsg

            ' SkipPhysicalLog suppresses only the file entry, not the database entry.
            If Not (SkipPhysicalLog) Then
                Config.LogMessage(sAppId, sLogMsg, Nothing)
            End If

        Catch ex2 As Exception
            ' can't do anything
        Finally
        End Try

    End Sub

    Public Function WriteLogToDB(ByVal AppName As String, _
                             ByVal LogDateTime As DateTime, _
                             ByVal Version As String, _
                             ByVal ErrSource As String, _
                             ByVal ErrLogMethod As String, _
                             ByVal ErrMsg As String, _
                             ByVal ErrTicketDetail As String) As Boolean

        ' Passes ErrNumber 0, so the " - UI" suffix never applies through this overload.
        Return WriteLogToDB(AppName, LogDateTime, Version, 0, ErrSource, ErrLogMethod, ErrMsg, ErrTicketDetail)

    End Function


    Public Function CheckClientExists(ByVal DllName As String) As Boolean
        ' Looks only in the AppDomain's relative search path. Any exception counts as not found.
        Dim path As String = AppDomain.CurrentDomain.RelativeSearchPath & "\"

        Try

            If System.IO.File.Exists(path & DllName) Then

                Return True

            Else

                Return False

            End If

        Catch ex As Exception

            Return False

        End Try

    End Function

    Public Function WriteLogToDB(ByVal AppName As String, _
                                ByVal LogDateTime As DateTime, _
                                ByVal Version As String, _
                                ByVal ErrNumber As Integer, _
                                ByVal ErrSource As String, _
                                ByVal ErrLogMethod As String, _
                                ByVal ErrMsg As String, _
                                ByVal ErrTicketDetail As String) As Boolean

        Dim vReturn As Int32 = 0
        Dim dlData As New DataServices(AppName)
        Dim sErr As String = ""
        ' Row 0 holds the parameter names and row 1 holds the values, across 8 columns (0 to 7).
        Dim sSQLParams(1, 7) As String

        Try

            Dim serverName As String = Environment.MachineName

            ' Returns without writing if no connection is made. Finally still disposes.
            If Not (dlData.EstablishConnection(sErr)) Then
                Return False
            End If

            sSQLParams(0, 0) = "@Log_strSource"
            sSQLParams(1, 0) = ErrSource
            sSQLParams(0, 1) = "@Log_strVersion"
            sSQLParams(1, 1) = Version
            sSQLParams(0, 2) = "@Log_strLoggingMethod"
            sSQLParams(1, 2) = ErrLogMethod
            sSQLParams(0, 3) = "@Log_dtmDateTime"
            sSQLParams(1, 3) = Format(LogDateTime, "yyyy-MM-dd HH:mm:ss")
            sSQLParams(0, 4) = "@Log_strDetail"
            sSQLParams(1, 4) = ErrMsg
            sSQLParams(0, 5) = "@Log_strTicketDetail"
            sSQLParams(1, 5) = ErrTicketDetail
            Dim salesChannel As String
            Try
                ' The sales channel comes from which client DLL is deployed. The internet
                ' ticketing DLL is checked first, so if both are present the channel is "WWW".
                If CheckClientExists("visInternetTicketing.dll") Then
                    salesChannel = "WWW"
                    ' Only an error number of exactly -1 adds the " - UI" suffix.
                    If (ErrNumber = -1) Then
                        salesChannel += " - UI"
                    End If
                ElseIf CheckClientExists("visCallCentre.dll") Then
                    salesChannel = "CallCentre"
                Else : salesChannel = ""
                End If
            Catch ex As Exception
                salesChannel = ""
            End Try
            sSQLParams(0, 6) = "@Log_strSalesChannel"
            sSQLParams(1, 6) = salesChannel
            sSQLParams(0, 7) = "@Log_strServerName"
            sSQLParams(1, 7) = Environment.MachineName
            vReturn = dlData.GetScalarForLog("spLogCalrevelWebClientError", sSQLParams, sErr)

            ' Any nonzero scalar from the procedure counts as a failed write.
            If vReturn <> 0 Then Return False

            Return True

        Catch
            Return False
        Finally
            If (dlData IsNot Nothing) Then
                dlData.Dispose()
            End If
        End Try

    End Function



#End Region

#Region "Functions for dealing with SQL DB Null or Empty values"

    ''' <summary>
    ''' Accepts a variable And returns it If it Is Not DBNull Or Null
    ''' If it Is DBNull Or Null then the default Value provided will be returned.
    ''' </summary>
    ''' <param name="InputData">Variable To Test</param>
    ''' <param name="DefaultValue">Alternative Value To Return If Null Or DBNULL</param>
    Public Function Nz(ByVal InputData As Object, ByVal DefaultValue As Object) As Object

        ' Nothing, DBNull and the empty string all yield the default. Other values, including 0
        ' and False, are returned unchanged.
        If InputData Is Nothing Then
            Return DefaultValue
        ElseIf InputData Is DBNull.Value Then
            Return DefaultValue
        ElseIf TypeOf InputData Is String AndAlso InputData = "" Then
            Return DefaultValue
        Else
            Select Case UCase(TypeName(InputData))
                Case "STRING", "CHAR"
                    If InputData = "" Then
                        Return DefaultValue
                    End If
            End Select

            Return InputData
        End If
    End Function

    ''' <summary>
    ''' Chosen when both arguments are statically String. Whitespace-only input is returned as is.
    ''' </summary>
    Public Function Nz(ByVal InputData As String, ByVal DefaultValue As String) As String

        If String.IsNullOrEmpty(InputData) Then
            Return DefaultValue
        Else
            Return InputData
        End If

    End Function

#End Region

#Region "Masks all but first and last characters for a credit card with a length more than 1 character"

    ''' <summary>
    ''' Masks all but first and last characters for a credit card with a length more than 1 character
    ''' </summary>
    ''' <param name="CreditCard">Credit card number</param>
    ''' <returns>Partially masked credit card number</returns>
    ''' <remarks></remarks>
    Public Function MaskCreditCardData(ByVal CreditCard As String) As String

        ' Nothing and one-character input both give ".", so no lone digit is ever shown.
        If (CreditCard Is Nothing) Then
            Return "."
        End If

        ' Length is measured after trimming.
        CreditCard = CreditCard.Trim()

        If (CreditCard.Length <= 1) Then
            Return "."
        End If

        Dim returnValue As New StringBuilder()

        ' Up to 10 characters, only the first and last are kept: "1234567890" gives "1........0".
        ' A 2-character input gets no dots.
        If (CreditCard.Length <= 10) Then
            returnValue.Append(CreditCard.Substring(0, 1))
            returnValue.Append("."c, CreditCard.Length - 2)
            returnValue.Append(CreditCard.Substring(CreditCard.Length - 1))
        Else
            ' Longer input keeps the first 6 and last 4 characters: "1234567812345678" gives
            ' "123456......5678". An 11-character input gets a single dot.
            returnValue.Append(CreditCard.Substring(0, 6))
            returnValue.Append("."c, CreditCard.Length - 10)
            returnValue.Append(CreditCard.Substring(CreditCard.Length - 4, 4))
        End If

        Return returnValue.ToString()

    End Function

    Public Function MaskCreditCardDataForCardToken(ByVal CreditCard As String, Optional ByVal MaskChar As Char = "."c) As String

        ' CreditCard must not be Nothing. Input of 4 characters or fewer is returned unmasked.
        If CreditCard.Length <= 4 Then
            Return CreditCard
        Else : Return CreditCard.Substring(CreditCard.Length - 4, 4).PadLeft(16, MaskChar)
        End If

    End Function

#End Region

#Region "VWC Debug Trace Logging"

    ''' <summary>
    ''' Each letter is a flag: "T" traces to file and "D" to the database. A value with neither
    ''' letter, such as "N", disables tracing.
    ''' </summary>
    Public TRACE_LOG As String = "N"
    ''' <summary>
    ''' Logs Trace information
    ''' </summary>
    ''' <param name="UserID">User Id of the users' transaction</param>
    ''' <param name="CodeStep">Step in the transaction the user is on</param>
    ''' <param name="Complete">Is the transaction step completed</param>
    ''' <param name="StartTimeOfOperation">Operation Start time</param>
    ''' <param name="Cookie">Client Cookie</param>
    ''' <param name="TransIDTemp">Transaction Id</param>
    ''' <param name="AppId">The application calling this function</param>
    ''' <param name="ErrorOccured">If an error occured during this operation</param>
    ''' <remarks></remarks>
    Public Sub LogTrace(ByVal UserID As String, _
                    ByVal CodeStep As String, _
                    ByVal Complete As Boolean, _
                    ByVal StartTimeOfOperation As DateTime, _
                    ByVal Cookie As String, _
                    ByVal TransIDTemp As String, _
                    ByVal AppId As String, _
                    Optional ByVal ErrorOccured As Boolean = False)


        Dim Details As String = ""

        'Check the log trace setting in the web.config only once.
        If TRACE_LOG = "" Then
            ' The setting is read only while TRACE_LOG is empty, so it is then cached for the
            ' AppDomain. Set TRACE_LOG to "" to force a re-read.
            TRACE_LOG = GetSetting("DebugLogging", IniSections.LOGGING, "N")
        End If

        ' A missing setting becomes "N", so the Contains checks below never run on Nothing.
        If String.IsNullOrEmpty(TRACE_LOG) Then
            TRACE_LOG = "N"
        End If

        Dim StepLength As Integer = 38

        ' Steps longer than 38 characters are cut to 37. A 38-character step stays whole, while a
        ' 39-character step becomes 37.
        If CodeStep.Length > StepLength Then
            CodeStep = CodeStep.Substring(0, StepLength - 1)
        End If

        ' The file trace records both START and END lines.
        If TRACE_LOG.Contains("T") Then
            LogTraceToFile(UserID, CodeStep, StartTimeOfOperation, Complete)
        End If

        If TRACE_LOG.Contains("D") Then

            ' The database trace records only completed steps.
            If Complete = False Then
                Return
            End If

            LogTraceToDatabase(UserID, CodeStep, StartTimeOfOperation, Cookie, TransIDTemp, AppId, ErrorOccured)
        End If

    End Sub

    Private Sub LogTraceToFile(ByVal UserID As String, _
                                        ByVal CodeStep As String, _
                                        ByVal StartDateTime As DateTime, _
                                        ByVal Complete As Boolean)
        Try

            ' en-US formatting keeps "." as the decimal separator of the counter on any server
            ' culture.
            Dim loginfo As New Globalization.CultureInfo("en-US")
            Dim counter As String

            If UserID Is Nothing Then
                UserID = ""
            End If

            If CodeStep Is Nothing Then
                CodeStep = ""
            End If

            ' The substituted id also names the trace log, "VWCTrace_NoUserId".
            If UserID = "" Then
                UserID = "NoUserId"
            End If

            If CodeStep = "" Then
                CodeStep = "Undefined"
            End If

            Dim Message As New System.Text.StringBuilder(UserID)

            Message.Append(";")
            Message.Append(CodeStep.ToUpper())
            Message.Append(";")

            If (Complete) Then
                ' Only END lines carry the start time. Lines look like "USER;STEP;START;counter"
                ' or "USER;STEP;HHmmss;END;counter".
                Message.Append(StartDateTime.ToString("HHmmss"))
                Message.Append(";")
                Message.Append("END")
            Else
                Message.Append("START")
            End If

            Message.Append(";")

            ' Timer is the number of seconds since midnight, with fractions.
            counter = Timer.ToString(loginfo.NumberFormat)
            Message.Append(counter)

            If Config.LogMessage("VWCTrace_" & UserID, Message.ToString(), Nothing) Then

            End If

        Catch ex As Exception
            ' Any failure sets TRACE_LOG to "N", which turns off both file and database tracing
            ' for the whole AppDomain.
            TRACE_LOG = "N"
        End Try

    End Sub

    Friend Function LogTraceToDatabase(ByVal UserID As String, _
                                        ByVal CodeStep As String, _
                                        ByVal StartDateTime As DateTime, _
                                        ByVal Cookie As String, _
                                        ByVal TransIDTemp As String, _
                                        ByVal AppId As String, _
                                        ByVal ErrorOccured As Boolean) As Boolean


        Dim DataAccess As DataServices
        Dim sErr As String = ""
        ' Declared without a type so the date columns can hold DateTime values rather than
        ' strings.
        Dim sSQLParams(1, 7)
        Dim vReturn As Int32 = 0
        Dim times As DateTime = Now()
        Dim ap As String = ""
        Dim [Step] As String = ""

        DataAccess = New DataServices(AppId)
        Try

            ' Only steps prefixed "ExecVSSCmd\" or "CalrevelIT\" are logged. The prefix is removed
            ' from the logged action, and any other step returns False before connecting.
            If CodeStep.Contains("ExecVSSCmd\") Then
                CodeStep = CodeStep.Replace("ExecVSSCmd\", "")
                ap = "VSS"

            ElseIf CodeStep.Contains("CalrevelIT\") Then
                CodeStep = CodeStep.Replace("CalrevelIT\", "")
                ap = "VISTAIT"
            Else
                Return False
            End If

            ' Only two CalrevelIT statements are logged, as steps "1" and "2". Others return True
            ' without writing. Every VSS command is logged, with a blank step when none below matches.
            If ap = "VISTAIT" Then

                If (UCase(CodeStep) = "EXECUTE SPGETMOVIEINFO") Then
                    [Step] = "1"

                ElseIf (UCase(CodeStep).Contains("SELECT DAY(")) Then

                    [Step] = "2"
                Else
                    Return True
                End If
            Else


                ' The first match wins, tested against the upper-cased text, so keep this order when
                ' adding commands.
                If (UCase(CodeStep).Contains("TRANSNEW")) Then
                    [Step] = "3"

                ElseIf (UCase(CodeStep).Contains("GETSESSIONSEATDATA")) Then
                    [Step] = "3A"

                ElseIf (UCase(CodeStep).Contains("TRANSCONTINUE")) Then
                    [Step] = "3B"

                ElseIf (UCase(CodeStep).Contains("SETMEMBERINFO")) Then
                    [Step] = "4"

                ElseIf (UCase(CodeStep).Contains("TRANSCOMPLETE")) Then
                    [Step] = "5"
                Else : [Step] = ""


                End If

            End If


            If Not (DataAccess.EstablishConnection(sErr)) Then
                Return False
            End If


            sSQLParams(0, 0) = "@ActivityLog_dtmActivityStart"
            sSQLParams(1, 0) = StartDateTime
            sSQLParams(0, 1) = "@ActivityLog_dtmActivityEnd"
            sSQLParams(1, 1) = Now
            sSQLParams(0, 2) = "@ActivityLog_strCookie"
            sSQLParams(1, 2) = Cookie
            sSQLParams(0, 3) = "@ActivityLog_strTransIdTemp"
            sSQLParams(1, 3) = TransIDTemp
            sSQLParams(0, 4) = "@ActivityLog_strType"
            sSQLParams(1, 4) = ap
            sSQLParams(0, 5) = "@ActivityLog_strAction"
            sSQLParams(1, 5) = CodeStep
            sSQLParams(0, 6) = "@ActivityLog_strError"
            sSQLParams(1, 6) = If(ErrorOccured, "Y", "N")
            sSQLParams(0, 7) = "@ActivityLog_strStep"
            sSQLParams(1, 7) = [Step]


            vReturn = DataAccess.GetScalarForLog("spLogWebClientTrace", sSQLParams, sErr)
        Finally
            DataAccess.Dispose()
        End Try

        ' Any nonzero scalar counts as a failed write.
        If vReturn <> 0 Then Return False

        Return True

    End Function

#End Region

#Region "Datetime Functions"

    Public Function FormatDateStringSQL(ByVal DateToFormat As DateTime, ByVal IncludeTime As Boolean) As String

        Try
            If (IncludeTime) Then
                Return Format(DateToFormat, "yyyy-MM-dd HH:mm:ss")
            Else
                Return Format(DateToFormat, "yyyy-MM-dd")
            End If
        Catch
            ' A formatting failure yields an empty string rather than an exception.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Handles the 9999 something that VSS can sometimes return for empty dates
    ''' </summary>
    Friend Function IsVSSNullDate(ByVal DateString As String) As Boolean
        ' A string that IsDate accepts counts as empty only when it is 1 Jan 0100. Any other
        ' string counts as empty only if CDateFromVSSDate throws on it, such as on Nothing,
        ' non-digits or an out-of-range part. A string of another length returns Nothing there
        ' without throwing, so it is not treated as empty.
        If IsDate(DateString) Then
            Return CDate(DateString) = DateSerial(100, 1, 1) ' Sales History Fix
        Else
            Try
                CDateFromVSSDate(DateString)
                Return False
            Catch
                Return True
            End Try
        End If
    End Function

    Friend Function CDateFromVSSDate(ByVal Value As String) As Date
        Dim Y As Integer
        Dim M As Integer
        Dim D As Integer
        Dim h As Integer
        Dim n As Integer
        Dim s As Integer
        ' Accepts 8 characters (year, month, day) or 14 characters as in FORMAT_VSSTIME. The year
        ' is at 0-3, month 4-5, day 6-7, hour 8-9, minute 10-11 and second 12-13.
        If Value.Length = 8 Then
            Y = CInt(Value.Substring(0, 4))
            M = CInt(Value.Substring(4, 2))
            D = CInt(Value.Substring(6, 2))
            h = 0
            n = 0
            s = 0
        ElseIf Value.Length = 14 Then
            Y = CInt(Value.Substring(0, 4))
            M = CInt(Value.Substring(4, 2))
            D = CInt(Value.Substring(6, 2))
            h = CInt(Value.Substring(8, 2))
            n = CInt(Value.Substring(10, 2))
            s = CInt(Value.Substring(12, 2))
        Else
            ' Any other length returns Nothing, which for Date is Date.MinValue rather than an
            ' error.
            Return Nothing
        End If
        ' Out-of-range parts, such as month 13, throw ArgumentOutOfRangeException here. Non-digit
        ' parts have already thrown in CInt.
        Return New Date(Y, M, D, h, n, s)
    End Function

#End Region

#Region "INI Functions"

    Friend Function GetSetting(ByVal Name As String, ByVal Section As IniSections, ByVal DefaultValue As String) As String

        ' The section is passed as the enum name, "GENERAL" or "LOGGING".
        Return Config.GetIniSetting(APP_NAME, Section.ToString(), Name, DefaultValue)

    End Function
#End Region

#Region "Making a VSS connection to the specified server."

    Private _providerType As Type


    Public Sub SetSalesServerProviderType(providerType As Type)

        ' Shared by every caller in the AppDomain until it is set again. Passing Nothing restores
        ' the SOAP provider.
        _providerType = providerType

    End Sub

    Public Function CreateVssProvider(serviceUrl As String, salesServerTimeoutInMillis As Integer, enableDecompression As Boolean) As visVSSDataContract.VSSProvider

        ' When a type is set, the URL, timeout and decompression arguments are ignored. The type
        ' needs a public parameterless constructor and must be a VSSProvider, or the cast throws.
        If _providerType IsNot Nothing Then
            Return DirectCast(Activator.CreateInstance(_providerType), visVSSDataContract.VSSProvider)

        End If

        Return New visVSSSoap.VSSSOAPProvider(serviceUrl, salesServerTimeoutInMillis, enableDecompression)

    End Function

    ''' <summary>
    ''' Creates a proxy to the Sales Server for communicating.
    ''' </summary>
    ''' <param name="cinemaSettings">Does NOT create its own connection! (for performance reasons)</param>
    ''' <param name="clientId">Gimmick that is passed to the Sales Server.  Gets logged in the Sales Server.  No functional effect.</param>
    ''' <param name="transIdTemp">
    ''' Gimmick that is passed to the Sales Server.  Gets logged in the Sales Server and used as the Oracle 
    ''' transaction ID (is limited to &lt;= 15 characters).  No functional effect.
    ''' </param>
    ''' <param name="enableSalesServerDecompression">Should the proxy check for and automatically decompress the response?  
    ''' Default is false.  True for call centre clients.</param>
    ''' <returns></returns>
    ''' <remarks>Only the web service connection is supported.</remarks>
    Friend Function GetSalesServerProxy(cinemaSettings As DataRow, clientId As String, transIdTemp As String, Optional enableSalesServerDecompression As Boolean = False) As visVSSProxy.VSSProxy
        ' Establish Connection to VSS using this cinema's parameters.
        Dim useWebService As Boolean = cinemaSettings("Cinema_strUseVSSWebService").ToString() = "Y"

        Dim serverName As String = cinemaSettings("Cinema_strServerName")

        Dim vssProvider As visVSSDataContract.VSSProvider
        Dim vssProxy As visVSSProxy.VSSProxy

        Dim salesServerUrl = cinemaSettings("Cinema_strVSSWebServiceURL").ToString()
        ' DirectCast requires the column to hold a boxed Integer. DBNull or any other type throws
        ' InvalidCastException.
        Dim salesServerTimeoutInMillis = DirectCast(cinemaSettings("Cinema_intVSSWebServiceTimeout"), Integer)
        ' A timeout of zero or less falls back to 60000 ms.
        If salesServerTimeoutInMillis <= 0 Then salesServerTimeoutInMillis = 60000

        ' The flag must be exactly "Y". Any other value, including empty, throws here.
        If useWebService = False Then
            Throw New System.ApplicationException("DCOM is no longer supported. Only web service is supported.")
        End If

        vssProvider = CreateVssProvider(salesServerUrl, salesServerTimeoutInMillis, enableSalesServerDecompression)
        vssProxy = New visVSSProxy.VSSProxy(vssProvider)

        vssProxy.ClientId = clientId
        vssProxy.TransIdTemp = transIdTemp
        vssProxy.ServerName = serverName

        Return vssProxy

    End Function

    ''' <summary>
    ''' Gets a connection to a Sales Server for encapsulating all of the touchy-feely details.
    ''' </summary>
    ''' <param name="configUtilAppName">
    ''' The app name for reading and writing to the app.config file for the currently running application 
    ''' domain.
    ''' </param>
    ''' <param name="connectionString">
    ''' Connection string used to read the cinema's server settings.
    ''' </param>
    ''' <param name="userId">Gimmick that is passed to the Sales Server.  Gets logged in the Sales Server.  No functional effect.</param>
    ''' <param name="clientId">Gimmick that is passed to the Sales Server.  Gets logged in the Sales Server.  No functional effect.</param>
    ''' <param name="transIdTemp">
    ''' Gimmick that is passed to the Sales Server.  Gets logged in the Sales Server and used as the Oracle 
    ''' transaction ID (limit &lt;= 15 characters).  No functional effect.
    ''' </param>
    ''' <param name="cinemaId"></param>
    ''' <param name="enableSalesServerDecompression">Should the proxy check for and automatically decompress the response?  Default is false.  True for call centre clients.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Does not set the sales channel.
    ''' </remarks>
    Public Function GetVssProxy(configUtilAppName As String, connectionString As String, userId As String, transIdTemp As String, cinemaId As String, clientId As String, Optional enableSalesServerDecompression As Boolean = False) As visVSSProxy.VSSProxy
        Dim db = New DataServices(configUtilAppName, connectionString, userId, transIdTemp)
        Dim cinemaSettings As DataRow
        Try
            cinemaSettings = db.GetCinemaServerSettings(cinemaId)
        Finally
            ' The connection is released before the proxy is built. The proxy is built only from the
            ' in-memory settings row.
            db.Dispose()
        End Try

        Return GetSalesServerProxy(cinemaSettings, clientId, transIdTemp, enableSalesServerDecompression)

    End Function

    Public Function GetVssProxy(configUtilAppName As String, cinemaId As String, clientId As String) As visVSSProxy.VSSProxy
        ' Uses an empty connection string, user id and transIdTemp, and no decompression.
        Return GetVssProxy(configUtilAppName, "", "", "", cinemaId, clientId, False)

    End Function

#End Region

End Module
